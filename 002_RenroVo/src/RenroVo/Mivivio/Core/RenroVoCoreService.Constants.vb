Namespace RenroVo.Mivivio.Core
Partial Public Class RenroVoCoreService

    ' Messages of the product, pallet and bundle operations. The cCmd_ and SqlTransactionName
    ' values also name transactions, so each stays within SQL Server's 32 characters.
    Private Const msgNoDBConnection As String = "No database connection"
    Private Const msgErrorGettingDBData As String = "Error getting data from the database"
    ''' <summary>
    ''' "PRODUCT" is one shared name, so every transaction started with it carries the same label,
    ''' unlike the per-operation cCmd_ names below.
    ''' </summary>
    Private Const SqlTransactionName As String = "PRODUCT"
    Private Const cERR_CLIENT_UNKNOWN As String = "Unknown client"
    Private Const cERR_DB_PROBLEM_CONNECTING As String = "Problem connecting to the database"
    ''' <summary>
    ''' The two "no matches" messages differ only in naming bundles or pallets, so the text shows
    ''' which kind of lookup came back empty.
    ''' </summary>
    Private Const cERR_BUNDLES_NO_MATCHES_DB As String = "No matching bundles in the database"
    Private Const cERR_PALLETS_NO_MATCHES_DB As String = "No matching pallets in the database"
    ''' <summary>
    ''' Each cCmd_ value is its constant's name without the prefix. That makes a logged name easy to
    ''' trace back to its constant.
    ''' </summary>
    Private Const cCmd_Bundles_UpdatePallets As String = "Bundles_UpdatePallets"
    Private Const cCmd_Bundles_Delete As String = "Bundles_Delete"
    Private Const cCmd_Bundles_GetByByRecordId As String = "Bundles_GetByByRecordId"
    Private Const cCmd_Bundles_GetByByPalletEPC As String = "Bundles_GetByByPalletEPC"
    Private Const cCmd_Bundles_GetByCreation As String = "Bundles_GetByCreation"
    Private Const cCmd_Pallets_GetByByRecordId As String = "Pallets_GetByByRecordId"

End Class
End Namespace
