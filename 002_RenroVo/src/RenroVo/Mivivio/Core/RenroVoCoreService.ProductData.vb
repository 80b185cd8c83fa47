' Two shared helpers of the partial RenroVoCoreService move Product records between a Product
' object and SQL Server stored procedures. TryUpdateProduct loads a caller-supplied command with
' one parameter per Product field and runs p_UpdateProduct. TryLoadProducts runs p_GetProduct for
' one record id and maps each returned row into a new Product. Both report through a Boolean plus
' a ByRef error string: exceptions raised inside their Try blocks are caught, logged through
' AppLogger, and their message copied into sErrorDetails. Parameter names in the update and column
' names in the load must match what the stored procedures declare and return.
Imports RenleTro.RenroVo.Mivivio.Core
Imports RenleTro.Logger
Imports RenleTro.Data
Imports RenleTro.Data.SqlConnectionManager
Imports System.ServiceModel
Imports System.Data.SqlClient

Namespace RenroVo.Mivivio.Core
Partial Public Class RenroVoCoreService
    Implements ICoreService

#Region "Product Functions"

    ''' <summary>
    ''' Returns True only when ExecuteNonQuery reports at least one changed row. The caller owns
    ''' eUpdateCmd and its connection; the method opens that connection when needed but never closes
    ''' it. sErrorDetails is written only in the Catch, so after a normal run it keeps whatever
    ''' value the caller passed in.
    ''' </summary>
    Private Shared Function TryUpdateProduct(ByVal eUpdateCmd As SqlCommand, _
        ByVal p As Product, _
        ByRef sErrorDetails As String) As Boolean

        Dim bResult As Boolean = False

        Try
            AppLogger.LogMsg(LogLevel.Debug, "In ProductUpdateDatabase()")

            ' The same command object can be passed in again for another product, so earlier
            ' parameters are removed first; without this a second call would add a second set of
            ' identically named parameters.
            eUpdateCmd.Parameters.Clear()

            eUpdateCmd.CommandText = "p_UpdateProduct"
            eUpdateCmd.CommandType = CommandType.StoredProcedure

            ' Add all of the parameters
            eUpdateCmd.Parameters.Add(AsSqlParameter("@RecordID", p.RecordId))
            ' The two-argument AsSqlParameter calls carry the numeric identifier fields. The
            ' string fields also pass a size (10, 20, 50, 100 or 500), which should stay in step
            ' with the column widths the procedure declares.
            eUpdateCmd.Parameters.Add(AsSqlParameter("@CompanyPrefix", p.CompanyPrefix))
            eUpdateCmd.Parameters.Add(AsSqlParameter("@GTIN", p.GTIN))
            eUpdateCmd.Parameters.Add(AsSqlParameter("@GTIN12", p.GTIN12))
            eUpdateCmd.Parameters.Add(AsSqlParameter("@GTIN13", p.GTIN13))
            eUpdateCmd.Parameters.Add(AsSqlParameter("@BrandName", p.BrandName, 50, False))
            eUpdateCmd.Parameters.Add(AsSqlParameter("@Brand1Language", p.Brand1Language, 10, False))
            eUpdateCmd.Parameters.Add(AsSqlParameter("@ProductDescription", p.ProductDescription, 100, False))
            eUpdateCmd.Parameters.Add(AsSqlParameter("@Desc1Language", p.Desc1Language, 10, False))
            eUpdateCmd.Parameters.Add(AsSqlParameter("@ProductIndustry", p.ProductIndustry, 50, False))
            eUpdateCmd.Parameters.Add(AsSqlParameter("@PackagingLevel", p.PackagingLevel, 50, False))
            eUpdateCmd.Parameters.Add(AsSqlParameter("@IsVariable", p.IsVariable, False))
            eUpdateCmd.Parameters.Add(AsSqlParameter("@IsPurchasable", p.IsPurchasable, False))
            eUpdateCmd.Parameters.Add(AsSqlParameter("@StatusLabel", p.StatusLabel, 50, False))
            eUpdateCmd.Parameters.Add(AsSqlParameter("@DateAvailableforReuse", p.DateAvailableforReuse, False))

            ' Each dimension, weight and net-content count is added as a Decimal parameter by name
            ' and then given its value in a second step, rather than going through AsSqlParameter;
            ' no precision or scale is set here.
            eUpdateCmd.Parameters.Add("@Height", SqlDbType.Decimal)
            eUpdateCmd.Parameters("@Height").Value = p.Height

            eUpdateCmd.Parameters.Add("@Width", SqlDbType.Decimal)
            eUpdateCmd.Parameters("@Width").Value = p.Width

            eUpdateCmd.Parameters.Add("@Depth", SqlDbType.Decimal)
            eUpdateCmd.Parameters("@Depth").Value = p.Depth

            eUpdateCmd.Parameters.Add(AsSqlParameter("@DimensionMeasure", p.DimensionMeasure, 50, False))

            eUpdateCmd.Parameters.Add("@GrossWeight", SqlDbType.Decimal)
            eUpdateCmd.Parameters("@GrossWeight").Value = p.GrossWeight

            eUpdateCmd.Parameters.Add("@NetWeight", SqlDbType.Decimal)
            eUpdateCmd.Parameters("@NetWeight").Value = p.NetWeight

            eUpdateCmd.Parameters.Add(AsSqlParameter("@WeightMeasure", p.WeightMeasure, 50, False))
            eUpdateCmd.Parameters.Add(AsSqlParameter("@SKU", p.SKU, 50, False))
            eUpdateCmd.Parameters.Add(AsSqlParameter("@Comments", p.Comments, 500, False))
            eUpdateCmd.Parameters.Add(AsSqlParameter("@HasImage", p.HasImage, False))
            eUpdateCmd.Parameters.Add(AsSqlParameter("@CCPEnhanced", p.CCPEnhanced, False))
            eUpdateCmd.Parameters.Add(AsSqlParameter("@SubBrandName", p.SubBrandName, 50, False))
            eUpdateCmd.Parameters.Add(AsSqlParameter("@ProductDescriptionShort", p.ProductDescriptionShort, 100, False))
            eUpdateCmd.Parameters.Add(AsSqlParameter("@LabelDescription", p.LabelDescription, 50, False))

            eUpdateCmd.Parameters.Add("@NetContent1Count", SqlDbType.Decimal)
            eUpdateCmd.Parameters("@NetContent1Count").Value = p.NetContent1Count

            eUpdateCmd.Parameters.Add(AsSqlParameter("@NetContent1UnitOfMeasure", p.NetContent1UnitOfMeasure, 50, False))

            eUpdateCmd.Parameters.Add("@NetContent2Count", SqlDbType.Decimal)
            eUpdateCmd.Parameters("@NetContent2Count").Value = p.NetContent2Count

            eUpdateCmd.Parameters.Add(AsSqlParameter("@NetContent2UnitOfMeasure", p.NetContent2UnitOfMeasure, 50, False))

            eUpdateCmd.Parameters.Add("@NetContent3Count", SqlDbType.Decimal)
            eUpdateCmd.Parameters("@NetContent3Count").Value = p.NetContent3Count

            eUpdateCmd.Parameters.Add(AsSqlParameter("@NetContent3UnitOfMeasure", p.NetContent3UnitOfMeasure, 50, False))
            eUpdateCmd.Parameters.Add(AsSqlParameter("@BrandName2", p.BrandName2, 50, False))
            eUpdateCmd.Parameters.Add(AsSqlParameter("@Brand2Language", p.Brand2Language, 10, False))
            eUpdateCmd.Parameters.Add(AsSqlParameter("@Description2", p.Description2, 100, False))
            eUpdateCmd.Parameters.Add(AsSqlParameter("@GlobalProductClassification", p.GlobalProductClassification, 50, False))
            eUpdateCmd.Parameters.Add(AsSqlParameter("@ImageURL", p.ImageURL, 100, False))
            eUpdateCmd.Parameters.Add(AsSqlParameter("@ImageURLValidation", p.ImageURLValidation, 100, False))
            eUpdateCmd.Parameters.Add(AsSqlParameter("@TargetMarket", p.TargetMarket, 50, False))
            eUpdateCmd.Parameters.Add(AsSqlParameter("@LastModifiedDate", p.LastModifiedDate, False))
            eUpdateCmd.Parameters.Add(AsSqlParameter("@ProductFamily", p.ProductFamily, 20, False))

            Dim RowsChanged As Integer = 0

            ' Opening only when the state is not Open lets a caller pass either an open or a
            ' closed connection; any exception from Open is handled by the Catch below.
            If eUpdateCmd.Connection.State <> ConnectionState.Open Then
                eUpdateCmd.Connection.Open()
            End If

            ' ExecuteNonQuery returns the number of affected rows, or -1 when the procedure runs
            ' with SET NOCOUNT ON, so the procedure must report its row count for this method to
            ' succeed.
            RowsChanged = eUpdateCmd.ExecuteNonQuery()

            AppLogger.LogMsgUncond(RenleTro.Logger.LogLevel.Debug, "ProductUpdateDatabase() SQL: {0}", eUpdateCmd.CommandText)

            AppLogger.LogMsgUncond(RenleTro.Logger.LogLevel.Debug, "ProductUpdateDatabase() RowsChanged: {0}", RowsChanged.ToString())

            ' Example: a count of 1 gives True. A count of 0 or -1 gives False without any
            ' exception, so in that case sErrorDetails is left unchanged and a caller cannot tell
            ' it apart from a success by that string alone.
            If RowsChanged > 0 Then
                bResult = True
            End If

            AppLogger.LogMsgUncond(RenleTro.Logger.LogLevel.Debug, "ProductUpdateDatabase() bResult: {0}", bResult.ToString())

        Catch ex As Exception
            bResult = False
            ' The exception message is the only error detail handed back; the warning logged next
            ' also records the product's GTIN.
            sErrorDetails = ex.Message
            AppLogger.LogMsg(LogLevel.Warning, "Product Update Failed. GTIN: {0}, Error Message: {1}", p.GTIN.ToString(), ex.Message)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Fills Products with every row p_GetProduct returns for iRecordNo. Returns True only if at
    ''' least one row was read, so a record id with no rows yields False, an empty list and no error
    ''' message. Unlike TryUpdateProduct, this method does not open eConn; the caller must pass an
    ''' open connection, or ExecuteReader throws and the method returns False.
    ''' </summary>
    Private Shared Function TryLoadProducts(ByVal eConn As SqlConnection, _
        ByVal iRecordNo As Integer, _
        ByRef sErrorDetails As String, _
        ByRef Products As List(Of Product)) As Boolean

        Dim bResult As Boolean = False

        ' Initialize the return structure/value
        Products = New List(Of Product)

        Try

            ' The command is created on eConn and disposed when the block ends; the reader inside
            ' is disposed first, freeing the connection for later commands.
            Using eCmd As SqlCommand = eConn.CreateCommand
                eCmd.CommandText = "p_GetProduct"
                eCmd.CommandType = CommandType.StoredProcedure

                ' AddWithValue infers the parameter type from the Integer argument, so @RecordID
                ' goes as an int.
                eCmd.Parameters.AddWithValue("@RecordID", iRecordNo)

                Using eRdr As SqlDataReader = eCmd.ExecuteReader
                    ' Each row becomes its own Product; bResult is set to True inside the loop, so
                    ' it changes from False only when Read returns at least one row.
                    Do While eRdr.Read()
                        ' Create a new instance of the product object to hold the data
                        ' from the database.
                        Dim CurrentProduct As New Product

                        ' Every column is read through a Get*Value helper given a fallback: 0 for
                        ' integer and long fields, an empty string for text, ChrW(0) for
                        ' single-character flags, #1/1/1900# for dates, and 0D for decimals.
                        CurrentProduct.RecordId = GetIntegerValue(eRdr("RecordID"), 0)
                        CurrentProduct.CompanyPrefix = GetLongValue(eRdr("CompanyPrefix"), 0)
                        CurrentProduct.GTIN = GetLongValue(eRdr("GTIN"), 0)
                        CurrentProduct.GTIN12 = GetLongValue(eRdr("GTIN12"), 0)
                        CurrentProduct.GTIN13 = GetLongValue(eRdr("GTIN13"), 0)
                        CurrentProduct.BrandName = GetStringValue(eRdr("BrandName"), "", True)
                        CurrentProduct.Brand1Language = GetStringValue(eRdr("Brand1Language"), "", True)
                        CurrentProduct.ProductDescription = GetStringValue(eRdr("ProductDescription"), "", True)
                        CurrentProduct.Desc1Language = GetStringValue(eRdr("Desc1Language"), "", True)
                        CurrentProduct.ProductIndustry = GetStringValue(eRdr("ProductIndustry"), "", True)
                        CurrentProduct.PackagingLevel = GetStringValue(eRdr("PackagingLevel"), "", True)
                        CurrentProduct.IsVariable = GetCharValue(eRdr("IsVariable"), ChrW(0))
                        ' Unlike the other flag columns, IsPurchasable is read as a string with
                        ' the last argument False and then converted with CChar, which keeps the
                        ' string's first character.
                        CurrentProduct.IsPurchasable = CChar(GetStringValue(eRdr("IsPurchasable"), "", False))
                        CurrentProduct.StatusLabel = GetStringValue(eRdr("StatusLabel"), "", True)
                        ' #1/1/1900# is the fallback handed to GetDateValue, so callers checking
                        ' for an unset reuse date should compare against it rather than against
                        ' Nothing.
                        CurrentProduct.DateAvailableforReuse = GetDateValue(eRdr("DateAvailableforReuse"), #1/1/1900#)
                        CurrentProduct.Height = GetDecimalValue(eRdr("Height"), 0D)
                        CurrentProduct.Width = GetDecimalValue(eRdr("Width"), 0D)
                        CurrentProduct.Depth = GetDecimalValue(eRdr("Depth"), 0D)
                        CurrentProduct.DimensionMeasure = GetStringValue(eRdr("DimensionMeasure"), "", True)
                        CurrentProduct.GrossWeight = GetDecimalValue(eRdr("GrossWeight"), 0D)
                        CurrentProduct.NetWeight = GetDecimalValue(eRdr("NetWeight"), 0D)
                        CurrentProduct.WeightMeasure = GetStringValue(eRdr("WeightMeasure"), "", True)
                        CurrentProduct.SKU = GetStringValue(eRdr("SKU"), "", True)
                        CurrentProduct.Comments = GetStringValue(eRdr("Comments"), "", True)
                        CurrentProduct.HasImage = GetCharValue(eRdr("HasImage"), ChrW(0))
                        CurrentProduct.CCPEnhanced = GetCharValue(eRdr("CCPEnhanced"), ChrW(0))
                        CurrentProduct.SubBrandName = GetStringValue(eRdr("SubBrandName"), "", True)
                        CurrentProduct.ProductDescriptionShort = GetStringValue(eRdr("ProductDescriptionShort"), "", True)
                        CurrentProduct.LabelDescription = GetStringValue(eRdr("LabelDescription"), "", True)
                        CurrentProduct.NetContent1Count = GetDecimalValue(eRdr("NetContent1Count"), 0D)
                        CurrentProduct.NetContent1UnitOfMeasure = GetStringValue(eRdr("NetContent1UnitOfMeasure"), "", True)
                        CurrentProduct.NetContent2Count = GetDecimalValue(eRdr("NetContent2Count"), 0D)
                        CurrentProduct.NetContent2UnitOfMeasure = GetStringValue(eRdr("NetContent2UnitOfMeasure"), "", True)
                        CurrentProduct.NetContent3Count = GetDecimalValue(eRdr("NetContent3Count"), 0D)
                        CurrentProduct.NetContent3UnitOfMeasure = GetStringValue(eRdr("NetContent3UnitOfMeasure"), "", True)
                        CurrentProduct.BrandName2 = GetStringValue(eRdr("BrandName2"), "", True)
                        CurrentProduct.Brand2Language = GetStringValue(eRdr("Brand2Language"), "", True)
                        CurrentProduct.Description2 = GetStringValue(eRdr("Description2"), "", True)
                        CurrentProduct.GlobalProductClassification = GetStringValue(eRdr("GlobalProductClassification"), "", True)
                        CurrentProduct.ImageURL = GetStringValue(eRdr("ImageURL"), "", True)
                        CurrentProduct.ImageURLValidation = GetStringValue(eRdr("ImageURLValidation"), "", True)
                        CurrentProduct.TargetMarket = GetStringValue(eRdr("TargetMarket"), "", True)
                        CurrentProduct.LastModifiedDate = GetDateValue(eRdr("LastModifiedDate"), #1/1/1900#)
                        ' Column names here must match the result set of p_GetProduct; a renamed
                        ' or missing column makes the reader indexer throw, which ends the loop
                        ' through the Catch.
                        CurrentProduct.ProductFamily = GetStringValue(eRdr("ProductFamily"), "", True)
                        ' Add the current product to the list
                        Products.Add(CurrentProduct)


                        '' Set the output variables to indicate that everything
                        '' was successfully executed.
                        bResult = True
                    Loop
                End Using

            End Using

        Catch ex As Exception
            ' When an exception occurs partway through the rows, Products still holds the products
            ' added before the failure even though False is returned, so callers should not rely
            ' on the list after a False result.
            bResult = False
            sErrorDetails = ex.Message
            AppLogger.LogMsg(LogLevel.Error, "Products Get Failed : {0}", ex.Message)
        End Try

        ' True means at least one row was mapped without an exception; in every other case the
        ' Boolean is False and the list holds whatever was added before reading stopped.
        Return bResult


    End Function

#End Region

End Class
End Namespace
