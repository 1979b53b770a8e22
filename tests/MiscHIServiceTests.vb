Imports vellaLix.Data

''' <summary>
''' Checks the HI Service audit and error log report presenters against rows inserted with raw SQL.
''' It captures the DataSet each call assigns to the stubbed view.
''' </summary>
Public Class MiscHIServiceTests
    Inherits MiscTest

    ''' <summary>
    ''' Inserts one log row stamped monthsAgo × 30.5 days before now, so 13 months puts it 396.5
    ''' days back. A missing client stores NULL in ClientGUID. The table name is concatenated into
    ''' the SQL, while the values go in as parameters.
    ''' </summary>
    Private Shared Sub Log(uow As UnitOfWork, table As String, monthsAgo As Double, op As Integer, client As Client, service As String)
        uow.ExecuteQuery("INSERT INTO " & table & " (Timestamp, Operator, ClientGUID, Service) VALUES (@p0, @p1, @p2, @p3)",
                            New DevExpress.Xpo.DB.QueryParameterCollection(New OperandValue(Date.Now.AddDays(-30.5 * monthsAgo)), New OperandValue(op),
                                                                           New OperandValue(If(client Is Nothing, CType(Nothing, Guid?), client.ClientGUID)), New OperandValue(service)))
    End Sub

    <Fact>
    Public Sub HIServiceAuditReportFiltersByMonthsNewestFirstWithNames()
        Dim uow = NewUow()
        Dim ann As New Client(uow) With {.FirstName = "Ann", .LastName = "Lee"}
        Dim pat As New Users(uow) With {.UserID = 5, .UserFirstName = "Pat", .UserLastName = "Doe"}
        uow.CommitChanges()
        Log(uow, "HIServiceAuditLog", 13, 5, ann, "old")
        Log(uow, "HIServiceAuditLog", 0.3, 5, ann, "recent")
        Log(uow, "HIServiceAuditLog", 2, 5, Nothing, "noclient")
        ' Operator 9 has no Users row, so this recent entry is expected to be dropped from the
        ' report.
        Log(uow, "HIServiceAuditLog", 0.1, 9, ann, "nouser")
        Dim view = Substitute.For(Of IClientReports)()
        Dim data As DataSet = Nothing
        view.reportdata = Arg.Do(Of DataSet)(Sub(d) data = d)
        Dim presenter As New HIServiceAuditReportPresenter(view)

        view.filtervalue.Returns(3)
        presenter.GetReportData()
        ' Rows come newest first, so 0.3 months precedes 2 months. The 13-month row is outside
        ' filter value 3.
        Assert.Equal({"recent", "noclient"}, Column(data.Tables(0), "Service"))
        ' The row without a client gets DBNull for ClientName but still shows its user's name.
        Assert.Equal({"Ann Lee", DBNull.Value}, Column(data.Tables(0), "ClientName"))
        Assert.Equal({"Pat Doe", "Pat Doe"}, Column(data.Tables(0), "UserName"))
        view.filtervalue.Returns(2)
        presenter.GetReportData()
        ' Filter value 2 is expected to include the 13-month row as well, listed last.
        Assert.Equal({"recent", "noclient", "old"}, Column(data.Tables(0), "Service"))
    End Sub

    <Fact>
    Public Sub HIServiceErrorReportFiltersByMonthsAndGivesNothingWhenEmpty()
        Dim uow = NewUow()
        Log(uow, "HIServiceErrorLog", 7, 5, Nothing, "half year")
        Log(uow, "HIServiceErrorLog", 13, 5, Nothing, "old")
        Dim view = Substitute.For(Of IClientReports)()
        ' This starts as a non-null DataSet, so the final assert proves the presenter assigned
        ' Nothing.
        Dim data As DataSet = New DataSet()
        view.reportdata = Arg.Do(Of DataSet)(Sub(d) data = d)
        Dim presenter As New HIServiceErrorReportPresenter(view)

        view.filtervalue.Returns(12)
        presenter.GetReportData()
        Assert.Equal({"half year"}, Column(data.Tables(0), "Service"))
        view.filtervalue.Returns(0)
        presenter.GetReportData()
        Assert.Equal({"half year", "old"}, Column(data.Tables(0), "Service"))
        view.filtervalue.Returns(6)
        presenter.GetReportData()
        ' No rows fall within filter value 6, so reportdata is set to Nothing rather than to an
        ' empty DataSet.
        Assert.Null(data)
    End Sub

End Class
