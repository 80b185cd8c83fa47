' Adds pallets and products through stored procedures and reads pallet lists back into Pallet
' objects. Each helper returns a Boolean success flag, reports details through ByRef arguments,
' and catches and logs exceptions raised in its body instead of letting them propagate. The two
' add methods take a caller-owned SqlCommand, clear its parameters and reuse it. They open its
' connection when needed but never close it, so the caller controls the connection's lifetime. The
' two pallet loaders map the same columns with the same defaults: one runs on the connection it is
' given, and the other opens its own.
Imports System.Data
Imports System.Data.SqlClient


Imports LicenseValidator
Imports RenleTro.Logger
Imports RenleTro.Data
Imports RenleTro.RFID.Epc.SGTIN
Imports RenleTro.RenroVo.Mivivio.Core


Namespace RenroVo.Mivivio.Core
    Partial Public Class RenroVoCoreService
        Implements RenleTro.RenroVo.Mivivio.Core.ICoreService


#Region "Pallet Methods"

#Region "Get by Id"


#End Region

#End Region


        ''' <summary>
        ''' Inserts a pallet for the given RFID TID through AddNewPallet on the caller's command and
        ''' hands the new surrogate id back through Id.
        ''' </summary>
        Private Shared Function TryAddNewPallet(cmd As SqlCommand, RfidTid As String, ByRef errormessage As String, ByRef Id As Long) As Boolean
            ' -1 means no id has been read yet. Success requires newid > 0, so a missing row, a
            ' zero id or an exception all give False.
            Dim newid As Long = -1
            Try
                ' cmd is shared with the caller and may still hold parameters from an earlier
                ' statement. Any leftover parameter would also be sent to AddNewPallet, so the
                ' list is cleared first.
                cmd.Parameters.Clear()
                cmd.CommandText = "AddNewPallet"
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@RFIDTID", RfidTid)
                ' The connection is opened only when it is not already open, and it is left open
                ' afterwards for the caller.
                If cmd.Connection.State <> ConnectionState.Open Then
                    cmd.Connection.Open()
                End If
                AppLogger.LogMsg(LogLevel.Verbose, "AddNewPallet called to insert new Pallet {0} ", RfidTid)
                Using rdr = cmd.ExecuteReader
                    ' Each row overwrites newid, so the last row wins: rows with ids 7 then 9
                    ' leave newid at 9. RecordSurrogateID is read with 0 as the fallback value,
                    ' which counts as failure.
                    While rdr.Read()
                        newid = SqlConnectionManager.GetLongValue(rdr("RecordSurrogateID"), 0L)
                    End While
                End Using
                ' Puts CommandType back to Text so the caller can run plain SQL on the same
                ' command afterwards. This reset is skipped if the reader throws.
                cmd.CommandType = CommandType.Text
                AppLogger.LogMsg(LogLevel.Verbose, "AddNewPallet reported that new id is now the value of {0}", newid.ToString)
            Catch e As Exception
                ' errormessage is assigned only here, so an empty result returns False with
                ' errormessage unchanged.
                AppLogger.LogMsg(LogLevel.Exception, "AddNewPallet failed with Exception {0}", e.Message)
                errormessage = e.Message
            End Try
            Dim res As Boolean = newid > 0
            ' Id is written only for a positive id, and only then is the result True. After an
            ' exception, an empty result or a NULL id, the caller's Id stays as it was.
            If newid > 0 Then
                Id = newid
            End If


            Return res
        End Function


        ''' <summary>
        ''' Loads the pallets for a box id through GetPalletsBySGTIN on the caller's connection.
        ''' That connection must already be open, because this method does not open it.
        ''' ExecuteReader on a closed connection throws, and that is logged and returns False.
        ''' </summary>
        Private Shared Function TryLoadPallets(conn As SqlConnection, BoxId As Integer, ByRef msg As String, ByRef pallets As System.Collections.Generic.List(Of Pallet)) As Boolean
            Dim res As Boolean = False
            ' pallets is always replaced with a new list, even when the query fails, so callers
            ' never see stale entries.
            pallets = New System.Collections.Generic.List(Of Pallet)
            Try
                Using cmd As SqlCommand = conn.CreateCommand
                    cmd.CommandText = "GetPalletsBySGTIN"
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@BoxId", BoxId)
                    Using rdr = cmd.ExecuteReader
                        ' res becomes True on the first row, so an empty result and a failed query
                        ' both return False. If a read fails partway through, pallets keeps the
                        ' rows already added.
                        While rdr.Read()
                            Dim pallet As New Pallet
                            With pallet
                                ' NULL columns fall back to these values: RecordId 0,
                                ' ObservationTime of January 1, 1900, and empty strings. RFIDTID
                                ' alone falls back to the text "None".
                                .RecordId = SqlConnectionManager.GetIntegerValue(rdr("RecordSurrogateID"), 0)
                                .ObservationTime = SqlConnectionManager.GetDateValue(rdr("ObservationTime"), #1/1/1900#)
                                .Type = SqlConnectionManager.GetStringValue(rdr("Type"), "", True)
                                .Status = SqlConnectionManager.GetStringValue(rdr("Status"), "", True)
                                .RFIDEPC = SqlConnectionManager.GetStringValue(rdr("RFIDEPC"), "", True)
                                .RFIDTID = SqlConnectionManager.GetStringValue(rdr("RFIDTID"), "None", True)
                            End With
                            pallets.Add(pallet)
                            res = True
                        End While
                    End Using
                End Using
            Catch exSQL As Exception
                AppLogger.LogMsg(LogLevel.Exception, "GetPalletsBySGTIN failed with {0}", exSQL.Message)
            End Try

            Return res
        End Function

        ''' <summary>
        ''' Loads every pallet whose status matches PalletStatus through GetPalletsByStatus, mapping
        ''' columns exactly as TryLoadPallets does. It opens its own connection from the configured
        ''' RenroVo connection string instead of using conn, so the state of the caller's connection
        ''' does not affect it.
        ''' </summary>
        Private Shared Function TryLoadPalletsByKey(conn As SqlConnection, ByVal PalletStatus As String, ByRef msg As String, ByRef pallets As System.Collections.Generic.List(Of Pallet)) As Boolean
            Dim res As Boolean = False
            pallets = New System.Collections.Generic.List(Of Pallet)
            Try

                ' The nested Using blocks dispose the command and the connection even when
                ' opening, ExecuteReader or a read throws. The explicit Close below runs only when
                ' the read loop finishes normally.
                Using statusConn As New SqlConnection(ConnectionConfig.DataPathProvider.GetRenroVoConnectionString())
                    Using cmd As SqlCommand = statusConn.CreateCommand
                        cmd.CommandText = "GetPalletsByStatus"
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Parameters.AddWithValue("@Status", PalletStatus)
                        If statusConn.State <> ConnectionState.Open Then statusConn.Open()

                        Using rdr = cmd.ExecuteReader
                            While rdr.Read()
                                Dim pallet As New Pallet
                                With pallet
                                    .RecordId = SqlConnectionManager.GetIntegerValue(rdr("RecordSurrogateID"), 0)
                                    .ObservationTime = SqlConnectionManager.GetDateValue(rdr("ObservationTime"), #1/1/1900#)
                                    .Type = SqlConnectionManager.GetStringValue(rdr("Type"), "", True)
                                    .Status = SqlConnectionManager.GetStringValue(rdr("Status"), "", True)
                                    .RFIDEPC = SqlConnectionManager.GetStringValue(rdr("RFIDEPC"), "", True)
                                    .RFIDTID = SqlConnectionManager.GetStringValue(rdr("RFIDTID"), "None", True)
                                End With
                                pallets.Add(pallet)
                                res = True
                            End While
                        End Using
                        ' Once the reader is disposed the connection can be closed here; Dispose
                        ' at the end of the Using block covers every other path.
                        If statusConn.State = ConnectionState.Open Then statusConn.Close()
                    End Using
                End Using

            Catch exSQL As Exception
                AppLogger.LogMsg(LogLevel.Exception, "GetPalletsBySGTIN failed with {0}", exSQL.Message)
            End Try
            Return res
        End Function

#Region "Product"

        ''' <summary>
        ''' Inserts p through the AddProduct stored procedure using the caller's command and
        ''' connection. It returns True only when the procedure reports at least one affected row.
        ''' </summary>
        Private Shared Function TrySaveProduct(cmd As SqlCommand, p As Product, ByRef errormessage As String) As Boolean
            Dim res As Boolean = False
            Try
                AppLogger.LogMsg(LogLevel.Verbose, "Attempting to add a Product")
                cmd.Parameters.Clear()
                cmd.CommandText = "AddProduct"
                cmd.CommandType = CommandType.StoredProcedure
                ' Text fields go through AsSqlParameter with an explicit size argument (10, 20,
                ' 50, 100 or 500). Boolean and date fields use the overload that takes no size.
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@CompanyPrefix", p.CompanyPrefix))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@GTIN", p.GTIN))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@GTIN12", p.GTIN12))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@GTIN13", p.GTIN13))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@BrandName", p.BrandName, 50, False))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@Brand1Language", p.Brand1Language, 10, False))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@ProductDescription", p.ProductDescription, 100, False))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@Desc1Language", p.Desc1Language, 10, False))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@ProductIndustry", p.ProductIndustry, 50, False))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@PackagingLevel", p.PackagingLevel, 50, False))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@IsVariable", p.IsVariable, False))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@IsPurchasable", p.IsPurchasable, False))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@StatusLabel", p.StatusLabel, 50, False))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@DateAvailableforReuse", p.DateAvailableforReuse, False))
                ' Measurement and count fields are typed explicitly as SqlDbType.Decimal and get
                ' their values assigned afterwards. This applies to Height, Width, Depth,
                ' GrossWeight, NetWeight and the three NetContent counts.
                cmd.Parameters.Add("@Height", SqlDbType.Decimal)
                cmd.Parameters("@Height").Value = p.Height
                cmd.Parameters.Add("@Width", SqlDbType.Decimal)
                cmd.Parameters("@Width").Value = p.Width
                cmd.Parameters.Add("@Depth", SqlDbType.Decimal)
                cmd.Parameters("@Depth").Value = p.Depth
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@DimensionMeasure", p.DimensionMeasure, 50, False))
                cmd.Parameters.Add("@GrossWeight", SqlDbType.Decimal)
                cmd.Parameters("@GrossWeight").Value = p.GrossWeight
                cmd.Parameters.Add("@NetWeight", SqlDbType.Decimal)
                cmd.Parameters("@NetWeight").Value = p.NetWeight
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@WeightMeasure", p.WeightMeasure, 50, False))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@SKU", p.SKU, 50, False))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@Comments", p.Comments, 500, False))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@HasImage", p.HasImage, False))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@CCPEnhanced", p.CCPEnhanced, False))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@SubBrandName", p.SubBrandName, 50, False))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@ProductDescriptionShort", p.ProductDescriptionShort, 100, False))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@LabelDescription", p.LabelDescription, 50, False))
                cmd.Parameters.Add("@NetContent1Count", SqlDbType.Decimal)
                cmd.Parameters("@NetContent1Count").Value = p.NetContent1Count
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@NetContent1UnitOfMeasure", p.NetContent1UnitOfMeasure, 50, False))
                cmd.Parameters.Add("@NetContent2Count", SqlDbType.Decimal)
                cmd.Parameters("@NetContent2Count").Value = p.NetContent2Count
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@NetContent2UnitOfMeasure", p.NetContent2UnitOfMeasure, 50, False))
                cmd.Parameters.Add("@NetContent3Count", SqlDbType.Decimal)
                cmd.Parameters("@NetContent3Count").Value = p.NetContent3Count
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@NetContent3UnitOfMeasure", p.NetContent3UnitOfMeasure, 50, False))

                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@BrandName2", p.BrandName2, 50, False))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@Brand2Language", p.Brand2Language, 10, False))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@Description2", p.Description2, 100, False))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@GlobalProductClassification", p.GlobalProductClassification, 50, False))

                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@ImageURL", p.ImageURL, 100, False))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@ImageURLValidation", p.ImageURLValidation, 100, False))

                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@TargetMarket", p.TargetMarket, 50, False))

                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@LastModifiedDate", p.LastModifiedDate, False))
                cmd.Parameters.Add(SqlConnectionManager.AsSqlParameter("@ProductFamily", p.ProductFamily, 20, False))


                ' rowsAffected starts at 0, so res stays False unless ExecuteNonQuery completes
                ' and reports a positive count.
                Dim rowsAffected As Integer = 0
                If cmd.Connection.State <> ConnectionState.Open Then
                    cmd.Connection.Open()
                End If
                ' ExecuteNonQuery returns the number of rows the procedure affected, or -1 when
                ' row counting is turned off with SET NOCOUNT ON. With -1, res stays False even if
                ' the insert took place.
                rowsAffected = cmd.ExecuteNonQuery
                AppLogger.LogMsgUncond(LogLevel.Verbose, "AddProduct completed: {0}" & vbCrLf, cmd.CommandText)
                AppLogger.LogMsgUncond(LogLevel.Verbose, "AddProduct reported {0} results affected", rowsAffected.ToString)
                If rowsAffected > 0 Then res = True
                AppLogger.LogMsgUncond(LogLevel.Verbose, "Result of AddProduct is {0}", res.ToString)
            Catch err As Exception
                ' errormessage is set only here. A zero or negative row count returns False and
                ' leaves errormessage untouched.
                res = False
                errormessage = err.Message
                AppLogger.LogMsg(LogLevel.Error, "Exception occured while attempting to add a new Product:  {0}, Message: {1}", p.GTIN.ToString, err.Message)
            End Try
            Return res
        End Function

#End Region

    End Class


End Namespace
