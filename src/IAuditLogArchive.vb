' Audit archive view. It takes string date bounds, an optional client Guid and an AllRecords flag,
' and it receives the client list and the log rows as a DataTable.
Imports vellaLix.Data


Public Interface IAuditLogArchive
    WriteOnly Property ClientList() As ICollection(Of UserVisibleClientList)
    Property FromDate() As String
    Property ToDate() As String
    WriteOnly Property AuditLogList() As DataTable
    Property ClientGUID() As Guid

    ReadOnly Property AllRecords() As Boolean
End Interface
