' Loads product rows and reads and writes TableMaster rows on a SQL Server connection for the core
' service. The readers each put a new list into a ByRef output and map every column through a
' Get*Value helper with a fallback value per type. They return True once at least one row has been
' added, and they log exceptions instead of rethrowing them. Insert and update reuse a command
' supplied by the caller, open its connection if needed, count success as at least one affected
' row, and pass any exception text back through errorMsg. The readers call ExecuteReader without
' opening the connection, so the caller must pass an open one.
Imports System.Data.SqlClient
Imports RenleTro.Logger
Imports RenleTro.Logger.AppLogger
Imports RenleTro.Data.SqlConnectionManager
Imports RenleTro.RenroVo.Mivivio.Core

Namespace RenroVo.Mivivio.Core
Partial Public Class RenroVoCoreService

    ''' <summary>
    ''' Returns True once at least one product has been added. An empty table and a failure before
    ''' the first row both give False, so the return value alone cannot tell them apart.
    ''' </summary>
    Private Shared Function LoadProducts(conn As SqlConnection, ByRef query As String, ByRef products As List(Of Product)) As Boolean
        Dim getProductsExecuted As Boolean = False
        ' The list is replaced before the query runs, so the caller receives a list object even
        ' when the query fails.
        products = New List(Of Product)
        Try
            Using cmd As SqlCommand = conn.CreateCommand()
                ' Each name read below must appear in this column list. Reading a column by a name
                ' that is missing throws, and the Catch ends the whole load there.
                cmd.CommandText = "SELECT RecordId, CompanyPrefix, GTIN, GTIN12, GTIN13, BrandName, Brand1Language, ProductDescription, Desc1Language, ProductIndustry, PackagingLevel, IsVariable, IsPurchasable, StatusLabel, DateAvailableforReuse, Height, Width, Depth, DimensionMeasure, GrossWeight, NetWeight, WeightMeasure, SKU, Comments, HasImage, CCPEnhanced, SubBrandName, ProductDescriptionShort, LabelDescription, NetContent1Count, NetContent1UnitOfMeasure, NetContent2Count, NetContent2UnitOfMeasure, NetContent3Count, NetContent3UnitOfMeasure, BrandName2, Brand2Language, Description2, GlobalProductClassification, ImageURL, ImageURLValidation, TargetMarket, LastModifiedDate, ProductFamily FROM Product"
                Using reader As SqlDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim p As New Product
                        ' The fallbacks differ by type: 0 and 0L for keys and GTINs, 0D for
                        ' measures and counts, an empty string for text, NullChar for flag
                        ' characters, and #1/1/1900# for dates.
                        p.RecordId = GetIntegerValue(reader("RecordId"), 0)
                        p.CompanyPrefix = GetLongValue(reader("CompanyPrefix"), 0L)
                        p.GTIN = GetLongValue(reader("GTIN"), 0L)
                        p.GTIN12 = GetLongValue(reader("GTIN12"), 0L)
                        p.GTIN13 = GetLongValue(reader("GTIN13"), 0L)
                        p.BrandName = GetStringValue(reader("BrandName"), "", True)
                        p.Brand1Language = GetStringValue(reader("Brand1Language"), "", True)
                        p.ProductDescription = GetStringValue(reader("ProductDescription"), "", True)
                        p.Desc1Language = GetStringValue(reader("Desc1Language"), "", True)
                        p.ProductIndustry = GetStringValue(reader("ProductIndustry"), "", True)
                        p.PackagingLevel = GetStringValue(reader("PackagingLevel"), "", True)
                        p.IsVariable = GetCharValue(reader("IsVariable"), ControlChars.NullChar)
                        ' IsPurchasable is read as a string and then narrowed with CChar, which
                        ' keeps only its first character. A value such as "YES" becomes "Y",
                        ' unlike the neighbouring flags read through GetCharValue.
                        p.IsPurchasable = CChar(GetStringValue(reader("IsPurchasable"), "", False))
                        p.StatusLabel = GetStringValue(reader("StatusLabel"), "", True)
                        ' Callers that need to know whether a date was really set have to compare
                        ' against this same #1/1/1900# value.
                        p.DateAvailableforReuse = GetDateValue(reader("DateAvailableforReuse"), #1/1/1900#)
                        p.Height = GetDecimalValue(reader("Height"), 0D)
                        p.Width = GetDecimalValue(reader("Width"), 0D)
                        p.Depth = GetDecimalValue(reader("Depth"), 0D)
                        p.DimensionMeasure = GetStringValue(reader("DimensionMeasure"), "", True)
                        p.GrossWeight = GetDecimalValue(reader("GrossWeight"), 0D)
                        p.NetWeight = GetDecimalValue(reader("NetWeight"), 0D)
                        p.WeightMeasure = GetStringValue(reader("WeightMeasure"), "", True)
                        p.SKU = GetStringValue(reader("SKU"), "", True)
                        p.Comments = GetStringValue(reader("Comments"), "", True)
                        p.HasImage = GetCharValue(reader("HasImage"), ControlChars.NullChar)
                        p.CCPEnhanced = GetCharValue(reader("CCPEnhanced"), ControlChars.NullChar)
                        p.SubBrandName = GetStringValue(reader("SubBrandName"), "", True)
                        p.ProductDescriptionShort = GetStringValue(reader("ProductDescriptionShort"), "", True)
                        p.LabelDescription = GetStringValue(reader("LabelDescription"), "", True)
                        p.NetContent1Count = GetDecimalValue(reader("NetContent1Count"), 0D)
                        p.NetContent1UnitOfMeasure = GetStringValue(reader("NetContent1UnitOfMeasure"), "", True)
                        p.NetContent2Count = GetDecimalValue(reader("NetContent2Count"), 0D)
                        p.NetContent2UnitOfMeasure = GetStringValue(reader("NetContent2UnitOfMeasure"), "", True)
                        p.NetContent3Count = GetDecimalValue(reader("NetContent3Count"), 0D)
                        p.NetContent3UnitOfMeasure = GetStringValue(reader("NetContent3UnitOfMeasure"), "", True)
                        p.BrandName2 = GetStringValue(reader("BrandName2"), "", True)
                        p.Brand2Language = GetStringValue(reader("Brand2Language"), "", True)
                        p.Description2 = GetStringValue(reader("Description2"), "", True)
                        p.GlobalProductClassification = GetStringValue(reader("GlobalProductClassification"), "", True)
                        p.ImageURL = GetStringValue(reader("ImageURL"), "", True)
                        p.ImageURLValidation = GetStringValue(reader("ImageURLValidation"), "", True)
                        p.TargetMarket = GetStringValue(reader("TargetMarket"), "", True)
                        p.LastModifiedDate = GetDateValue(reader("LastModifiedDate"), #1/1/1900#)
                        p.ProductFamily = GetStringValue(reader("ProductFamily"), "", True)
                        products.Add(p)
                        ' The flag is not reset in the Catch. If a read fails after the first row,
                        ' the method still returns True and the list holds only the rows read up
                        ' to that point.
                        getProductsExecuted = True
                    End While
                End Using
            End Using
        Catch ex As Exception
            ' The exception is only logged, at Warning level. The caller learns of it only through
            ' a False result.
            LogMsg(LogLevel.Warning, "getProductsExecuted Error=[{0}]", ex.Message)
        End Try
        Return getProductsExecuted
    End Function

    ''' <summary>
    ''' Works on a command owned by the caller, so several calls can share one connection. The
    ''' caller keeps ownership of the command and of its connection.
    ''' </summary>
    Private Shared Function InsertTableMaster(cmd As SqlCommand, ByVal master As TableMaster, ByRef errorMsg As String) As Boolean
        Dim result As Boolean = False
        Try
            LogMsg(LogLevel.Debug, "executeInsertTableMaster")
            ' Clearing is required because the same command may still hold parameters from an
            ' earlier statement. Adding a second parameter with the same name would make the
            ' statement fail.
            cmd.Parameters.Clear()
            cmd.CommandText = "INSERT INTO TableMaster (TableName, TableEntry, [Description], STATUS, TimeStamp) VALUES (@TableName, @TableEntry, @Description, @STATUS, @TimeStamp)"
            ' The insert and the update pass the same size arguments for these four text
            ' parameters, so a change to one should be matched in the other.
            cmd.Parameters.Add(AsSqlParameter("@TableName", master.TableName, 50, True))
            cmd.Parameters.Add(AsSqlParameter("@TableEntry", master.TableEntry, 50, True))
            cmd.Parameters.Add(AsSqlParameter("@Description", master.Description, 150, True))
            cmd.Parameters.Add(AsSqlParameter("@STATUS", master.Status, 10, True))
            ' The final argument is True here but False for the same parameter in
            ' UpdateTableMaster.
            cmd.Parameters.Add(AsSqlParameter("@TimeStamp", master.TimeStamp, True))
            Dim rowsAffected As Integer = 0
            ' The connection is opened only when it is not already open, and it is left open
            ' afterwards for the caller to close.
            If cmd.Connection.State <> ConnectionState.Open Then cmd.Connection.Open()
            rowsAffected = cmd.ExecuteNonQuery()
            LogMsgUncond(LogLevel.Debug, "CommandText=[{0}]", cmd.CommandText)
            LogMsgUncond(LogLevel.Debug, "rowsAffected=[{0}]", rowsAffected.ToString())
            ' Only a positive count is success. With SET NOCOUNT ON in effect, ExecuteNonQuery
            ' returns -1 and the result stays False.
            If rowsAffected > 0 Then result = True
            LogMsgUncond(LogLevel.Debug, "result=[{0}]", result.ToString())
        Catch ex As Exception
            result = False
            ' errorMsg is written only here. On success it keeps whatever value the caller passed
            ' in.
            errorMsg = ex.Message
            LogMsg(LogLevel.Error, "Failed to execute executeInsertTableMaster [{0}]: {1}", master.ToString(), ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Matches the row by RecordId. If no row has that id, rowsAffected is 0 and the method returns
    ''' False without setting errorMsg. An empty errorMsg next to a False result therefore means no
    ''' row was matched rather than an exception.
    ''' </summary>
    Private Shared Function UpdateTableMaster(cmd As SqlCommand, ByVal master As TableMaster, ByRef errorMsg As String) As Boolean
        Dim result As Boolean = False
        Try
            LogMsg(LogLevel.Debug, "executeUpdateTableMaster")
            cmd.Parameters.Clear()
            cmd.CommandText = "UPDATE TableMaster SET TableName=@TableName, TableEntry=@TableEntry, [Description]=@Description, STATUS=@STATUS, TimeStamp=@TimeStamp WHERE RecordId=@RecordId"
            ' RecordId identifies the row in the WHERE clause, and the SET list then overwrites
            ' every other column with the values from master.
            cmd.Parameters.Add(AsSqlParameter("@RecordId", master.RecordId))
            cmd.Parameters.Add(AsSqlParameter("@TableName", master.TableName, 50, True))
            cmd.Parameters.Add(AsSqlParameter("@TableEntry", master.TableEntry, 50, True))
            cmd.Parameters.Add(AsSqlParameter("@Description", master.Description, 150, True))
            cmd.Parameters.Add(AsSqlParameter("@STATUS", master.Status, 10, True))
            cmd.Parameters.Add(AsSqlParameter("@TimeStamp", master.TimeStamp, False))
            cmd.CommandText = "UPDATE TableMaster SET TableName=@TableName, TableEntry=@TableEntry, [Description]=@Description, STATUS=@STATUS, TimeStamp=@TimeStamp WHERE RecordId=@RecordId"
            Dim rowsAffected As Integer = 0
            ' As in the insert, the connection is opened on demand and left open.
            If cmd.Connection.State <> ConnectionState.Open Then cmd.Connection.Open()
            rowsAffected = cmd.ExecuteNonQuery()
            LogMsgUncond(LogLevel.Debug, "CommandText=[{0}]", cmd.CommandText)
            LogMsgUncond(LogLevel.Debug, "rowsAffected=[{0}]", rowsAffected.ToString())
            If rowsAffected > 0 Then result = True
            LogMsgUncond(LogLevel.Debug, "result=[{0}]", result.ToString())
        Catch ex As Exception
            result = False
            errorMsg = ex.Message
            LogMsg(LogLevel.Error, "Failed to execute executeUpdateTableMaster [{0}]", ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' The filter is RecordId &gt; key, not equality. A key of 10 returns rows 11, 12 and so on but
    ''' never row 10, and a key of 0 returns every row with a positive id. errorMsg is never
    ''' assigned; failures are only logged.
    ''' </summary>
    Private Shared Function GetTableMastersById(conn As SqlConnection, ByVal externalKey As Integer, ByRef errorMsg As String, ByRef masterList As List(Of TableMaster)) As Boolean
        Dim result As Boolean = False
        masterList = New List(Of TableMaster)
        Try
            Using cmd As SqlCommand = conn.CreateCommand()
                cmd.CommandText = "SELECT RecordId, TableName, TableEntry, [Description], [STATUS], [TimeStamp] FROM TableMaster WHERE RecordId > @RecordId"
                ' AddWithValue infers the SQL type from the Integer argument.
                cmd.Parameters.AddWithValue("@RecordId", externalKey)
                Using reader As SqlDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim header As New TableMaster
                        header.RecordId = GetIntegerValue(reader("RecordId"), 0)
                        header.TableName = GetStringValue(reader("TableName"), "", True)
                        header.TableEntry = GetStringValue(reader("TableEntry"), "", True)
                        header.Description = GetStringValue(reader("Description"), "", True)
                        header.Status = GetStringValue(reader("STATUS"), "", True)
                        header.TimeStamp = GetDateValue(reader("TimeStamp"), #1/1/1900#)
                        masterList.Add(header)
                        ' This is set on every row. As in LoadProducts, a failure after the first
                        ' row still leaves True with a partial list.
                        result = True
                    End While
                End Using
            End Using
        Catch ex As Exception
            ' The exception is logged at Warning and swallowed, so the caller sees only False.
            LogMsg(LogLevel.Warning, "selectAllTableMasterById Error=[{0}]", ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns every row whose TableName equals the argument. Whether the match ignores case
    ''' depends on the database collation, not on this code.
    ''' </summary>
    Private Shared Function GetTableMastersByName(conn As SqlConnection, ByVal TableName As String, ByRef errorMsg As String, ByRef masterList As List(Of TableMaster)) As Boolean
        Dim result As Boolean = False
        masterList = New List(Of TableMaster)
        Try
            Using cmd As SqlCommand = conn.CreateCommand()
                cmd.CommandText = "SELECT RecordId, TableName, TableEntry, [Description], [STATUS], [TimeStamp] FROM TableMaster WHERE TableName = @TableName"
                ' If TableName is Nothing, the parameter carries no value and the query fails. The
                ' Catch then logs the error and the method returns False.
                cmd.Parameters.AddWithValue("@TableName", TableName)
                Using reader As SqlDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim header As New TableMaster
                        header.RecordId = GetIntegerValue(reader("RecordId"), 0)
                        header.TableName = GetStringValue(reader("TableName"), "", True)
                        header.TableEntry = GetStringValue(reader("TableEntry"), "", True)
                        header.Description = GetStringValue(reader("Description"), "", True)
                        header.Status = GetStringValue(reader("STATUS"), "", True)
                        header.TimeStamp = GetDateValue(reader("TimeStamp"), #1/1/1900#)
                        masterList.Add(header)
                        ' True means at least one entry exists for that name. Zero matches and a
                        ' failed query both return False.
                        result = True
                    End While
                End Using
            End Using
        Catch ex As Exception
            ' As in the other readers, errorMsg is left unset and the error goes only to the log.
            LogMsg(LogLevel.Warning, "selectAllTableMasterByName Error=[{0}]", ex.Message)
        End Try
        Return result
    End Function

End Class
End Namespace
