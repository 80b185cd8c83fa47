' These two functions read product rows from SQL Server into lists of Product objects. One filters
' by a brand group string and the other by a numeric brand family id. The caller passes in a
' connection; neither function opens or closes it, so it must already be open when ExecuteReader
' runs. Each function runs a command text stored in the project resources with one parameter, then
' copies every column of each row onto a new Product through SqlConnectionManager getters that
' take a fallback value. Results come back through ByRef arguments, and the Boolean result is True
' only when at least one row was read and no exception was raised.
Imports RenleTro.Data
Imports RenleTro.RenroVo.Mivivio.Core
Imports RenleTro.Logger

Namespace RenroVo.Mivivio.Core
Partial Public Class RenroVoCoreService
    Implements RenleTro.RenroVo.Mivivio.Core.ICoreService

#Region "Products"

    ''' <summary>
    ''' Result rules, traced through the code: three matching rows give a list of three and True.
    ''' Zero rows give an empty list and False, and status is left untouched, so the return value
    ''' alone cannot tell an empty result from a failure. A caller that needs to tell them apart
    ''' should clear status before the call.
    ''' </summary>
    Private Shared Function LoadProductsByCode _
        (connection As SqlClient.SqlConnection, brandGroup As String, ByRef status As String, ByRef products As List(Of Product)) As Boolean

        'Set the default return value to False
        LoadProductsByCode = False

        'Assign ByRef that need assignment
        products = New List(Of Product)

        ' The Try covers creating the command, executing it and mapping every row. A SQL error, a
        ' missing column or a failed conversion therefore all end in the Catch below rather than
        ' reaching the caller.
        Try

            'Create the command
            Using command As SqlClient.SqlCommand = connection.CreateCommand

                'Set the command text
                command.CommandText = My.Resources.SelectProductsByBrandGroup

                'Add parameters
                command.Parameters.AddWithValue("@brandGroup", brandGroup)

                'Read the results
                Using reader As SqlClient.SqlDataReader = command.ExecuteReader 'this executes the request and puts the result into the reader
                    ' Each Read moves to the next row. The function's result becomes True inside
                    ' this loop, so it turns True only once the first row has been added.
                    While reader.Read
                        ' A fresh Product is created on every pass, so each list entry is a
                        ' separate object.
                        Dim p As New Product

                        ' Each getter's second argument is the fallback it can return in place of
                        ' the column value: 0 for ids, GTINs and measurements, ChrW(0) for
                        ' single-character flags, and 1900-01-01 for dates.
                        p.RecordId = SqlConnectionManager.GetIntegerValue(reader("RecordID"), 0)
                        ' GTINs and company prefixes are read as Long. A 14-digit GTIN such as
                        ' 99,999,999,999,999 is far above Integer's limit of 2,147,483,647.
                        p.CompanyPrefix = SqlConnectionManager.GetLongValue(reader("companyPrefix"), 0)
                        p.GTIN = SqlConnectionManager.GetLongValue(reader("gtin"), 0)
                        p.GTIN12 = SqlConnectionManager.GetLongValue(reader("gtin12"), 0)
                        p.GTIN13 = SqlConnectionManager.GetLongValue(reader("gtin13"), 0)
                        p.BrandName = SqlConnectionManager.GetStringValue(reader("brandName"))
                        p.Brand1Language = SqlConnectionManager.GetStringValue(reader("brand1Language"))
                        p.ProductDescription = SqlConnectionManager.GetStringValue(reader("productDescription"))
                        p.Desc1Language = SqlConnectionManager.GetStringValue(reader("desc1Language"))
                        p.ProductIndustry = SqlConnectionManager.GetStringValue(reader("productIndustry"))
                        p.PackagingLevel = SqlConnectionManager.GetStringValue(reader("packagingLevel"))
                        p.IsVariable = SqlConnectionManager.GetCharValue(reader("isVariable"), ChrW(0))
                        ' IsPurchasable is read as a string and narrowed with CChar, which keeps
                        ' only the first character. "Y" becomes "Y", "Yes" also becomes "Y", and
                        ' an empty string becomes ChrW(0). That matches the fallback the other
                        ' flag columns use.
                        p.IsPurchasable = CChar(SqlConnectionManager.GetStringValue(reader("isPurchasable"), "", False))
                        p.StatusLabel = SqlConnectionManager.GetStringValue(reader("statusLabel"))
                        p.DateAvailableforReuse = SqlConnectionManager.GetDateValue(reader("dateAvailableForReuse"), New Date(1900, 1, 1))
                        ' With a fallback of 0, a dimension or weight that comes back as the
                        ' fallback cannot be told apart from a true zero measurement.
                        p.Height = SqlConnectionManager.GetDecimalValue(reader("height"), 0)
                        p.Width = SqlConnectionManager.GetDecimalValue(reader("width"), 0)
                        p.Depth = SqlConnectionManager.GetDecimalValue(reader("depth"), 0)
                        p.DimensionMeasure = SqlConnectionManager.GetStringValue(reader("dimensionMeasure"))
                        p.GrossWeight = SqlConnectionManager.GetDecimalValue(reader("grossWeight"), 0)
                        p.NetWeight = SqlConnectionManager.GetDecimalValue(reader("netWeight"), 0)
                        p.WeightMeasure = SqlConnectionManager.GetStringValue(reader("weightMeasure"))
                        p.SKU = SqlConnectionManager.GetStringValue(reader("SKU"))
                        p.Comments = SqlConnectionManager.GetStringValue(reader("comments"))
                        p.HasImage = SqlConnectionManager.GetCharValue(reader("hasImage"), ChrW(0))
                        p.CCPEnhanced = SqlConnectionManager.GetCharValue(reader("ccpEnhanced"), ChrW(0))
                        p.SubBrandName = SqlConnectionManager.GetStringValue(reader("subBrandName"))

                        p.ProductDescriptionShort = SqlConnectionManager.GetStringValue(reader("productDescriptionShort"))
                        p.LabelDescription = SqlConnectionManager.GetStringValue(reader("labelDescription"))
                        p.NetContent1Count = SqlConnectionManager.GetDecimalValue(reader("netContent1Count"), 0)
                        p.NetContent1UnitOfMeasure = SqlConnectionManager.GetStringValue(reader("netContent1UnitOfMeasure"))
                        p.NetContent2Count = SqlConnectionManager.GetDecimalValue(reader("netContent2Count"), 0)
                        p.NetContent2UnitOfMeasure = SqlConnectionManager.GetStringValue(reader("netContent2UnitOfMeasure"))
                        p.NetContent3Count = SqlConnectionManager.GetDecimalValue(reader("netContent3Count"), 0)
                        p.NetContent3UnitOfMeasure = SqlConnectionManager.GetStringValue(reader("netContent3UnitOfMeasure"))
                        p.BrandName2 = SqlConnectionManager.GetStringValue(reader("brandName2"))
                        p.Brand2Language = SqlConnectionManager.GetStringValue(reader("brand2Language"))
                        p.Description2 = SqlConnectionManager.GetStringValue(reader("description2"))
                        p.GlobalProductClassification = SqlConnectionManager.GetStringValue(reader("globalProductClassification"))

                        p.ImageURL = SqlConnectionManager.GetStringValue(reader("imageURL"))
                        p.ImageURLValidation = SqlConnectionManager.GetStringValue(reader("imageURLValidation"))
                        p.TargetMarket = SqlConnectionManager.GetStringValue(reader("targetMarket"))

                        ' The column name is written in lower case. SqlDataReader's name lookup
                        ' first tries an exact match and then a case-insensitive one, so this
                        ' still resolves. A name that matches no column at all raises
                        ' IndexOutOfRangeException, which the Catch turns into False.
                        p.LastModifiedDate = SqlConnectionManager.GetDateValue(reader("lastmodifieddate"), New Date(1900, 1, 1))

                        p.ProductFamily = SqlConnectionManager.GetStringValue(reader("productFamily"))

                        'Add the Product object to the list
                        products.Add(p)

                        'Set the default return value to True
                        LoadProductsByCode = True

                    End While 'we are at the end of the reader records
                End Using
            End Using

        Catch ex As Exception

            ' Only the exception message is logged, not the stack trace or the brandGroup value
            ' that was queried. A failure after some rows still gives False, with the message in
            ' status.
            LoadProductsByCode = False
            ' status is assigned only here. After a successful call it still holds whatever value
            ' the caller passed in.
            status = ex.Message
            ' The message is passed as the argument to the resource text
            ' GtProductsServiceErrorExecutingSql, which the logger receives at error level.
            AppLogger.LogMsg(LogLevel.Err, My.Resources.GtProductsServiceErrorExecutingSql, ex.Message)
        End Try

    End Function

    Private Shared Function LoadProductsById _
        (connection As SqlClient.SqlConnection, brandFamilyId As Long, ByRef status As String, ByRef products As List(Of Product)) As Boolean

        'Set the default return value to False
        LoadProductsById = False

        'Assign ByRef that need assignment
        products = New List(Of Product)

        ' As in the brand group lookup, everything from command creation through row mapping is
        ' inside the Try, so any failure leaves an empty or partly filled list and returns False.
        Try

            'Create the command
            Using command As SqlClient.SqlCommand = connection.CreateCommand

                'Set the command text
                command.CommandText = My.Resources.SelectProductsByBrandFamily

                'Add parameters
                command.Parameters.AddWithValue("@brandFamilyId", brandFamilyId)

                'Read the results
                Using reader As SqlClient.SqlDataReader = command.ExecuteReader 'this executes the request and puts the result into the reader
                    ' The result turns True only inside this loop, after the first row is added. A
                    ' family id with no rows returns False with an empty list.
                    While reader.Read
                        ' One new Product per row, so no two entries in the list share state.
                        Dim p As New Product

                        ' This column-to-property mapping duplicates the one in LoadProductsByCode
                        ' line for line. Adding, renaming or retyping a column means changing both
                        ' blocks, or the two lookups will return differently filled Product
                        ' objects.
                        p.RecordId = SqlConnectionManager.GetIntegerValue(reader("RecordID"), 0)
                        p.CompanyPrefix = SqlConnectionManager.GetLongValue(reader("companyPrefix"), 0)
                        p.GTIN = SqlConnectionManager.GetLongValue(reader("gtin"), 0)
                        p.GTIN12 = SqlConnectionManager.GetLongValue(reader("gtin12"), 0)
                        p.GTIN13 = SqlConnectionManager.GetLongValue(reader("gtin13"), 0)
                        p.BrandName = SqlConnectionManager.GetStringValue(reader("brandName"))
                        p.Brand1Language = SqlConnectionManager.GetStringValue(reader("brand1Language"))
                        p.ProductDescription = SqlConnectionManager.GetStringValue(reader("productDescription"))
                        p.Desc1Language = SqlConnectionManager.GetStringValue(reader("desc1Language"))
                        p.ProductIndustry = SqlConnectionManager.GetStringValue(reader("productIndustry"))
                        p.PackagingLevel = SqlConnectionManager.GetStringValue(reader("packagingLevel"))
                        p.IsVariable = SqlConnectionManager.GetCharValue(reader("isVariable"), ChrW(0))
                        ' CChar keeps only the first character of the string and turns an empty
                        ' string into ChrW(0), so "N" and "No" both give "N".
                        p.IsPurchasable = CChar(SqlConnectionManager.GetStringValue(reader("isPurchasable"), "", False))
                        p.StatusLabel = SqlConnectionManager.GetStringValue(reader("statusLabel"))
                        ' Both date columns use 1900-01-01 as their fallback, the same as in the
                        ' brand group lookup.
                        p.DateAvailableforReuse = SqlConnectionManager.GetDateValue(reader("dateAvailableForReuse"), New Date(1900, 1, 1))
                        p.Height = SqlConnectionManager.GetDecimalValue(reader("height"), 0)
                        p.Width = SqlConnectionManager.GetDecimalValue(reader("width"), 0)
                        p.Depth = SqlConnectionManager.GetDecimalValue(reader("depth"), 0)
                        p.DimensionMeasure = SqlConnectionManager.GetStringValue(reader("dimensionMeasure"))
                        p.GrossWeight = SqlConnectionManager.GetDecimalValue(reader("grossWeight"), 0)
                        p.NetWeight = SqlConnectionManager.GetDecimalValue(reader("netWeight"), 0)
                        p.WeightMeasure = SqlConnectionManager.GetStringValue(reader("weightMeasure"))
                        p.SKU = SqlConnectionManager.GetStringValue(reader("SKU"))
                        p.Comments = SqlConnectionManager.GetStringValue(reader("comments"))
                        p.HasImage = SqlConnectionManager.GetCharValue(reader("hasImage"), ChrW(0))
                        p.CCPEnhanced = SqlConnectionManager.GetCharValue(reader("ccpEnhanced"), ChrW(0))
                        p.SubBrandName = SqlConnectionManager.GetStringValue(reader("subBrandName"))

                        p.ProductDescriptionShort = SqlConnectionManager.GetStringValue(reader("productDescriptionShort"))
                        p.LabelDescription = SqlConnectionManager.GetStringValue(reader("labelDescription"))
                        p.NetContent1Count = SqlConnectionManager.GetDecimalValue(reader("netContent1Count"), 0)
                        p.NetContent1UnitOfMeasure = SqlConnectionManager.GetStringValue(reader("netContent1UnitOfMeasure"))
                        p.NetContent2Count = SqlConnectionManager.GetDecimalValue(reader("netContent2Count"), 0)
                        p.NetContent2UnitOfMeasure = SqlConnectionManager.GetStringValue(reader("netContent2UnitOfMeasure"))
                        p.NetContent3Count = SqlConnectionManager.GetDecimalValue(reader("netContent3Count"), 0)
                        p.NetContent3UnitOfMeasure = SqlConnectionManager.GetStringValue(reader("netContent3UnitOfMeasure"))
                        p.BrandName2 = SqlConnectionManager.GetStringValue(reader("brandName2"))
                        p.Brand2Language = SqlConnectionManager.GetStringValue(reader("brand2Language"))
                        p.Description2 = SqlConnectionManager.GetStringValue(reader("description2"))
                        p.GlobalProductClassification = SqlConnectionManager.GetStringValue(reader("globalProductClassification"))

                        p.ImageURL = SqlConnectionManager.GetStringValue(reader("imageURL"))
                        p.ImageURLValidation = SqlConnectionManager.GetStringValue(reader("imageURLValidation"))
                        p.TargetMarket = SqlConnectionManager.GetStringValue(reader("targetMarket"))

                        ' The lower-case column name resolves through the reader's
                        ' case-insensitive fallback. A column missing from the query raises an
                        ' exception and ends the read with False.
                        p.LastModifiedDate = SqlConnectionManager.GetDateValue(reader("lastmodifieddate"), New Date(1900, 1, 1))

                        p.ProductFamily = SqlConnectionManager.GetStringValue(reader("productFamily"))

                        'Add the Product object to the list
                        products.Add(p)

                        'Set the default return value to True
                        LoadProductsById = True

                    End While 'we are at the end of the reader records
                End Using
            End Using

        Catch ex As Exception

            ' Only the exception message is logged, not the stack trace or the brandFamilyId that
            ' was queried. A failure after some rows still gives False, with the message in status.
            LoadProductsById = False
            ' Only the exception message reaches the caller. On success status keeps its incoming
            ' value, so a reused variable may still hold an older message.
            status = ex.Message
            ' The error is logged with the same resource text as the brand group lookup, so the
            ' log entry alone does not show which of the two lookups failed.
            AppLogger.LogMsg(LogLevel.Err, My.Resources.GtProductsServiceErrorExecutingSql, ex.Message)
        End Try

    End Function

#End Region

End Class
End Namespace
