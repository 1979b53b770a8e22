Public Class AuditLogArchivePresenter
    Private _view As IAuditLogArchive

    ''' <summary>
    ''' The range is half-open: the from date is included and the to date is excluded. Results are
    ''' newest first. NOLOCK reads without shared locks, so rows from uncommitted transactions may
    ''' appear.
    ''' </summary>
    Private strSQLClient As String = "SELECT * FROM Audit WITH (NOLOCK) WHERE AuditDate >= '{0}' AND AuditDate < '{1}' AND AuditClientGUID = '{2}' ORDER BY AuditDate DESC"
    Private strSQLALL As String = "SELECT * FROM Audit WITH (NOLOCK) WHERE AuditDate >= '{0}' AND AuditDate < '{1}' ORDER BY AuditDate DESC"

    Sub New(AuditLogView As IAuditLogArchive)
        _view = AuditLogView
        Init()
    End Sub

    Private Sub Init()
        GetClientList()
    End Sub

    Public Sub GetAuditLogList()
        Dim db As New DataTableBuilder

        Dim strSQL As String = ""

        If _view.AllRecords = True Then
            strSQL = String.Format(strSQLALL, _view.FromDate, _view.ToDate)
        Else
            strSQL = String.Format(strSQLClient, _view.FromDate, _view.ToDate, _view.ClientGUID)
        End If

        _view.AuditLogList = db.GetDataTableReport(strSQL)
    End Sub

    Private Sub GetClientList()
       ' The client list is loaded once, at construction.
       _view.ClientList = Data.PermissionsManager.ClientList(False, False, False, True, False)
    End Sub

End Class
