Imports System.Windows.Forms
Imports vellaLix.Data

Public Class BillingInvoiceTests
    Inherits DatabaseTest

    ''' <summary>
    ''' One substitute view serves the constructor and the test; xUnit builds a new instance for
    ''' each test, so these Returns setups start fresh every time.
    ''' </summary>
    Private ReadOnly _view As IInvoice = Substitute.For(Of IInvoice)()
    Private _client As Guid, _item As Guid, _appointment As Guid

    ' A client with a 1-hour appointment at location 3 for an item of 110.00 that includes GST (10%).
    Public Sub New()
        Dim uow = NewUow()
        Dim client As New Client(uow) With {.FirstName = "Ann", .ClientEntryTypeID = 1}
        Dim item As New Items(uow) With {.ItemCode = "C1", .ItemDescription = "Consult", .ItemSellPrice = 110D, .GSTApplicable = True, .SellPriceIncludesGST = True}
        Dim appt As New Appointments(uow) With {.Client = client, .AppointmentItemGUID = item, .LabelID = 3, .PractitionerID = 7,
            .AppointmentStartTime = #2024-05-01 09:00#, .AppointmentEndTime = #2024-05-01 10:00#}
        Dim user As New Users(uow) With {.UserID = 5, .UserFirstName = "Una", .UserLastName = "User"}
        uow.CommitChanges()
        ' Keys are kept rather than objects, because each presenter and each check loads records
        ' in its own session.
        _client = client.ClientGUID : _item = item.ItemGUID : _appointment = appt.AppointmentGUID
        _view.ClientGUIDToBeCharged.Returns(_client)
        _view.ClientEntryTypeID.Returns(ApplicationEnums.ClientType.Client)
        ' CurrentUser returns this very Users object, so a test can change its name before the
        ' presenter writes history.
        _view.CurrentUser.Returns(user)
        _view.GSTRate.Returns(10.0)
    End Sub

    <Fact>
    Public Sub InvoiceAnAppointmentSavesTheInvoiceWithItsNumberAndMarksTheAppointment()
        Dim presenter As New InvoicePresenter(_view)
        ' The appointment is loaded in the presenter's own uOW session, since the invoice links to
        ' it and commits it together with the invoice.
        Dim id = presenter.CreateNewAppointmentInvoice(presenter.uOW.GetObjectByKey(Of Appointments)(_appointment))

        Dim uow = NewUow()
        Dim invoice = New XPCollection(Of GeneralLedger)(uow).Single()
        Assert.Equal(1, id)
        Assert.Equal(1, invoice.GLID)
        Assert.Equal(TransactionType.Invoice, CType(invoice.GLTransactionTypeID, TransactionType))
        Assert.Equal(CInt(InvoiceStatusType.InvoicePaymentDue), invoice.InvoiceStatus)
        Assert.Equal(3, invoice.GLLocationID)
        ' The total is the GST-inclusive item price of 110; at 10% the line splits it as 110 / 1.1
        ' = 100 plus 10 GST.
        Assert.Equal(110D, invoice.GLAmount)
        Dim line = invoice.InvoicesItems.Single()
        Assert.Equal(100D, line.InvoiceItemSellPrice)
        Assert.Equal(10D, line.ItemGSTAmount)
        Assert.Equal("Consult", line.InvoiceItemDescription)
        Assert.Equal(_appointment, line.Appointment.AppointmentGUID)
        ' The invoiced appointment is flagged and points back at the invoice's GLGUID.
        Dim appt = uow.GetObjectByKey(Of Appointments)(_appointment)
        Assert.True(appt.AppointmentInvoiced)
        Assert.Equal(invoice.GLGUID, appt.AppointmentGLGUID)
    End Sub

    <Fact>
    Public Sub PaymentOnTheInvoiceScreenIsNumberedAndCarriesItsShareOfGST()
        ' The view asks for type 2, the type the stored invoice is later looked up by.
        _view.TransactionTypeID.Returns(2)
        Dim presenter As New InvoicePresenter(_view)
        presenter.CreateNewInvoice(3)
        presenter.AddInvoiceItem(Guid.Empty, _item)
        ' The payment is generated before SaveInvoice, so one commit writes the invoice, the
        ' payment record and their link; its number 1 comes from the payment counter.
        Dim id = presenter.GeneratePayment(1, New PaymentDetails With {.GLRecord = New GeneralLedger(presenter.uOW), .Amount = 55D, .LocationID = 3, .PractitionerID = 7})
        presenter.SaveInvoice()

        Dim uow = NewUow()
        Dim invoice = uow.FindObject(Of GeneralLedger)(CriteriaOperator.Parse("GLTransactionTypeID = 2"))
        Dim link = invoice.GeneralLedgerPayments.Single()
        Assert.Equal(1, id)
        Assert.Equal(1, link.GLGUID.GLID)
        Assert.Equal(55D, link.GLGUID.GLAmount)
        Assert.Equal(55D, link.AmountPaid)
        ' The GST share follows the fraction paid: 55 of 110 is half, so half of the 10 GST gives
        ' 5, and 110 - 55 = 55 is still owing.
        Assert.Equal(5D, link.GeneralLedgerPaymentGST)
        Assert.Equal(55D, invoice.InvoiceBalanceOwing)
    End Sub

    ' An invoice of the item at location 3, saved with a payment of 55.00.
    Private Function PaidInvoice(ByRef payment As GeneralLedger) As InvoicePresenter
        _view.TransactionTypeID.Returns(2)
        Dim presenter As New InvoicePresenter(_view)
        presenter.CreateNewInvoice(3)
        presenter.AddInvoiceItem(Guid.Empty, _item)
        ' payment is ByRef so the caller gets back the record created in the presenter's session
        ' and can use its GLGUID after the commit.
        payment = New GeneralLedger(presenter.uOW)
        presenter.GeneratePayment(1, New PaymentDetails With {.GLRecord = payment, .Amount = 55D})
        presenter.SaveInvoice()
        Return presenter
    End Function

    <Fact>
    Public Sub PaymentHistoryKeepsAnApostropheInTheUsersNameAsTyped()
        ' Changing the shared Users object changes what the view's CurrentUser returns; passing
        ' Nothing ByRef discards the payment record.
        _view.CurrentUser.UserLastName = "O'Neil"
        PaidInvoice(Nothing)

        Dim payment = NewUow().FindObject(Of GeneralLedger)(CriteriaOperator.Parse("GLTransactionTypeID = 1"))
        ' The history text must hold the name exactly as typed, apostrophe included.
        Assert.Contains(", Una O'Neil, Added ", payment.GLHistory)
    End Sub

    <Fact>
    Public Sub QuoteAnAppointmentThenConvertItToAnInvoice()
        Dim presenter As New InvoicePresenter(_view)
        ' The quote is committed straight away, and FindObject with no criteria reads the only
        ' ledger record.
        Dim id = presenter.CreateNewAppointmentQuote(presenter.uOW.GetObjectByKey(Of Appointments)(_appointment))
        Assert.Equal(CInt(TransactionType.Quote), NewUow().FindObject(Of GeneralLedger)(Nothing).GLTransactionTypeID)
        ' Conversion turns that same record into an invoice with the same amount, so the later
        ' lookup still finds a single record.
        presenter.ConvertToInvoice()

        Dim invoice = NewUow().FindObject(Of GeneralLedger)(Nothing)
        Assert.Equal(1, id)
        Assert.Equal(CInt(TransactionType.Invoice), invoice.GLTransactionTypeID)
        Assert.Equal(110D, invoice.GLAmount)
    End Sub

    <Fact>
    Public Sub AppointmentWithoutAnItemIsNotInvoiced()
        Dim uow = NewUow()
        uow.GetObjectByKey(Of Appointments)(_appointment).AppointmentItemGUID = Nothing
        uow.CommitChanges()
        Dim presenter As New InvoicePresenter(_view)
        Dim appt = presenter.uOW.GetObjectByKey(Of Appointments)(_appointment)
        ' boxes.Texts collects the message texts shown inside this block; only the invoice
        ' attempt's message is checked.
        Using boxes As New MessageBoxes(DialogResult.OK)
            Assert.Equal(-1, presenter.CreateNewAppointmentInvoice(appt))
            Assert.Contains("No Consultation Type", boxes.Texts.Single())
            ' The quote is refused in the same way and also returns -1.
            Assert.Equal(-1, presenter.CreateNewAppointmentQuote(appt))
        End Using
        ' Neither refused attempt committed anything.
        Assert.Equal(0, New XPCollection(Of GeneralLedger)(NewUow()).Count)

        ' a later commit saves no empty invoice or quote, and the next invoice takes the number back
        appt.AppointmentItemGUID = presenter.uOW.GetObjectByKey(Of Items)(_item)
        Assert.Equal(1, presenter.CreateNewAppointmentInvoice(appt))
        ' Checked as type:number strings, so a leftover empty quote or a skipped number would show
        ' up here.
        Assert.Equal({"2:1"}, New XPCollection(Of GeneralLedger)(NewUow()).Select(Function(g) g.GLTransactionTypeID & ":" & g.GLID))
    End Sub

    ' Makes the database refuse the given changes to a table, as a commit meets a failing constraint.
    Private Shared Sub Refuse(changes As String, table As String)
        ' The trigger raises an error before each affected row changes, so any matching statement
        ' fails inside the database; changes is an event list such as DELETE OR UPDATE.
        Using cn As New Npgsql.NpgsqlConnection(MPLicense.Config.GetConnectionString()), cmd As New Npgsql.NpgsqlCommand(
            "CREATE OR REPLACE FUNCTION refuse() RETURNS trigger LANGUAGE plpgsql AS $$BEGIN RAISE EXCEPTION 'refused'; END$$; " &
            $"CREATE TRIGGER refuse BEFORE {changes} ON {table} FOR EACH ROW EXECUTE FUNCTION refuse()", cn)
            cn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    <Fact>
    Public Sub ChangesTheDatabaseRefusesAreReportedAsNotMade()
        Dim presenter As New InvoicePresenter(_view)
        presenter.CreateNewAppointmentInvoice(presenter.uOW.GetObjectByKey(Of Appointments)(_appointment))
        presenter.Load(presenter.InvoiceRow.GLGUID)
        ' The trigger is set only after the invoice is saved and loaded, so creating it succeeds
        ' and only the later changes fail.
        Refuse("DELETE OR UPDATE", "generalledger")

        Using boxes As New MessageBoxes(DialogResult.OK)
            Assert.False(presenter.DeleteInvoice(True))
            Assert.False(presenter.VoidInvoice())
            Assert.Null(presenter.AddInvoiceItem(Guid.Empty, _item))
            ' Each refused operation reports failure and shows one message, three in all.
            Assert.Equal(3, boxes.Texts.Count)
        End Using
        ' The invoice counter still points at 2, one past the single invoice made, so the refused
        ' work used up no number.
        Assert.Equal(2, MPLicense.Config.GetNextInvoiceID())
    End Sub

    <Fact>
    Public Sub PaymentRemovalTheDatabaseRefusesIsNotLeftForTheNextCommit()
        Dim payment As GeneralLedger = Nothing
        Dim presenter = PaidInvoice(payment)
        Refuse("DELETE", "generalledgerpayment")

        ' The removal fails on the refused delete; after the trigger is dropped, SaveInvoice must
        ' not carry that pending delete along, so the link remains.
        Assert.False(presenter.RemovePaymentAndAssignToCredit(payment.GLGUID, presenter.InvoiceRow.GLGUID))
        NewUow().ExecuteNonQuery("DROP TRIGGER refuse ON generalledgerpayment")
        presenter.SaveInvoice()
        Assert.Equal(1, New XPCollection(Of GeneralLedgerPayment)(NewUow()).Count)
    End Sub

    <Fact>
    Public Sub RemovingTheInvoicedFlagClosesItsConnection()
        Dim presenter As New InvoicePresenter(_view)
        presenter.CreateNewAppointmentInvoice(presenter.uOW.GetObjectByKey(Of Appointments)(_appointment))
        ' Clearing the pools first closes idle pooled connections, so what
        ' BookQuotesTests.Backends reports changes only if a connection is left open.
        Dim connections = Function()
                              Npgsql.NpgsqlConnection.ClearAllPools()
                              Return BookQuotesTests.Backends()
                          End Function
        Dim before = connections()

        Assert.True(presenter.RemoveAppointmentInvoicedFlagWhenDeletingInvoiceItem(_appointment))
        Assert.False(NewUow().GetObjectByKey(Of Appointments)(_appointment).AppointmentInvoiced)
        ' Before and after must match, so removing the flag may leave no connection open.
        Assert.Equal(before, connections())
    End Sub

    <Fact>
    Public Sub VoidAnInvoiceKeepsItVoidedAndFreesItsAppointment()
        Dim presenter As New InvoicePresenter(_view)
        presenter.CreateNewAppointmentInvoice(presenter.uOW.GetObjectByKey(Of Appointments)(_appointment))
        Dim guid = presenter.InvoiceRow.GLGUID
        ' Load comes first so that VoidInvoice acts on the saved invoice.
        presenter.Load(guid)
        Assert.True(presenter.VoidInvoice())

        Dim invoice = NewUow().GetObjectByKey(Of GeneralLedger)(guid)
        Assert.Equal(CInt(InvoiceStatusType.VoidedByUser), invoice.InvoiceStatus)
        ' Voiding keeps the record as VoidedByUser but detaches its line from the appointment.
        Assert.Null(invoice.InvoicesItems.Single().Appointment)
    End Sub

    <Fact>
    Public Sub VoidIsRefusedWhilePaymentsAreAssigned()
        _view.TransactionTypeID.Returns(2)
        Dim presenter As New InvoicePresenter(_view)
        presenter.CreateNewInvoice(3)
        presenter.AddInvoiceItem(Guid.Empty, _item)
        presenter.GeneratePayment(1, New PaymentDetails With {.GLRecord = New GeneralLedger(presenter.uOW), .Amount = 55D})
        presenter.SaveInvoice()
        presenter.Load(presenter.InvoiceRow.GLGUID)

        Using boxes As New MessageBoxes(DialogResult.OK)
            ' Because a payment is linked, the void is refused with one message and the status
            ' stays InvoicePaymentDue.
            Assert.False(presenter.VoidInvoice())
            Assert.Contains("payments assigned", boxes.Texts.Single())
        End Using
        Assert.Equal(CInt(InvoiceStatusType.InvoicePaymentDue), NewUow().GetObjectByKey(Of GeneralLedger)(presenter.InvoiceRow.GLGUID).InvoiceStatus)
    End Sub

End Class
