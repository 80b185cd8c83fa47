Namespace RenroVo.Mivivio.Core

''' <summary>
''' Messages and operation names of the TableMaster and ObservationLog operations. The Insert and
''' Update names also name transactions, so they stay within SQL Server's 32 characters.
''' </summary>
Friend NotInheritable Class CoreConstants

    ''' <summary>
    ''' Generic fallback text with no placeholders, so it can be shown as is.
    ''' </summary>
    Friend Const UnknownErrMsg As String = "Unknown error"

    ''' <summary>
    ''' Holds the transaction timing format, plus the nested operation names and database messages.
    ''' </summary>
    Friend NotInheritable Class GlxTrk

        ''' <summary>
        ''' {0} time, {1} masked token, {2} caller, {3} milliseconds.
        ''' </summary>
        Friend Const TransactionProc As String = "{0} transaction auth={1} caller={2} took {3} ms"

        Friend NotInheritable Class Operations
            ''' <summary>
            ''' This name is 26 characters, six under the 32-character transaction name limit, so a
            ''' longer name here must be checked against that limit.
            ''' </summary>
            Friend Const InternalTableMaster_Insert As String = "InternalTableMaster_Insert"
            Friend Const InternalTableMaster_Update As String = "InternalTableMaster_Update"
            Friend Const InternalTableMaster_GetByRecordId As String = "InternalTableMaster_GetByRecordId"
            Friend Const InternalTableMaster_GetByTableName As String = "InternalTableMaster_GetByTableName"
            Friend Const InternalTableMaster_GetAll As String = "InternalTableMaster_GetAll"
            ''' <summary>
            ''' The ObservationLog lookup names run to 36 and 35 characters, over the 32-character
            ''' limit, so they fit only where they are not used as transaction names.
            ''' </summary>
            Friend Const InternalObservationLog_GetByRecordId As String = "InternalObservationLog_GetByRecordId"
            Friend Const InternalObservationLog_GetByRFIDEPC As String = "InternalObservationLog_GetByRFIDEPC"
        End Class

        ''' <summary>
        ''' The first three messages are plain text; QueryProc and the two transaction messages
        ''' below expect format arguments.
        ''' </summary>
        Friend NotInheritable Class Db
            Friend Const CallToDbUtil As String = "Calling the database"
            Friend Const CantConnect As String = "Unable to connect to the database"
            Friend Const NoRecord As String = "No matching record"
            ''' <summary>
            ''' {0} caller, {1} milliseconds.
            ''' </summary>
            Friend Const QueryProc As String = "Query from {0} took {1} ms"
            ''' <summary>
            ''' Both transaction messages take a single argument in {0}.
            ''' </summary>
            Friend Const UnableToCommitTrans As String = "Unable to commit the transaction: {0}"
            Friend Const UnableToExecuteMsg As String = "Unable to execute the query"
            Friend Const UnableToRollbackTrans As String = "Unable to roll back the transaction: {0}"
        End Class

    End Class

End Class

End Namespace
