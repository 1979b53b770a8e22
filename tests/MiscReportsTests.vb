Imports vellaLix.Data

''' <summary>
''' Checks presenters that fill their lists on creation or on request: account items, appointment
''' select, audit archive and incoming SMS. It also checks how toDataTable converts an empty list.
''' </summary>
Public Class MiscReportsTests
    Inherits MiscTest

    ''' <summary>
    ''' Reads one column from each record of an XPDataView, in the view's order.
    ''' </summary>
    Private Shared Function Rows(view As XPDataView, column As String) As Object()
        Return view.Cast(Of DataViewRecord)().Select(Function(r) r(column)).ToArray()
    End Function

    <Fact>
    Public Sub AccountItemsAreListedByAccountThenCode()
        Dim uow = NewUow()
        Dim account = Guid.NewGuid()
        Dim b As New Items(uow) With {.ItemCode = "B", .ItemDescription = "Review", .ItemSellPrice = 80D, .AccountGUID = account}
        ' This item is added after "B", so the sort by code, not insertion order, is what puts it
        ' first.
        Dim a As New Items(uow) With {.ItemCode = "A", .ItemDescription = "Initial", .ItemSellPrice = 120D, .AccountGUID = account}
        uow.CommitChanges()
        Dim view = Substitute.For(Of IAccountItems)()
        Dim list As XPDataView = Nothing
        view.AccountItemsList = Arg.Do(Of XPDataView)(Sub(l) list = l)

        ' The constructor alone assigns AccountItemsList.
        Dim presenter As New AccountItemPresenter(view)

        Assert.Equal({"A", "B"}, Rows(list, "ItemCode"))
        ' The first record after sorting holds A's description, price and account.
        Assert.Equal({"Initial", 120D, account}, {"ItemDescription", "ItemSellPrice", "AccountGUID"}.Select(Function(c) list.Cast(Of DataViewRecord)().First()(c)))
    End Sub

    <Fact>
    Public Sub AppointmentSelectListsTheClientsAppointmentsNewestFirst()
        Dim uow = NewUow()
        Dim ann As New Client(uow) With {.FirstName = "Ann"}, bob As New Client(uow) With {.FirstName = "Bob"}
        For Each x In {(ann, #3/1/2024 9:00:00 AM#), (bob, #3/2/2024 9:00:00 AM#), (ann, #3/3/2024 9:00:00 AM#)}
            Dim a As New Appointments(uow) With {.Client = x.Item1, .AppointmentStartTime = x.Item2, .AppointmentDate = x.Item2}
        Next
        uow.CommitChanges()
        Dim view = Substitute.For(Of IAppointmentSelect)()
        view.ClientGUID.Returns(ann.ClientGUID)

        Dim presenter As New AppointmentSelectPresenter(view)

        ' Only the selected client's visits are listed, newest first.
        Assert.Equal({#3/3/2024 9:00:00 AM#, #3/1/2024 9:00:00 AM#}, Rows(presenter.ClientList, "AppointmentStartTime"))
        ' ClientList and the view's ClientAppointmentList are the same object.
        Assert.Same(presenter.ClientList, view.ClientAppointmentList)
    End Sub

    <Fact>
    Public Sub AuditArchiveListsTheRangeForAllClientsOrOne()
        LogIn(5, 4000)
        Dim uow = NewUow()
        Dim ann = Person(uow, "Ann"), bob = Person(uow, "Bob")
        ' RecordKey is the first name plus the hour. So 3 PM on 3/1 gives "Bob15", and both
        ' midnight records give "Ann0".
        For Each x In {(ann, #2/29/2024 11:00:00 PM#), (ann, #3/1/2024#), (bob, #3/1/2024 3:00:00 PM#), (ann, #3/2/2024#)}
            Dim a As New Audit(uow) With {.UserID = 5, .AuditDate = x.Item2, .Client = x.Item1, .RecordKey = x.Item1.FirstName & x.Item2.Hour}
        Next
        uow.CommitChanges()
        Dim view = Substitute.For(Of IAuditLogArchive)()
        view.FromDate.Returns("2024-03-01")
        view.ToDate.Returns("2024-03-02")
        view.ClientGUID.Returns(ann.ClientGUID)
        Dim list As DataTable = Nothing
        view.AuditLogList = Arg.Do(Of DataTable)(Sub(t) list = t)
        Dim clients As ICollection(Of UserVisibleClientList) = Nothing
        view.ClientList = Arg.Do(Of ICollection(Of UserVisibleClientList))(Sub(c) clients = c)

        Dim presenter As New AuditLogArchivePresenter(view)
        view.AllRecords.Returns(True)
        presenter.GetAuditLogList()
        ' Rows come newest first. The 2/29 11 PM record lies before FromDate, and the 3/2 midnight
        ' record is expected to fall outside ToDate, leaving two rows.
        Assert.Equal({"Bob15", "Ann0"}, Column(list, "RecordKey"))
        view.AllRecords.Returns(False)
        presenter.GetAuditLogList()
        ' With AllRecords False, the list narrows to the view's ClientGUID.
        Assert.Equal({"Ann0"}, Column(list, "RecordKey"))
        ' The presenter also assigns the clients the user may see.
        Assert.Equal({"Ann Lee", "Bob Lee"}, clients.Select(Function(c) c.ClientFirstLastName))
    End Sub

    <Fact>
    Public Sub AuditArchiveReadsTheDatesInTheUsersDayFirstCulture()
        LogIn(5, 4000)
        Dim uow = NewUow()
        Dim ann = Person(uow, "Ann")
        For Each at In {#3/1/2024 10:00:00 AM#, #1/3/2024#}
            Dim a As New Audit(uow) With {.UserID = 5, .AuditDate = at, .Client = ann, .RecordKey = CStr(at.Month)}
        Next
        uow.CommitChanges()
        Dim view = Substitute.For(Of IAuditLogArchive)()
        ' Read day-first, these dates span 1 to 2 March. Read month-first, they would span 3
        ' January to 3 February and catch the January record instead.
        view.FromDate.Returns("1/03/2024")
        view.ToDate.Returns("2/03/2024")
        view.AllRecords.Returns(True)
        Dim list As DataTable = Nothing
        view.AuditLogList = Arg.Do(Of DataTable)(Sub(t) list = t)
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' The dates are parsed under the thread culture. It is restored in Finally so later tests
        ' keep their own culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-AU")
        Try
            Call New AuditLogArchivePresenter(view).GetAuditLogList()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        Assert.Equal({"3"}, Column(list, "RecordKey"))
    End Sub

    <Fact>
    Public Sub IncomingSMSListsRepliesOfTheRangeWithTheirTaskState()
        LogIn(5, 4000)
        Dim uow = NewUow()
        Dim ann = Person(uow, "Ann")
        Dim meet As New Client(uow) With {.FirstName = "Staff", .LastName = "Meeting", .ClientEntryTypeID = 2}
        Dim sms = Function(at As Date, result As Integer, text As String) New Contacts(uow) With {.Client = ann, .ContactDate = at, .SMSResult = CType(result, SMSResultCode), .MessageDetail = text}
        ' There are three texts: one three days ago, one two days ago with a different result
        ' code, and one 40 days ago.
        Dim yes = sms(Date.Today.AddDays(-3), 100, "yes"), sent = sms(Date.Today.AddDays(-2), 2, "sent"), old = sms(Date.Today.AddDays(-40), 100, "old")
        ' A completed task linked by ContactGUID supplies the reply's Completed column.
        Dim done As New Task(uow) With {.Client = ann, .ContactGUID = yes.ContactGUID, .Completed = True}
        uow.CommitChanges()
        Dim view = Substitute.For(Of IIncomingSMSReport)()
        Dim list As XPDataView = Nothing
        view.SMSList = Arg.Do(Of XPDataView)(Sub(l) list = l)
        Dim clients As ICollection(Of UserVisibleClientList) = Nothing
        view.ClientList = Arg.Do(Of ICollection(Of UserVisibleClientList))(Sub(c) clients = c)

        Using presenter As New IncomingSMSReportPresenter(view)
            presenter.GetSMSList()
            ' The default range ends today. The text with the other result code and the 40-day-old
            ' text are both left out.
            Assert.Equal({"yes"}, Rows(list, "MessageDetail"))
            Assert.Equal({True}, Rows(list, "Completed"))
            Assert.Equal(Date.Today, view.EndDate)
            view.StartDate = Date.Today.AddDays(-50)
            view.EndDate = Date.Today.AddDays(-40)
            presenter.GetSMSList()
            ' Moving the range back picks up the old reply.
            Assert.Equal({"old"}, Rows(list, "MessageDetail"))
        End Using
        ' The entry with ClientEntryTypeID 2 is not among the listed clients.
        Assert.Equal({"Ann Lee"}, clients.Select(Function(c) c.ClientFirstLastName))
    End Sub

    ''' <summary>
    ''' A plain two-property type, used only as the item type for toDataTable.
    ''' </summary>
    Public Class Line
        Public Property Name As String
        Public Property Count As Integer
    End Class

    <Fact>
    Public Sub ToDataTableOfAnEmptyListPutsThePlaceholderUnderItsColumns()
        Dim convert As New toDataTable(Of Line)
        Dim row = Function(t As DataTable) String.Join("|", t.Rows.Cast(Of DataRow)().Single().ItemArray)
        ' An empty list still yields one row. The number passed comes first (blank when omitted),
        ' followed by the placeholder text and 0 under the columns.
        Assert.Equal("5|No results found|0", row(convert.ToDataTable(New DevExpress.Utils.NotificationCollection(Of Line), 5)))
        Assert.Equal("|No results found|0", row(convert.ToDataTable(New DevExpress.Utils.NotificationCollection(Of Line))))
    End Sub

End Class
