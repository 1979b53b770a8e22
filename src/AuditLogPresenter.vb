' Loads audit entries for the view's date range and hands them to the view as a bindable data
' view. GetAuditLogList runs a raw SQL query through an XPO unit of work, defines the result
' columns on an XPDataView, loads the rows into it and assigns it to the view's AuditLogList.
Imports DevExpress.Xpo
Public Class AuditLogPresenter

    Private _view As IAuditLog

    ''' <summary>
    ''' The range is half-open and sorted newest first, so setting ToDate to the day after FromDate
    ''' returns exactly one day. NOLOCK reads without taking shared locks, so uncommitted rows can
    ''' appear.
    ''' </summary>
    Private strSQLALL As String = "SELECT * FROM dbo.[vwAudit] WITH (NOLOCK) WHERE AuditDate >= @p0 AND AuditDate < @p1 ORDER BY AuditDate DESC"

    Public Sub New(ByVal AuditLogView As IAuditLog)
        _view = AuditLogView
        Init()
    End Sub

    Private Sub Init()
        Dim uow As New UnitOfWork(XpoDefault.DataLayer)

    End Sub

    Public Sub GetAuditLogList()
        Dim uow As New UnitOfWork
        Dim selectedData As DevExpress.Xpo.DB.SelectedData = uow.ExecuteQuery(strSQLALL, New DevExpress.Xpo.DB.QueryParameterCollection(New DevExpress.Data.Filtering.OperandValue(_view.FromDate), New DevExpress.Data.Filtering.OperandValue(_view.ToDate)))


        Dim view As New DevExpress.Xpo.XPDataView
        view.Properties.Add(New DevExpress.Xpo.DataViewProperty("AuditID"))
        view.Properties.Add(New DevExpress.Xpo.DataViewProperty("UserID"))
        view.Properties.Add(New DevExpress.Xpo.DataViewProperty("AuditDate"))
        view.Properties.Add(New DevExpress.Xpo.DataViewProperty("Action"))
        view.Properties.Add(New DevExpress.Xpo.DataViewProperty("AuditedRecord"))
        view.Properties.Add(New DevExpress.Xpo.DataViewProperty("RecordKey"))
        view.Properties.Add(New DevExpress.Xpo.DataViewProperty("PropertyName"))
        view.Properties.Add(New DevExpress.Xpo.DataViewProperty("OldValue"))
        view.Properties.Add(New DevExpress.Xpo.DataViewProperty("NewValue"))
        view.Properties.Add(New DevExpress.Xpo.DataViewProperty("ClientFirstLastName"))

        view.LoadData(selectedData)

        _view.AuditLogList = view
    End Sub
End Class
