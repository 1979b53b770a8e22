Imports DevExpress.XtraScheduler
Imports vellaLix.Data

Public Class BookQuotesTests
    Inherits DatabaseTest

    Private Shared ReadOnly Day As New Date(2026, 3, 2)
    ''' <summary>
    ''' Field initialisers run for every test instance, so each test has its own unit of work and
    ''' client; count spaces ledger times one minute apart, so later rows are newer.
    ''' </summary>
    Private uow As UnitOfWork = NewUow()
    Private client As New Client(uow) With {.FirstName = "Ivy"}
    Private count As Integer

    Private Function Appt() As Appointments
        Return New Appointments(uow) With {.Client = client, .AppointmentDate = Day}
    End Function

    ''' <summary>
    ''' Makes one item per linked appointment, then unlinkedItems items with no appointment; each
    ''' code is "C" plus the item count read after the item has joined gl, so Ledger(5, 1, 2) yields
    ''' C1 and C2.
    ''' </summary>
    Private Function Ledger(type As Integer, status As Integer, unlinkedItems As Integer, ParamArray linked As Appointments()) As GeneralLedger
        Dim gl As New GeneralLedger(uow) With {.Client = client, .GLTransactionTypeID = type, .InvoiceStatus = status, .GLTransactionDateTime = Day.AddMinutes(count)}
        count += 1
        For Each a In linked.Concat(Enumerable.Repeat(Of Appointments)(Nothing, unlinkedItems))
            Dim item As New InvoicesItems(uow) With {.GeneralLedger = gl, .Appointment = a, .InvoiceItemCode = "C" & gl.InvoicesItems.Count}
        Next
        Return gl
    End Function

    Private Shared Function OpenBook() As AppointmentBookPresenter
        Dim view = Substitute.For(Of IAppointmentBook)()
        view.MPS.Returns(New MPSettings())
        view.OldInterval.Returns(New TimeInterval(Day, Day.AddDays(1)))
        Dim book As New AppointmentBookPresenter(view, False)
        book.GetAppointments()
        Return book
    End Function

    <Fact>
    Public Sub QuoteAndInvoiceLinksAndTheClientsUnlinkedQuotesAreFound()
        Dim quoted = Appt(), invoiced = Appt()
        ' partly has one linked and one unlinked item and open has two unlinked items; the voided
        ' quote, the empty quote and the invoice cover the excluded cases.
        Dim partly = Ledger(5, 1, 1, quoted), open = Ledger(5, 1, 2)
        Dim voided = Ledger(5, 6, 1), empty = Ledger(5, 1, 0), invoice = Ledger(2, 1, 0, invoiced)
        uow.CommitChanges()
        Dim book = OpenBook()
        Dim a = book.AppointmentList.Lookup(quoted.AppointmentGUID), b = book.AppointmentList.Lookup(invoiced.AppointmentGUID)

        Assert.Equal({True, False, False, True}, {book.IsAppointmentLinkedToQuote(a), book.IsAppointmentInvoiced(a), book.IsAppointmentLinkedToQuote(b), book.IsAppointmentInvoiced(b)})
        ' GetAppointmentGLGuid returns the quote or invoice whose item links the appointment.
        Assert.Equal({partly.GLGUID, invoice.GLGUID}, {book.GetAppointmentGLGuid(a.AppointmentGUID), book.GetAppointmentGLGuid(b.AppointmentGUID)})
        ' GetUnlinkedQuotes returns only open, not partly, even though partly has an unlinked
        ' item, and it leaves out the voided and empty quotes.
        Assert.Equal({open.GLGUID}, book.GetUnlinkedQuotes(a).Select(Function(q) q.GLGUID))

        ' the pick list: every quote with an unlinked item, newest first, each with its unlinked items
        Dim ds = book.GetUnlinkedQuotesDataSet(a)
        Dim quotes = ds.Tables("Quotes").Rows.Cast(Of DataRow)()
        ' The pick list takes every quote with an unlinked item, newest first; open was made a
        ' minute after partly, so it comes first.
        Assert.Equal({open.GLGUID, partly.GLGUID}, quotes.Select(Function(r) CType(r("GLGUID"), Guid)))
        Assert.False(CBool(quotes(0)("Selected")))
        Assert.Equal({"C1", "C2"}, quotes(0).GetChildRows("QuoteInvoiceItems").Select(Function(r) CStr(r("InvoiceItemCode"))).OrderBy(Function(c) c))
        ' Only partly's unlinked item (C2) is a child row; its item linked to an appointment (C1)
        ' is left out.
        Assert.Equal({"C2"}, quotes(1).GetChildRows("QuoteInvoiceItems").Select(Function(r) CStr(r("InvoiceItemCode"))))
    End Sub

    <Fact>
    Public Sub UnlinkingClearsTheQuotesAppointmentLinksAndConvertingMakesTheQuoteAnInvoice()
        Dim unlinked = Appt(), converted = Appt(), other = Appt()
        Dim first = Ledger(5, 1, 0, unlinked, other), second = Ledger(5, 1, 0, converted)
        uow.CommitChanges()
        Dim book = OpenBook()

        ' Unlinking with status 3 clears the appointment on every item of the quote, including the
        ' one for other, and sets the status while the type stays 5.
        Assert.True(book.UnlinkQuote(book.AppointmentList.Lookup(unlinked.AppointmentGUID), 3))
        Assert.True(book.ConvertQuoteToInvoice(book.AppointmentList.Lookup(converted.AppointmentGUID)))
        ' Converting records the converted quote's GUID in AppointmentGLGUID.
        Assert.Equal(second.GLGUID, book.AppointmentGLGUID)
        ' The unlinked appointment no longer has a quote, so converting it fails.
        Assert.False(book.ConvertQuoteToInvoice(book.AppointmentList.Lookup(unlinked.AppointmentGUID)))

        Dim check = NewUow()
        Dim q1 = check.GetObjectByKey(Of GeneralLedger)(first.GLGUID)
        Assert.Equal({3, 5}, {q1.InvoiceStatus, q1.GLTransactionTypeID})
        Assert.All(q1.InvoicesItems, Sub(i) Assert.Null(i.Appointment))
        Assert.Equal(2, check.GetObjectByKey(Of GeneralLedger)(second.GLGUID).GLTransactionTypeID)
    End Sub

    ''' <summary>The server processes on the test database; a connection closed by its owner stays in the pool for reuse.</summary>
    Friend Shared Function Backends() As Long
        ' Pooling is switched off so this probe's own connection closes fully and does not add to
        ' the next count; the count includes the probe itself.
        Using cn As New Npgsql.NpgsqlConnection(MPLicense.Config.GetConnectionString() & ";Pooling=false")
            cn.Open()
            Using cmd As New Npgsql.NpgsqlCommand("SELECT COUNT(*) FROM pg_stat_activity WHERE datname = current_database()", cn)
                Return CLng(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    <Fact>
    Public Sub AClientWithoutQuotesGetsAnEmptyPickListAndNoConnectionStaysOpen()
        Dim a = Appt()
        uow.CommitChanges()
        Dim book = OpenBook()
        Dim before = Backends()
        For i = 1 To 5
            ' A client without quotes gets a data set with no tables at all.
            Assert.Equal(0, book.GetUnlinkedQuotesDataSet(book.AppointmentList.Lookup(a.AppointmentGUID)).Tables.Count)
        Next
        ' Five calls may leave at most one extra server process, the pooled connection kept for
        ' reuse.
        Assert.InRange(Backends(), before, before + 1)
    End Sub

End Class
