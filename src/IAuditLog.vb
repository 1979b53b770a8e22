' Audit log view: string date bounds and a write-only XPDataView of log entries.
Imports DevExpress.Xpo

Public Interface IAuditLog

    Property FromDate() As String
    Property ToDate() As String
    WriteOnly Property AuditLogList() As XPDataView

End Interface
