Public Class AuditLogArchivePresenter
    Private _view As IAuditLogArchive

    ''' <summary>
    ''' The range is half-open: the from date is included and the to date is excluded. Results are
    ''' newest first. NOLOCK reads without shared locks, so rows from uncommitted transactions may
    ''' appear. The view's date texts are read in the user's culture and written in the sortable
    ''' form (yyyy-MM-ddTHH:mm:ss), which the database reads the same under any language.
    ''' </summary>
    Private strSQLClient As String = "SELECT * FROM Audit WITH (NOLOCK) WHERE AuditDate >= '{0:s}' AND AuditDate < '{1:s}' AND AuditClientGUID = '{2}' ORDER BY AuditDate DESC"
    Private strSQLALL As String = "SELECT * FROM Audit WITH (NOLOCK) WHERE AuditDate >= '{0:s}' AND AuditDate < '{1:s}' ORDER BY AuditDate DESC"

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
            strSQL = String.Format(strSQLALL, CDate(_view.FromDate), CDate(_view.ToDate))
        Else
            strSQL = String.Format(strSQLClient, CDate(_view.FromDate), CDate(_view.ToDate), _view.ClientGUID)
        End If

        _view.AuditLogList = db.GetDataTableReport(strSQL)
    End Sub

    Private Sub GetClientList()
       ' The client list is loaded once, at construction.
       _view.ClientList = Data.PermissionsManager.ClientList(False, False, False, True, False)
    End Sub

End Class
