' Drives an IInvoice view for invoices and quotes. It loads lookup lists into the view, creates
' invoice and quote headers with numbers taken from a counter, adds and recalculates line items
' with GST, records payments against an invoice, and deletes or voids invoices. XPO objects are
' read and changed in one UOWBPA unit of work, created on first use, and become permanent only
' when Update or an explicit CommitChanges runs; some steps send SQL directly through
' Config.getDBCommand, outside that unit of work. Many methods share field state: InvoiceRow is
' the document being worked on and must be created or loaded before items, payments or deletion
' are handled, and the item fields are filled by GetItemDetails from _itemGUID and read straight
' afterwards. Numbers come from GetInvoiceID or GetPaymentID, IncrementNextGLID advances the
' counter at once, and ResetNextIDNumberOnDeletion hands a number back when the new row is
' discarded.
Imports DevExpress.Data.Filtering
Imports DevExpress.XtraEditors
Imports DevExpress.XtraSplashScreen
Imports DevExpress.Xpo
Imports DevExpress.Xpo.DB
Imports vellaLix.Data
Imports MPClaiming
Imports MPLicense


<Serializable>
Public Class InvoicePresenter
  Implements IDisposable

  ''' <summary>
  ''' Lookup collections handed to the view; each is rebuilt in uOW whenever its loader runs.
  ''' </summary>
  Private _invoiceStatusList As XPCollection(Of InvoiceStatus)

  ''' <summary>
  ''' Backing field for the uOW property; it stays Nothing until that property first creates it.
  ''' </summary>
  Private WithEvents _uOW As UOWBPA

  Private _itemList As XPCollection(Of Items)
  Private _paymentTypesList As XPCollection(Of PaymentTypes)
  Private _appointmentList As XPCollection(Of Appointments)
  ''' <summary>
  ''' Screen this presenter reads the client, user, GST rate and selection from, and pushes lists
  ''' and the current invoice into; only Init sets it, so it is Nothing when the Guid constructor is
  ''' used.
  ''' </summary>
  Private _view As IInvoice
  ''' <summary>
  ''' Location used by per-location numbering in IncrementNextGLID and ResetNextIDNumberOnDeletion;
  ''' whichever create, load or delete call ran last sets it.
  ''' </summary>
  Private _locationID As Integer
  Private _smtpServer As String
  Private _smtpSendFromName As String
  Private _smtpSendFromAddress As String

  ''' <summary>
  ''' Appointment the current item belongs to; the description builders add its date and referral
  ''' details, and Guid.Empty means no appointment.
  ''' </summary>
  Private _appointmentGUID As Guid
  ''' <summary>
  ''' GetItemDetails fills this group of fields from the item keyed by _itemGUID, and AddInvoiceItem
  ''' or UpdateInvoiceItem reads them straight after, so no other item lookup may run between those
  ''' calls.
  ''' </summary>
  Private _itemGUID As Guid
  Private _ItemSellPrice As Decimal

  ''' <summary>
  ''' Cached preferred payment type of the charged client, used only by the
  ''' ClientPreferredPaymentTypeGUID getter.
  ''' </summary>
  Private _clientPreferredPaymentTypeGUID As Guid

  Private _itemGSTApplicable As Boolean
  Private _ItemPriceIncludesGST As Boolean
  Private _invoiceItemCode As String
  Private _invoiceItemDescription As String

  Private _payDS As XPCollection(Of GeneralLedgerPayment)
  Private _invoiceGUID As Guid
  ''' <summary>
  ''' Invoice or quote being edited; the item, payment, delete and void methods all act on it.
  ''' </summary>
  Private _invoiceRow As GeneralLedger
  Private _invoiceID As Integer

  ''' <summary>
  ''' Attaches the view and fills its lookup lists.
  ''' </summary>
  Public Sub New(view As IInvoice)
    Init(view)
  End Sub

  ''' <summary>
  ''' Creates the unit of work on the default XPO data layer the first time it is read. A value set
  ''' through the setter replaces it, and objects already loaded stay with the unit of work that
  ''' loaded them.
  ''' </summary>
  Public Property uOW As UOWBPA

    Get
      If IsNothing(_uOW) Then
        _uOW = New UOWBPA(XpoDefault.DataLayer)
      End If

      Return _uOW

    End Get

    Set(value As UOWBPA)
      _uOW = value
    End Set

  End Property

  ''' <summary>
  ''' Loads only the ledger row and its location into a new unit of work; it sets no view and loads
  ''' no lists, so members that read _view need a view this constructor does not provide.
  ''' </summary>
  Public Sub New(ByVal InvoiceGuid As Guid)

    InvoiceRow = uOW.GetObjectByKey(Of GeneralLedger)(InvoiceGuid)

    If Not IsDBNull(InvoiceRow.GLLocationID) Then _locationID = InvoiceRow.GLLocationID

    'no need to call init as we now use XPOs and SubClass the objects we need

  End Sub

  ''' <summary>
  ''' Stores the view first because each loader pushes its collection into it; the four loaders do
  ''' not depend on each other.
  ''' </summary>
  Private Sub Init(ByVal view As IInvoice)

    _view = view

    Call GetItems()                       ' Retrieves the items for the service information pane
    GetPaymentTypes()
    GetLocations()
    GetInvoiceStatuses()
  End Sub


#Region "    Email    "

  ''' <summary>
  ''' Send an Invoice Email
  ''' </summary>
  Public Function EmailInvoice(mps As MPSettings, subject As String, messageBody As String, clientGUID As Guid,
                               referencedClientGUID As Guid,
                                attachmentList As DataTable,
                               sendToClient As Boolean, clientEmailAddress As String,
                               sendToReferencedClient As Boolean, referencedClientEmailAddress As String,
                               recipients As String(), fileAttachment As String) As Boolean

    ' Builds the To list in a fixed order: the client, then the referenced client, then each extra
    ' address. Duplicates are not removed. The recipients array and attachmentList are iterated
    ' without a check, so neither may be Nothing.
    Dim recipientList As New List(Of String)

    If sendToClient Then
      recipientList.Add(clientEmailAddress)
    End If

    If sendToReferencedClient Then
      recipientList.Add(referencedClientEmailAddress)
    End If

    For Each recipient As String In recipients
      recipientList.Add(recipient)
    Next

    Dim emailer As New uEmail(mps)

    ' creates the uEmail object and calls GetEMailSettings

    If Not emailer.GetEMailSettings Then
      ' Nothing is sent and this method shows no message of its own when the mail settings cannot
      ' be loaded.
      Return False
    End If

    With emailer

      .ClientGUID = clientGUID
      .MessageBody = messageBody
      .SMTPServer = _smtpServer
      .SMTPSendFromName = _smtpSendFromName
      .SMTPSendFromAddress = _smtpSendFromAddress

      ' Call the sub procedure selected (Sends Email)
      .AdhocEmailSubjectLine = subject

      ' Attachments come in order: the single fileAttachment path when it is not empty, then the
      ' FileName column of each attachmentList row. An empty table adds nothing, because rowcount
      ' is then -1 and the loop does not run.
      Dim fileAttachments As List(Of String) = New List(Of String)

      If Not String.IsNullOrEmpty(fileAttachment) Then
        fileAttachments.Add(fileAttachment)
      End If

      Dim rowcount As Integer = attachmentList.Rows.Count - 1

      For I As Integer = 0 To rowcount
        Dim row As DataRow = attachmentList.Rows(I)
        fileAttachments.Add(row("FileName").ToString)
      Next

      ' Only an exception from SendEmailEx counts as failure; it is shown in a message box and
      ' False is returned. The Finally block closes any visible splash form whether or not sending
      ' worked.
      Try
        .SendEmailEx(recipientList, messageBody, uEmail.EmailMessageType.Adhoc, fileAttachments, False, False, "")
      Catch ex As Exception
        XtraMessageBox.Show($"Error sending email{vbCrLf}{ex.Message}", "MelreLio", MessageBoxButtons.OK)
        Return False

      Finally
        If (SplashScreenManager.Default IsNot Nothing AndAlso SplashScreenManager.Default.IsSplashFormVisible) Then
          SplashScreenManager.CloseForm(True)
        End If
      End Try

    End With

    Return True

  End Function

  ''' <summary>
  ''' Looks the address up through a uEmail built on the view's settings, so it needs an attached
  ''' view.
  ''' </summary>
  Public Function ClientEmailAddress(ClientGUID As Guid) As String

    Dim emailer As New uEmail(_view.mps)

    Return emailer.GetEmailAddress(ClientGUID)

  End Function

#End Region

  ''' <summary>
  ''' Counts the distinct referenced-client GUIDs among the loaded invoice's items in SQL.
  ''' COUNT(DISTINCT) skips NULLs, so items without a referenced client add nothing. Example: items
  ''' for clients A, A and B count 2, giving True. Requires InvoiceRow to be set.
  ''' </summary>
  Public Function ThirdPartyInvoiceHasMultipleClients() As Boolean

    Dim criteria = $"SELECT COUNT (DISTINCT InvoiceItemReferencedClientGUID) FROM InvoicesItems WHERE GLGUID = '{InvoiceRow.GLGUID.ToString()}'"
    Dim count = CInt(uOW.ExecuteScalar(criteria))

    Return count > 1
  End Function


  ''' <summary>
  ''' True only when the charged client exists and its entry type is ThirdParty; a client that is
  ''' not found gives False.
  ''' </summary>
  Public Function IsThirdPartyInvoice() As Boolean

    Dim client = uOW.FindObject(Of Client)(CriteriaOperator.Parse("ClientGUID = ?", _view.ClientGUIDToBeCharged))

    If client IsNot Nothing AndAlso client.ClientEntryTypeID = ApplicationEnums.ClientType.ThirdParty Then
      Return True
    End If


    Return False
  End Function

  ''' <summary>
  ''' Loads every payment type with no filter, sorted by the PaymentType field ascending.
  ''' </summary>
  Private Sub GetPaymentTypes()
    ' Get the Payment Types from PaymentTypes database file
    _paymentTypesList = Nothing
    _paymentTypesList = New XPCollection(Of PaymentTypes)(uOW,
                               Nothing,
                               New SortProperty(PaymentTypes.Fields.PaymentType, SortingDirection.Ascending))
    ' Send the Loaded List to the View

    _view.PaymentTypeList = _paymentTypesList
  End Sub

  ''' <summary>
  ''' Only statuses with Enabled = 1 reach the view, in no set order.
  ''' </summary>
  Private Sub GetInvoiceStatuses()
    _invoiceStatusList = Nothing
    _invoiceStatusList = New XPCollection(Of InvoiceStatus)(uOW,
                                  InvoiceStatus.Fields.Enabled = 1,
                                 Nothing)
    _view.InvoiceStatuses = _invoiceStatusList
  End Sub

  ''' <summary>
  ''' Rebuilds the view's appointment list for the client type. A Client gets the charged client's
  ''' appointments. A ThirdParty gets the appointments of each client referenced by the view
  ''' invoice's items, joined with OR, so the invoice must already be on the view. With no items, or
  ''' for any other entry type, the view receives Nothing.
  ''' </summary>
  Private Sub GetAppointments()

    _appointmentList = Nothing

    Select Case _view.ClientEntryTypeID

      Case ApplicationEnums.ClientType.Client

        _appointmentList = New XPCollection(Of Appointments)(uOW,
                                                     (Appointments.Fields.Client.ClientGUID = _view.ClientGUIDToBeCharged),
                                                     Nothing)
      Case ApplicationEnums.ClientType.ThirdParty

        ' A GUID repeated across several items adds a repeated OR term, which selects the same
        ' rows.
        Dim clientGUIDs = New List(Of Guid)

        For Each item In _view.Invoice.InvoicesItems
          clientGUIDs.Add(item.InvoiceItemReferencedClientGUID)
        Next

        Dim crits As New List(Of CriteriaOperator)
        If clientGUIDs.Count > 0 Then
          For Each ClientGUID In clientGUIDs

            crits.Add(New BinaryOperator("Client.ClientGUID", ClientGUID))

          Next

          _appointmentList = New XPCollection(Of Appointments)(uOW,
                                                       New GroupOperator(GroupOperatorType.Or, crits),
                                                       Nothing)
        End If

    End Select

    _view.AppointmentList = _appointmentList

  End Sub

  ''' <summary>
  ''' Runs the stored procedure for the charged client in its own unit of work, separate from uOW,
  ''' so the returned objects do not belong to the presenter's unit of work.
  ''' </summary>
  Public Function GetUninvoicedAppointments() As ICollection(Of AppointmentsNotInvoiced)

    Dim uowAppoint = New UOWBPA(XpoDefault.DataLayer)

    Return uowAppoint.GetObjectsFromSproc(Of AppointmentsNotInvoiced)(
      "sp_AppointmentsNotInvoicedByClient",
      New OperandValue(_view.ClientGUIDToBeCharged)
    )

  End Function

  ''' <summary>
  ''' Returns the client on the ledger row with this key; if no row has the key, or the row has no
  ''' client, the member access throws.
  ''' </summary>
  Public Function GetReferencedClientGUID(ByVal invoiceGUID As Guid) As Guid

    Dim gl = uOW.GetObjectByKey(Of GeneralLedger)(invoiceGUID)
    Return gl.Client.ClientGUID

  End Function

  ''' <summary>
  ''' Each read runs a fresh query. A write stores nothing here and only sets the view's
  ''' PractitionerID.
  ''' </summary>
  Public Property ClientPractitionerID As Integer

    Get
      Return GetClientPractitionerID()

    End Get

    Set(value As Integer)
      _view.PractitionerID = value
    End Set

  End Property

  ''' <summary>
  ''' Takes the user of the first ClientAccess row marking a primary practitioner for the charged
  ''' client, or 1 when there is none. The collection is unsorted, so with several matching rows
  ''' which one comes first is not defined here.
  ''' </summary>
  Private Function GetClientPractitionerID() As Integer

    Dim accessCollection As XPCollection(Of ClientAccess) = New XPCollection(Of ClientAccess)(uOW, CriteriaOperator.Parse("Client = ? AND PrimaryPractitioner = 1", _view.ClientGUIDToBeCharged), Nothing)

    If accessCollection.Count > 0 Then
      Return accessCollection(0).User.UserID
    Else
      Return 1
    End If

  End Function

  ''' <summary>
  ''' Returns the client's preferred payment type, or Guid.Empty (Nothing) when the client is not
  ''' found or the value is DBNull.
  ''' </summary>
  Private Function GetClientPreferredPaymentTypeGUID() As Guid

    Dim client = _uOW.GetObjectByKey(Of Client)(_view.ClientGUIDToBeCharged)

    If Not IsNothing(client) Then
      If Not IsDBNull(client.PreferredPaymentTypeGUID) Then
        Return client.PreferredPaymentTypeGUID
      Else
        Return Nothing
      End If
    Else
      Return Nothing
    End If

  End Function

  ''' <summary>
  ''' Loads every item with no filter or sort.
  ''' </summary>
  Private Sub GetItems()
    'Get the Items from Items database file
    _itemList = New XPCollection(Of Items)(uOW)
    ' Send the Loaded List to the View

    _view.ItemList = _itemList

  End Sub


  ''' <summary>
  ''' Records a payment against InvoiceRow using the ledger row already held in PaymentDetails. The
  ''' payment number is reserved first; -1 means the lookup failed (its message was already shown),
  ''' and nothing is changed. The counter advances before the row is filled, so the number is used
  ''' up even if later steps fail. The row and its link record are saved into uOW but not committed
  ''' here; the caller commits.
  ''' </summary>
  Public Function GeneratePayment(ClientEntryTypeID As Integer, PaymentDetails As PaymentDetails) As Integer

    ' Numbering follows InvoiceRow's location, while the row itself is stamped below with
    ' PaymentDetails.LocationID.
    Dim paymentID = GetPaymentID(InvoiceRow.GLLocationID)

    If paymentID = -1 Then Return -1


    IncrementNextGLID(TransactionType.Payment, paymentID)

    Dim paymentRow As GeneralLedger = PaymentDetails.GLRecord

    With paymentRow
      .Client = uOW.GetObjectByKey(Of Client)(_view.ClientGUIDToBeCharged)

      ' When the view invoice's grand total is DBNull the amount is 0 and no payment type is set;
      ' otherwise the amount and method come from PaymentDetails.
      If IsDBNull(_view.Invoice.InvoiceGrandTotal) Then
        .GLAmount = 0D
      Else
        .GLAmount = PaymentDetails.Amount
        .GLPaymentTypeGUID = PaymentDetails.Method
      End If
      .GLEntryCreatedBy = _view.CurrentUser.UserID

      .GLPractitionerID = PaymentDetails.PractitionerID

      .GLTransactionDateTime = Date.Now

      .GLID = paymentID
      .GLLocationID = PaymentDetails.LocationID
      .GLPaymentBanked = False
      .GLTransactionTypeID = TransactionType.Payment 'Transaction Type 1 = Payment, 2 = Invoice
      .GLPaidByClientEntryTypeID = ClientEntryTypeID

      ' The history entry shows the amount in the current culture's currency format.
      .GLHistory = TransactionHistoryFormatter.TransactionAdded("", _view.CurrentUser.UserFirstLastName, String.Format("{0:c}", .GLAmount))

    End With

    uOW.Save(paymentRow)

    ' Must come after GLAmount is set, because the link copies that amount and derives its GST
    ' share from it.
    AddGeneralLedgerPaymentRecord(paymentRow)

    Return paymentID

  End Function

  ''' <summary>
  ''' Records a payment of benefitAmount for InvoiceRow's own client and commits at once. The
  ''' payment type is fetched by a fixed key, and the creating user comes from PermissionsManager,
  ''' so this overload reads nothing from the view.
  ''' </summary>
  Public Function GeneratePayment(payRecordGUID As Guid, benefitAmount As Decimal) As Integer

    Dim paymentID = GetPaymentID(InvoiceRow.GLLocationID)

    If paymentID = -1 Then Return -1

    IncrementNextGLID(TransactionType.Payment, paymentID)

    ' Created in InvoiceRow's session, which is uOW whenever InvoiceRow was loaded through it, so
    ' the commit below covers this row.
    Dim paymentRow As GeneralLedger = New GeneralLedger(InvoiceRow.Session)

    With paymentRow
      .Client = uOW.GetObjectByKey(Of Client)(InvoiceRow.Client.ClientGUID)

      If IsDBNull(paymentRow.InvoiceGrandTotal) Then
        .GLAmount = 0D
      Else
        .GLAmount = benefitAmount
        .GLPaymentTypeGUID = uOW.GetObjectByKey(Of PaymentTypes)(New Guid("11111111-1111-1111-1111-111111111112")).PaymentTypeGUID
      End If
      .GLEntryCreatedBy = PermissionsManager.CurrentUser.UserID

      .GLTransactionDateTime = Date.Now

      .GLID = paymentID

      .GLPaymentBanked = False
      .GLTransactionTypeID = TransactionType.Payment 'Transaction Type 1 = Payment, 2 = Invoice
      .GLPaidByClientEntryTypeID = ApplicationEnums.ClientType.Client

      .GLHistory = TransactionHistoryFormatter.TransactionAdded("", PermissionsManager.CurrentUser.UserFirstLastName, String.Format("{0:c}", .GLAmount))

    End With

    uOW.Save(paymentRow)

    AddGeneralLedgerPaymentRecord(paymentRow)

    ' Commits the payment and its link together; an exception here is not caught and reaches the
    ' caller.
    uOW.CommitChanges()

    Return paymentID

  End Function

  ''' <summary>
  ''' Adds the row tying a payment to InvoiceRow and gives it a GST share in proportion to the
  ''' amount paid. Example: an invoice total of 110 with GST 10 and a payment of 55 gives 10 × 55 /
  ''' 110 = 5. A zero invoice total gives 0 instead of dividing by zero. The row is saved, not
  ''' committed.
  ''' </summary>
  Private Sub AddGeneralLedgerPaymentRecord(PaymentRecord As GeneralLedger)

    Dim glPayment As GeneralLedgerPayment = New GeneralLedgerPayment(uOW)

    With glPayment
      .GLGUID = PaymentRecord
      .GLPaymentForGLGUID = InvoiceRow
      .AmountPaid = PaymentRecord.GLAmount

      If InvoiceRow.InvoiceGrandTotal = 0 Then
        .GeneralLedgerPaymentGST = 0
      Else
        .GeneralLedgerPaymentGST = InvoiceRow.InvoiceGSTTotal * (.AmountPaid / InvoiceRow.InvoiceGrandTotal)
      End If

    End With

    uOW.Save(glPayment)

  End Sub

  ' "GetInvoiceID" creates an ID for a new invoice
  ' the new ID is then passed to the view so it may be saved as the invoice
  ' is created by the controller
  Public Function CreateNewAppointmentInvoice(Appointment As Appointments, Optional PriceToBeSet As Decimal = -1) As Integer

    'Optional prices here are for use when the invoice is created specifically as a VSM claimable.
    'In those cases the correct price excluding any GST is derived after opening the invoice.

    _locationID = Appointment.LabelID
    ' Reserves a number for the appointment's LabelID location (-1 means the lookup failed),
    ' advances the counter at once, builds the header, then adds the appointment's item. The
    ' header is not committed here; the Update inside AddInvoiceItem commits header and item
    ' together. Returns the new number, or -1.
    InvoiceID = GetInvoiceID(_locationID)

    If InvoiceID = -1 Then Return -1

    ' Stores number + 1 as the next number; for example, reserving 57 stores 58.
    IncrementNextGLID(TransactionType.Invoice, _invoiceID)

    ' Add the Invoice Header Information
    InvoiceRow = New GeneralLedger(uOW)
    ' Assigning Nothing goes to the setter, which only clears the view's payment type; reading the
    ' property on the next lines still returns the cached or freshly looked-up preferred type.
    ClientPreferredPaymentTypeGUID = Nothing

    Select Case _view.ClientEntryTypeID
      Case ApplicationEnums.ClientType.Client
        ' A Client gets its preferred payment type pre-selected and a ThirdParty gets none; any
        ' other entry type keeps the view value cleared just above.
        _view.ClientPaymentTypeGUID = ClientPreferredPaymentTypeGUID
      Case ApplicationEnums.ClientType.ThirdParty
        _view.ClientPaymentTypeGUID = Nothing
    End Select

    ' Writes through to the view's PractitionerID; what the property reads back does not change.
    ClientPractitionerID = Appointment.PractitionerID

    _appointmentGUID = Appointment.AppointmentGUID

    With InvoiceRow
      .GLID = _invoiceID
      .Client = uOW.GetObjectByKey(Of Client)(_view.ClientGUIDToBeCharged)
      .GLTransactionDateTime = Date.Now
      .GLEntryCreatedBy = _view.CurrentUser.UserID
      .GLAmount = 0D
      ' LabelID serves as the location both for numbering and for GLLocationID.
      .GLLocationID = Appointment.LabelID
      .GLPractitionerID = Appointment.PractitionerID
      .GLTransactionTypeID = TransactionType.Invoice
      .InvoiceStatus = InvoiceStatusType.InvoicePaymentDue
    End With


    ' The number has already been reserved by the time this check runs, so it is given back and
    ' the unsaved row dropped.
    If IsNothing(Appointment.AppointmentItemGUID) Then
      XtraMessageBox.Show("No Consultation Type found for this Appointment. Aborting Invoice creation", "Invoice Creation Issue", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
      InvoiceRow.Delete()
      ResetNextIDNumberOnDeletion(TransactionType.Invoice, _invoiceID)
      Return -1
    End If

    ' Read only after the check, because the item reference itself is what was tested.
    _itemGUID = Appointment.AppointmentItemGUID.ItemGUID

    ' Send the Invoice Header Information to the View
    _view.Invoice = InvoiceRow
    ' A new invoice has no payments, so the view's payment list is cleared.
    _view.Payments = Nothing

    ' Adds the appointment's item; the commit inside AddInvoiceItem also makes the header
    ' permanent.
    AddInvoiceItem(Appointment.AppointmentGUID, _itemGUID, PriceToBeSet)

    Return InvoiceID

  End Function

  ' "GetInvoiceID" creates an ID for a new quote
  ' the new ID is then passed to the view so it may be saved as the invoice
  ' is created by the controller
  Public Function CreateNewAppointmentQuote(Appointment As Appointments, Optional PriceToBeSet As Decimal = -1) As Integer

    'Optional prices here are for use when the invoice is created specifically as a VSM claimable.
    'In those cases the correct price excluding any GST is derived after opening the invoice.

    _locationID = Appointment.LabelID
    ' Follows the same steps as CreateNewAppointmentInvoice, but the header is a Quote with status
    ' QuoteIssued and draws from the invoice number counter. The preferred payment type is pushed
    ' to the view for every client type, with no Client/ThirdParty choice.
    InvoiceID = GetInvoiceID(_locationID)

    If InvoiceID = -1 Then Return -1

    IncrementNextGLID(TransactionType.Invoice, _invoiceID)

    ' Add the Invoice Header Information
    InvoiceRow = New GeneralLedger(uOW)
    ClientPreferredPaymentTypeGUID = Nothing
    _view.ClientPaymentTypeGUID = ClientPreferredPaymentTypeGUID
    ClientPractitionerID = Appointment.PractitionerID

    _appointmentGUID = Appointment.AppointmentGUID

    With InvoiceRow
      .GLID = _invoiceID
      .Client = uOW.GetObjectByKey(Of Client)(_view.ClientGUIDToBeCharged)
      .GLTransactionDateTime = Date.Now
      .GLEntryCreatedBy = _view.CurrentUser.UserID
      .GLAmount = 0D
      .GLLocationID = Appointment.LabelID
      .GLPractitionerID = Appointment.PractitionerID
      .GLTransactionTypeID = TransactionType.Quote
      .InvoiceStatus = InvoiceStatusType.QuoteIssued
    End With

    ' As for invoices, a missing item type discards the unsaved header and hands the reserved
    ' number back.
    If IsNothing(Appointment.AppointmentItemGUID) Then
      XtraMessageBox.Show("No Consultation Type found for this Appointment. Aborting Quote creation", "Quote Creation Issue", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
      InvoiceRow.Delete()
      ResetNextIDNumberOnDeletion(TransactionType.Invoice, _invoiceID)
      Return -1
    End If

    _itemGUID = Appointment.AppointmentItemGUID.ItemGUID

    ' Send the Invoice Header Information to the View
    _view.Invoice = InvoiceRow
    _view.Payments = Nothing
    AddInvoiceItem(Appointment.AppointmentGUID, _itemGUID, PriceToBeSet)

    Return InvoiceID

  End Function

  ''' <summary>
  ''' Turns an existing quote into a payment-due document for an appointment without reserving a new
  ''' number. The quote is reloaded by key into uOW so its edits commit with this unit of work. The
  ''' appointment's item is added only if the quote lacks that item, and LinkToAppointment then ties
  ''' every item to the appointment and commits. Returns the quote's existing GLID.
  ''' </summary>
  Public Function LinkAppointmentToQuote(Appointment As Appointments, Quote As GeneralLedger) As Integer

    _locationID = Appointment.LabelID

    InvoiceRow = uOW.GetObjectByKey(Of GeneralLedger)(Quote.GLGUID)

    _view.ClientPaymentTypeGUID = Nothing
    ClientPractitionerID = Appointment.PractitionerID

    _appointmentGUID = Appointment.AppointmentGUID

    With InvoiceRow

      .GLPractitionerID = Appointment.PractitionerID
      .InvoiceStatus = InvoiceStatusType.InvoicePaymentDue

    End With

    ' With no item type on the appointment, no item is added and the view's invoice is not
    ' replaced, so LinkToAppointment then acts on whatever invoice the view already holds.
    If Appointment.AppointmentItemGUID IsNot Nothing Then

      _itemGUID = Appointment.AppointmentItemGUID.ItemGUID

      ' Send the Invoice Header Information to the View
      _view.Invoice = InvoiceRow
      _view.Payments = Nothing

      'check if invoice item exists already
      Dim itm = InvoiceRow.InvoicesItems.FirstOrDefault(Function(r) r.ItemGUID = ItemGUID)

      ' ItemGUID reads _itemGUID, set just above, so the match is against the appointment's item
      ' type.
      If itm Is Nothing Then AddInvoiceItem(Appointment.AppointmentGUID, _itemGUID)

    End If

    ' LinkToAppointment works on _view.Invoice; while that row's transaction type is still Quote,
    ' it sets the status back to QuoteIssued, replacing the InvoicePaymentDue set above.
    LinkToAppointment(Appointment.AppointmentGUID)

    Return InvoiceRow.GLID

  End Function

  ' "GetInvoiceID" creates an ID for a new invoice
  ' the new ID is then passed to the view so it may be saved as the invoice
  ' is created by the controller
  Public Function CreateNewInvoice(ByVal LocationID As Integer) As Integer

    ' Creates an invoice header with no items for the given location, reserving and advancing the
    ' number as the appointment version does. The transaction type comes from the view, and the
    ' practitioner comes from the charged client's primary practitioner (1 when none). Nothing is
    ' committed here; a later item add or SaveInvoice commits uOW.
    _locationID = LocationID

    InvoiceID = GetInvoiceID(_locationID)

    If InvoiceID = -1 Then Return -1

    IncrementNextGLID(TransactionType.Invoice, _invoiceID)

    ' Add the Invoice Header Information
    InvoiceRow = New GeneralLedger(uOW)

    ' Reading ClientPractitionerID queries ClientAccess; the header below queries it again.
    _view.PractitionerID = ClientPractitionerID

    ClientPreferredPaymentTypeGUID = Nothing
    Select Case _view.ClientEntryTypeID
      Case ApplicationEnums.ClientType.Client
        _view.ClientPaymentTypeGUID = ClientPreferredPaymentTypeGUID
      Case ApplicationEnums.ClientType.ThirdParty
        _view.ClientPaymentTypeGUID = Nothing
    End Select

    With InvoiceRow
      .Client = uOW.GetObjectByKey(Of Client)(_view.ClientGUIDToBeCharged)
      .GLEntryCreatedBy = _view.CurrentUser.UserID
      .GLTransactionDateTime = Date.Now
      .GLAmount = 0D
      .GLLocationID = _locationID
      .GLPractitionerID = ClientPractitionerID
      .GLID = _invoiceID
      .GLTransactionTypeID = _view.TransactionTypeID
      .InvoiceStatus = InvoiceStatusType.InvoicePaymentDue
    End With

    ' Send the Invoice Header Information to the View
    _view.Invoice = InvoiceRow
    _view.Payments = Nothing

    Return InvoiceID

  End Function

  ''' <summary>
  ''' Adds one line to InvoiceRow and commits. The appointment and item GUIDs are stored first
  ''' because GetItemDetails builds the description from them. The line is then filled and attached
  ''' to the view's invoice, the header amount is refreshed, and Update commits. Only after a
  ''' successful commit is the appointment list reloaded and the appointment marked invoiced by
  ''' direct SQL. Returns the new item, or Nothing when the commit fails or any exception is shown.
  ''' </summary>
  Public Function AddInvoiceItem(lAppointmentGUID As Guid, lItemGUID As Guid, Optional PriceToBeSet As Decimal = -1) As InvoicesItems

    Dim hoursSpent As Decimal

    Try

      'Optional prices here are for use when the invoice is created specifically as a VSM claimable.
      'In those cases the correct price excluding any GST is derived after opening the invoice.

      Dim newInvoiceItem As InvoicesItems

      _itemGUID = lItemGUID
      _appointmentGUID = lAppointmentGUID

      ' Adds an Item to the Currently Selected Invoice
      ' Sets the Price and Items Specifics from the Items List
      ' Sets the Invoice Display DataGrid
      GetItemDetails()

      newInvoiceItem = New InvoicesItems(uOW)

      ' Loaded again for its IsPerHour flag, which GetItemDetails does not keep.
      Dim itm = uOW.FindObject(Of Items)(CriteriaOperator.Parse("ItemGUID = ?", lItemGUID))

      If Not Guid.Empty.Equals(lAppointmentGUID) Then

        ' Hours are measured only when an appointment is given. Example: 09:00 to 10:30 gives 1.5,
        ' which becomes the quantity of a per-hour item.
        Dim appoint = uOW.FindObject(Of Appointments)(CriteriaOperator.Parse("AppointmentGUID = ?", lAppointmentGUID))

        Dim endTime As Date = appoint.AppointmentEndTime

        Dim timeSpent As TimeSpan = endTime.Subtract(appoint.AppointmentStartTime)

        hoursSpent = Convert.ToDecimal(timeSpent.TotalHours)

      End If

      newInvoiceItem.ItemGUID = _itemGUID

      ' The referenced client is taken from the view for every line, whatever the client type.
      newInvoiceItem.InvoiceItemReferencedClientGUID = _view.ReferencedClientGUID

      If Guid.Empty.Equals(lAppointmentGUID) Then

        lAppointmentGUID = Nothing
        newInvoiceItem.Appointment = Nothing

      Else

        newInvoiceItem.Appointment = uOW.GetObjectByKey(Of Appointments)(lAppointmentGUID)

      End If

      newInvoiceItem.InvoiceItemCode = _invoiceItemCode

      newInvoiceItem.GeneralLedger = InvoiceRow

      ' Any value other than -1 replaces the catalogue price; -1 marks 'not given', so a real
      ' price of -1 cannot be passed.
      If PriceToBeSet <> -1 Then

        _ItemSellPrice = PriceToBeSet

      End If

      newInvoiceItem.ItemQuantity = 1

      newInvoiceItem.ItemDiscount = 0

      ' A per-hour item with no appointment gets quantity 0, because hoursSpent keeps its default.
      If itm.IsPerHour Then

        'Quantity is the period (hours) of the Appointment
        newInvoiceItem.ItemQuantity = hoursSpent

      End If

      newInvoiceItem.InvoiceItemSellPrice = _ItemSellPrice

      newInvoiceItem.InvoiceItemDescription = _invoiceItemDescription

      ' A given price is always treated as GST-inclusive, whatever the item's own flag says.
      If _itemGSTApplicable Then

        If PriceToBeSet = -1 Then

          newInvoiceItem.ItemGSTAmount = CalculateGST(newInvoiceItem.InvoiceItemSellPrice, _ItemPriceIncludesGST)

        Else

          'here the item price should include GST by default.
          newInvoiceItem.ItemGSTAmount = CalculateGST(newInvoiceItem.InvoiceItemSellPrice, True)

        End If

      Else

        newInvoiceItem.ItemGSTAmount = 0

      End If

      'Revert the price to excluding GST if item price INCLUDES GST
      If _ItemPriceIncludesGST Or PriceToBeSet <> -1 Then
        ' Stores the price excluding GST. Example at 10%: a GST-inclusive 110 gives GST 10 and a
        ' stored sell price of 100. When GST does not apply the amount is 0, so the price is
        ' unchanged.
        newInvoiceItem.InvoiceItemSellPrice -= newInvoiceItem.ItemGSTAmount
      End If

      ' Places the new line after the highest existing ItemOrder.
      newInvoiceItem.ItemOrder = GetNextItemOrderNumber()

      ' Add the New Item and update
      _view.Invoice.InvoicesItems.Add(newInvoiceItem)

      ' The header amount mirrors the view invoice's grand total, which now includes the new line;
      ' DBNull gives 0.
      If IsDBNull(_view.Invoice.InvoiceGrandTotal) Then
        InvoiceRow.GLAmount = 0D
      Else
        InvoiceRow.GLAmount = _view.Invoice.InvoiceGrandTotal
      End If

      _view.Invoice = InvoiceRow

      ' On failure Update shows its own message and drops every pending change, including the new
      ' line and any unsaved header.
      If Not Update() Then Return Nothing

      GetAppointments()

      ' Both checks test for Guid.Empty, which is how an omitted appointment was stored above.
      If Not Guid.Empty.Equals(lAppointmentGUID) Then

        If lAppointmentGUID <> Nothing Then

          ' Direct SQL after the commit, outside the unit of work.
          RecordAppointmentGLGUID(lAppointmentGUID, InvoiceRow.GLGUID)

        End If

      End If

      Return newInvoiceItem

    Catch ex As Exception

      MessageBox.Show(ex.Message, "AddInvoiceItem")
      Return Nothing

    End Try

  End Function

  ''' <summary>
  ''' Returns one more than the highest ItemOrder on InvoiceRow's items. Example: orders 1, 3 and a
  ''' DBNull give 4; a DBNull row reuses the previous value, which never raises the maximum. No
  ''' items give 1.
  ''' </summary>
  Private Function GetNextItemOrderNumber() As Integer

    Dim highestNumber As Integer = 0
    Dim currentNumber As Integer = 0

    For Each item As InvoicesItems In InvoiceRow.InvoicesItems
      If Not IsDBNull(item.ItemOrder) Then
        currentNumber = item.ItemOrder
      End If
      If currentNumber > highestNumber Then highestNumber = currentNumber
    Next

    Return highestNumber + 1

  End Function

  ''' <summary>
  ''' Marks the appointment as invoiced and points it at the invoice with a direct UPDATE on its own
  ''' command, outside uOW. Guid.Empty is ignored.
  ''' </summary>
  Public Sub RecordAppointmentGLGUID(appointmentGUID As Guid, invoiceGUID As Guid)

    Dim strSQL As String

    If appointmentGUID = Nothing Then Return

    Dim cmdUpdate As IDbCommand = Config.getDBCommand()
    strSQL =
      "UPDATE Appointments SET AppointmentGLGUID = '" & invoiceGUID.ToString & "', AppointmentInvoiced = 1" &
      " WHERE AppointmentGUID = '" & appointmentGUID.ToString() & "'"
    cmdUpdate.Connection.Open()
    cmdUpdate.CommandText = strSQL
    cmdUpdate.ExecuteNonQuery()
    cmdUpdate.Connection.Close()

  End Sub

  Public Property AppointmentGUID As Guid

    Get
      Return _appointmentGUID
    End Get

    Set(Value As Guid)
      _appointmentGUID = Value
    End Set

  End Property

  ''' <summary>
  ''' Third-party narrative: the item description, then ' - ' with the referenced client's name, or
  ''' with their friendly ID ('N/A' if DBNull) when the InvoicesUseClientID setting is on, then the
  ''' appointment date and referral added by SetAppointmentItemDescription, as in
  ''' '&lt;description&gt; - &lt;name&gt; - &lt;date&gt; &lt;time&gt;(&lt;referral&gt;)'.
  ''' </summary>
  Private Function SetItemDescription3rdParty(BaseItemDescription As String) As String

    Dim itemDescription As String = BaseItemDescription
    Dim Client = uOW.GetObjectByKey(Of Client)(_view.ReferencedClientGUID)

    ' get the name or the friendly ID of the referenced client
    ' and add it to the item narrative

    Dim patientName As String = Client.ClientFirstLastName
    Dim patientID As String = "N/A"

    If Not IsDBNull(Client.FriendlyClientID) Then patientID = Client.FriendlyClientID

    If _view.mps.InvoicesUseClientID = False Then
      itemDescription += " - " & patientName
    Else
      itemDescription += " - " & patientID
    End If

    Return SetAppointmentItemDescription(itemDescription)

  End Function

  ''' <summary>
  ''' Adds appointment details only for non-Client entry types with an appointment set: ' - ' with
  ''' the short start date and time, then the referral in parentheses with no space before it,
  ''' unless it reads N/A. A separate unit of work, disposed at the end, does the lookup, so the
  ''' appointment is not loaded into uOW.
  ''' </summary>
  Private Function SetAppointmentItemDescription(finalItemDescription As String) As String

    'no appointment is associated with this item
    If Guid.Empty.Equals(AppointmentGUID) OrElse IsNothing(AppointmentGUID) OrElse _view.ClientEntryTypeID = ApplicationEnums.ClientType.Client Then
      Return finalItemDescription
    End If

    Using aptUOW As New UOWBPA(XpoDefault.DataLayer)

      Dim apt = aptUOW.GetObjectByKey(Of Appointments)(AppointmentGUID)

      Dim strDate As String = apt.AppointmentStartTime.ToShortDateString
      Dim strTime As String = apt.AppointmentStartTime.ToShortTimeString

      ' Add the date before including the items from the previous appointment attended
      finalItemDescription += $" - {strDate} {strTime}"

      If Not IsNothing(apt.AppointmentReferralGUID) Then
        ' Here we have concatenated the referral details to the (currently selected) 3rd party appointment item for this patient
        If Not Guid.Empty.Equals(apt.AppointmentReferralGUID) Then

          Dim referralInfo As New ReferralInfo(apt.AppointmentReferralGUID, AppointmentGUID)

          Dim info As String = $"({referralInfo.ReferralInfoString})"

          If Not info = "(N/A)" Then
            finalItemDescription += info
          End If

        End If
      End If

    End Using

    Return finalItemDescription

  End Function

  ''' <summary>
  ''' Stores ID + 1 as the next number for the transaction type, under _locationID, or under
  ''' location -1 when numbering is global. Example: reserving 57 stores 58. _locationID must
  ''' already hold the document's location.
  ''' </summary>
  Public Sub IncrementNextGLID(TransactionType As TransactionType, ID As Integer)
    Dim uniqueIDUpdater As New GeneralLedgerNextIDUpdater()

    Select Case InvoiceNumberingPerLocation
      Case True
        uniqueIDUpdater.ProcessNewID(TransactionType, _locationID, ID + 1)
      Case Else
        uniqueIDUpdater.ProcessNewID(TransactionType, -1, ID + 1)
    End Select

  End Sub
  ''' <summary>
  ''' Deletes InvoiceRow when Remove is True, otherwise marks it VoidedInvoice. It refuses, with a
  ''' message and False, when the invoice is linked to another invoice or the view lists payments
  ''' for it. Otherwise rows linking to it are cleared by direct SQL, its items are detached from
  ''' appointments, and Update commits; the result is the commit result.
  ''' </summary>
  Public Function DeleteInvoice(Remove As Boolean) As Boolean

    Dim checksPassed As Boolean = False

    Try

      ' Copies the row's key, number and location into fields; the Finally block uses the number
      ' and location to hand the number back.
      InvoiceGUID = _invoiceRow.GLGUID
      InvoiceID = _invoiceRow.GLID
      _locationID = _invoiceRow.GLLocationID

      ' Check  if linked to a Practitioner Invoice
      If Not IsDBNull(_invoiceRow.GLLinkToInvoice) Then
        If Not Guid.Empty.Equals(_invoiceRow.GLLinkToInvoice) Then
          XtraMessageBox.Show("This Invoice is linked to a Third Party Invoice." &
                               vbCrLf & "Please adjust the linked Invoice first", "Invoice linked to another", MessageBoxButtons.OK)
          Return False
        End If
      End If

      ' Check  if linked to a Payment Invoice
      If Not IsNothing(_view.Payments) Then
        ' The payment check uses the view's Payments list, not a query, so the view must hold the
        ' current payments, as Load sets them.
        If _view.Payments.Count > 0 Then
          XtraMessageBox.Show("This Invoice has payments assigned" &
                             vbCrLf & "Please remove the linked Payments first", "Invoice linked to Payments",
                              MessageBoxButtons.OK)
          Return False
        End If
      End If

      checksPassed = True

      ' Runs at once on its own command, separate from the uOW commit below.
      Call RemoveGLLinkToInvoiceWhenDeletingInvoice(InvoiceGUID)

      ' Detaches every item from its appointment; this change is committed together with the
      ' delete or void.
      For Each invoiceItemRow As InvoicesItems In _invoiceRow.InvoicesItems
        invoiceItemRow.Appointment = Nothing
      Next invoiceItemRow

      If Remove Then
        _invoiceRow.Delete()
      Else
        _invoiceRow.InvoiceStatus = InvoiceStatusType.VoidedInvoice   ' Set InvoiceStatus to voided
      End If

      checksPassed = Update()

    Finally

      ' Runs in Finally, so the number is given back even after the code above it completes
      ' normally. It does not run after the early returns, because checksPassed is still False
      ' then, nor after a failed commit, and it is skipped for a void, which keeps its number.
      If Remove AndAlso checksPassed Then
        Call ResetNextIDNumberOnDeletion(TransactionType.Invoice, InvoiceID)
      End If

    End Try

    Return checksPassed

  End Function

  ''' <summary>
  ''' Applies the same checks and unlinking as DeleteInvoice, but always keeps the row and sets
  ''' VoidedByUser, a different status from the VoidedInvoice used there. The number is never handed
  ''' back. Returns False on a refused check or a failed commit, True otherwise.
  ''' </summary>
  Public Function VoidInvoice() As Boolean

    Try

      InvoiceGUID = _invoiceRow.GLGUID
      InvoiceID = _invoiceRow.GLID
      _locationID = _invoiceRow.GLLocationID

      ' Check  if linked to a Practitioner Invoice
      If Not IsDBNull(_invoiceRow.GLLinkToInvoice) Then
        If Not Guid.Empty.Equals(_invoiceRow.GLLinkToInvoice) Then
          XtraMessageBox.Show("This Invoice is linked to a Third Party Invoice." &
                               vbCrLf & "Please adjust the linked Invoice first", "Invoice linked to another", MessageBoxButtons.OK)
          Return False
        End If
      End If

      ' Check  if linked to a Payment Invoice
      If Not IsNothing(_view.Payments) Then
        If _view.Payments.Count > 0 Then
          XtraMessageBox.Show("This Invoice has payments assigned" &
                             vbCrLf & "Please remove the linked Payments first", "Invoice linked to Payments",
                              MessageBoxButtons.OK)
          Return False
        End If
      End If

      RemoveGLLinkToInvoiceWhenDeletingInvoice(InvoiceGUID)

      For Each invoiceItemRow As InvoicesItems In _invoiceRow.InvoicesItems
        invoiceItemRow.Appointment = Nothing
      Next invoiceItemRow

      _invoiceRow.InvoiceStatus = InvoiceStatusType.VoidedByUser  ' Set InvoiceStatus to voided

      If Not Update() Then Return False

    Finally

    End Try

    Return True

  End Function

  ''' <summary>
  ''' Returns the first non-empty ClaimID among history rows for this item whose ClaimID is not '0',
  ''' in the collection's unsorted order, or an empty string when there is none.
  ''' </summary>
  Public Function ClaimID(itm As InvoicesItems) As String

    Dim results = New XPCollection(Of MedicareClaimHistory)(uOW, CriteriaOperator.Parse($"InvoiceItem = '{itm.InvoiceItemGUID}' AND ClaimID <> '0'"), Nothing)
    For Each claim As MedicareClaimHistory In results
      If Not String.IsNullOrEmpty(claim.ClaimID) Then Return claim.ClaimID
    Next
    Return ""

  End Function

  ''' <summary>
  ''' Like ClaimID, but also skips rows flagged CannotResubmit and returns the history row's own
  ''' GUID; Guid.Empty when none qualifies.
  ''' </summary>
  Public Function FailedClaimID(itm As InvoicesItems) As Guid

    Dim results = New XPCollection(Of MedicareClaimHistory)(uOW, CriteriaOperator.Parse($"InvoiceItem = '{itm.InvoiceItemGUID}' AND ClaimID <> '0'"), Nothing)
    For Each claim As MedicareClaimHistory In results
      If Not String.IsNullOrEmpty(claim.ClaimID) AndAlso Not claim.CannotResubmit Then Return claim.MedicareClaimHistoryGUID
    Next
    Return Nothing

  End Function

  ''' <summary>
  ''' True when any history row for the item has a ClaimID other than '0' and is not in the excluded
  ''' status.
  ''' </summary>
  Public Function HasBeenClaimed(itm As InvoicesItems) As Boolean

    '  MANUALLY DECLINED is not a valid status for making the choice as whether to resubmit a failed claim. Therefore those records should not be retrieved.
    Dim results = New XPCollection(Of MedicareClaimHistory)(uOW, CriteriaOperator.Parse($"InvoiceItem = '{itm.InvoiceItemGUID}' AND ClaimID <> '0' AND ClaimStatus <> 'MANUALLY DECLINED'"), Nothing)
    Return results IsNot Nothing AndAlso results.Count <> 0

  End Function

  ''' <summary>
  ''' Clears GLLinkToInvoice on each ledger row pointing at the given invoice in one direct UPDATE
  ''' on its own connection, outside uOW; no matching rows is not an error.
  ''' </summary>
  Public Sub RemoveGLLinkToInvoiceWhenDeletingInvoice(invoiceGUID As Guid)

    Dim cmd As IDbCommand = Config.getDBCommand()
    Dim strSql = $"UPDATE GeneralLedger SET GLLinkToInvoice = Null WHERE GLLinkToInvoice = '{invoiceGUID}'"
    cmd.Connection.Open()
    cmd.CommandText = strSql
    cmd.ExecuteNonQuery()
    cmd.Connection.Close()


  End Sub

  ''' <summary>
  ''' Hands a number back only when it is still the latest issued: it reads the current next number
  ''' for the type and location and rewinds it to ID only if it equals ID + 1. Example: deleting 57
  ''' while the counter reads 58 sets it back to 57; if 58 has since been issued and it reads 59,
  ''' nothing changes. Other transaction types leave nextIdNumber at 0, so nothing changes for a
  ''' positive ID.
  ''' </summary>
  Private Sub ResetNextIDNumberOnDeletion(transType As TransactionType, ID As Integer)

    Dim nextIdNumber As Integer

    Select Case InvoiceNumberingPerLocation
      Case True
        Select Case transType
          Case TransactionType.Payment
            nextIdNumber = PaymentHelper.GetNextTransactionID(TransactionType.Payment, _locationID)
          Case TransactionType.Invoice
            nextIdNumber = GetNextInvoiceID(_locationID)
        End Select
      Case Else
        Select Case transType
          Case TransactionType.Payment
            nextIdNumber = PaymentHelper.GetNextTransactionID(TransactionType.Payment, -1)
          Case TransactionType.Invoice
            nextIdNumber = GetNextInvoiceID()
        End Select
    End Select

    If nextIdNumber = ID + 1 Then

      Dim uniqueIDUpdater As New GeneralLedgerNextIDUpdater()

      Select Case InvoiceNumberingPerLocation
        Case True
          uniqueIDUpdater.ProcessNewID(transType, _locationID, ID)
        Case Else
          uniqueIDUpdater.ProcessNewID(transType, -1, ID)
      End Select
    End If


  End Sub

  ''' <summary>
  ''' Clears the invoice link and the invoiced flag on one appointment by direct SQL. Returns True
  ''' when at least one row changed; an exception closes the connection and returns False without a
  ''' message.
  ''' </summary>
  Public Function RemoveAppointmentInvoicedFlagWhenDeletingInvoiceItem(AppointmentGUID As Guid) As Boolean

    Dim cmd As IDbCommand
    Dim lngRecsAffected As Integer
    Dim strSQL As String

    cmd = Config.getDBCommand()

    lngRecsAffected = 0

    Try

      strSQL = "UPDATE Appointments SET AppointmentGLGUID = Null, AppointmentInvoiced = 0" &
               " WHERE AppointmentGUID = '" & AppointmentGUID.ToString() & "'"

      cmd.Connection.Open()

      cmd.CommandText = strSQL

      lngRecsAffected = cmd.ExecuteNonQuery()

      cmd.Connection.Close()

    Catch

      cmd.Connection.Close()

    End Try

    Return lngRecsAffected > 0

  End Function

  ' Updates the Selected Item
  ' Sets the Price and Items Specifics from the Items List
  ' Updates the Invoice Display DataGrid
  Public Sub UpdateInvoiceItem(Optional ReverseCalc As Boolean = False)
    ' Recomputes the view's selected line against _itemGUID, which must hold that line's item type
    ' before the call. Normal mode: GST = (sell price − discount) × rate, rounded to four places;
    ' at 10%, sell 100 with discount 10 gives GST 9. Reverse mode keeps the imported nett price
    ' and derives discount and GST from it. The result goes back to the view, and nothing is
    ' committed.
    Dim invoiceItem = _view.InvoiceItem

    ' Update the Invoice Values
    GetItemDetails()

    invoiceItem.ItemGUID = _itemGUID

    invoiceItem.GeneralLedger.GLGUID = InvoiceRow.GLGUID
    invoiceItem.InvoiceItemCode = _invoiceItemCode

    Dim taxRate As Double = _view.GSTRate

    If Not ReverseCalc Then
      If _itemGSTApplicable Then
        invoiceItem.ItemGSTAmount = FormatNumber(CDbl(invoiceItem.InvoiceItemSellPrice - invoiceItem.ItemDiscount) * (taxRate / 100), 4)
      Else
        invoiceItem.ItemGSTAmount = Decimal.Zero
      End If
    Else 'Invoice item added by importing from outside our environment.
      Dim nettPrice As Decimal = invoiceItem.ItemNettPrice
      Dim sellPrice As Decimal = invoiceItem.InvoiceItemSellPrice

      If _itemGSTApplicable Then

        ' The nett price counts as GST-inclusive, so its GST is nett × rate / (100 + rate), and
        ' the discount is set so that sell − discount equals nett less its GST. Example at 10%:
        ' sell 110 and nett 99 give GST 9 and discount 110 − 99 + 9 = 20.
        Dim gstFactor As Decimal = taxRate / (100 + taxRate)
        Dim gstComponent As Decimal = nettPrice * gstFactor
        Dim totalDiscount As Decimal = sellPrice - nettPrice + gstComponent

        invoiceItem.ItemDiscount = totalDiscount
        invoiceItem.ItemGSTAmount = gstComponent

      Else

        invoiceItem.ItemGSTAmount = Decimal.Zero
        ' Without GST the discount is just sell − nett, for example 110 − 99 = 11.
        invoiceItem.ItemDiscount = sellPrice - nettPrice

      End If

    End If

    _view.InvoiceItem = invoiceItem

  End Sub

  ''' <summary>
  ''' Writes the client's preferred payment type with a direct UPDATE outside uOW. A failure is
  ''' shown in an error box and is not returned, and Finally closes the connection either way. This
  ''' presenter's cached preferred type is not refreshed.
  ''' </summary>
  Public Sub SetPreferredPaymentType(paymentMethodTypeGUID As Guid)

    Dim cmdUpdate As IDbCommand = Config.getDBCommand()

    Dim strSQL As String = $"UPDATE Client SET PreferredPaymentTypeGUID = '{paymentMethodTypeGUID}' WHERE ClientGUID = '{_view.ClientGUIDToBeCharged}'"

    Try
      cmdUpdate.CommandText = strSQL
      With cmdUpdate
        .Connection.Open()
        .ExecuteNonQuery()
      End With
    Catch ex As Exception
      XtraMessageBox.Show($"Error Updating Preferred Payment Method{vbCrLf}{ex.Message}", "Clent Update Failed", MessageBoxButtons.OK, MessageBoxIcon.Error)
    Finally
      cmdUpdate.Connection.Close()
    End Try

  End Sub

  ''' <summary>
  ''' Returns the GST part of a price at the view's rate, rounded to four places through
  ''' FormatNumber. Inclusive example at 10%: 110 − 110 / 1.1 = 10. Exclusive example: 100 × 0.10 =
  ''' 10.
  ''' </summary>
  Private Function CalculateGST(ItemSellPrice As Decimal, SellPriceIncludesGST As Boolean) As Decimal

    ' Calculate GST for the Selected Item and set the Item Totals
    Select Case SellPriceIncludesGST
      Case True
        Return FormatNumber(CDbl(ItemSellPrice) - CDbl(ItemSellPrice) /
                            (CDbl(1) + _view.GSTRate / 100), 4)
      Case False
        Return FormatNumber(CDbl(ItemSellPrice) * (_view.GSTRate / 100), 4)
    End Select

  End Function

  ''' <summary>
  ''' Stores the item as _itemGUID and reloads all item fields, including the description, which
  ''' reads the view, so it changes the presenter's current item. Example for a GST-inclusive item
  ''' at 10%: 110 gives 110 − 10 = 100. When GST does not apply, the amount comes back unchanged.
  ''' </summary>
  Public Function GetPriceExcGST(ItemGUID As Guid, SellPriceAmount As Decimal) As Decimal

    _itemGUID = ItemGUID
    GetItemDetails()
    If _itemGSTApplicable Then
      Return SellPriceAmount - CalculateGST(SellPriceAmount, _ItemPriceIncludesGST)
    Else
      Return SellPriceAmount
    End If

  End Function

  ''' <summary>
  ''' Fills the item scratch fields from the item keyed by _itemGUID; if no item has that key, the
  ''' member access throws. The description comes from one of two builders chosen by the view's
  ''' client entry type, and both read AppointmentGUID, so the appointment must be set first.
  ''' </summary>
  Private Sub GetItemDetails()

    ' Find the Item in the ItemsRecords datatable and 
    ' Set the the Invoice Items Price to the selected Items Price

    With uOW.GetObjectByKey(Of Items)(_itemGUID)
      _ItemSellPrice = .ItemSellPrice
      _itemGSTApplicable = .GSTApplicable
      _ItemPriceIncludesGST = .SellPriceIncludesGST
      _invoiceItemCode = .ItemCode

      If _view.ClientEntryTypeID = ApplicationEnums.ClientType.Client Then
        _invoiceItemDescription = SetItemDescriptionClient(.ItemDescription)
      Else
        _invoiceItemDescription = SetItemDescription3rdParty(.ItemDescription)  ' Set the Narrative for a Third Party invoice
      End If

    End With

  End Sub


  ' For a normal invoice the narrative equals the item description
  Private Function SetItemDescriptionClient(BaseItemDescription As String) As String

    ' If the Item is associated with an appointment, we need to add referral information
    ' to the narrative, this restricts the amount of information available for the DVA
    ' claim print outs.

    '1st if no appointment is supplied this item description should not be modified in any way
    If Guid.Empty.Equals(AppointmentGUID) OrElse IsNothing(AppointmentGUID) OrElse _view.ClientEntryTypeID = ApplicationEnums.ClientType.ThirdParty Then
      Return BaseItemDescription
    End If

    'we appear to have an appointment guid . 
    Using aptUOW As New UOWBPA(XpoDefault.DataLayer)

      Dim apt = aptUOW.GetObjectByKey(Of Appointments)(AppointmentGUID)

      If Not IsNothing(apt.AppointmentReferralGUID) Then
        ' Here we have concatenated the referral details to the appointment item for this client
        If Not Guid.Empty.Equals(apt.AppointmentReferralGUID) Then

          Dim referralInfo As New ReferralInfo(apt.AppointmentReferralGUID, AppointmentGUID)

          Dim info As String = $"({referralInfo.ReferralInfoString})"

          If Not info = "(N/A)" Then
            ' Client narratives put a space before the parenthesised referral, as in
            ' '<description> (<referral>)', and add no appointment date, unlike the third-party
            ' form.
            BaseItemDescription += $" {info}"
          End If

        End If
      End If

    End Using

    Return BaseItemDescription

  End Function

#Region "Properties"

  Public Property ItemList As XPCollection(Of Items)
    Get
      Return _itemList
    End Get
    Set
      _itemList = Value
    End Set
  End Property

  Public Property ItemGUID As Guid
    Get
      Return _itemGUID
    End Get

    Set(Value As Guid)
      _itemGUID = Value
    End Set

  End Property

  Public Property ItemSellPrice As Decimal
    Get
      Return _ItemSellPrice
    End Get
    Set(ByVal value As Decimal)
      _ItemSellPrice = value
    End Set
  End Property

  ''' <summary>
  ''' Asks Config on every access; this class caches nothing.
  ''' </summary>
  Public Shared ReadOnly Property InvoiceNumberingPerLocation As Boolean
    Get
      Return Config.GetInvoiceNumberingPerLocation
    End Get
  End Property

  ''' <summary>
  ''' The getter returns the cached value when it is not empty; otherwise it looks the value up from
  ''' the charged client and caches it, and Guid.Empty comes back as Nothing, which for a Guid is
  ''' the same value. The setter leaves the cache alone and only sets the view's payment type.
  ''' </summary>
  Public Property ClientPreferredPaymentTypeGUID As Guid
    Get
      If Not IsNothing(_clientPreferredPaymentTypeGUID) Then
        If Not Guid.Empty.Equals(_clientPreferredPaymentTypeGUID) Then
          Return _clientPreferredPaymentTypeGUID
        End If
      End If
      _clientPreferredPaymentTypeGUID = GetClientPreferredPaymentTypeGUID()
      If Guid.Empty.Equals(_clientPreferredPaymentTypeGUID) Then
        Return Nothing
      Else
        Return _clientPreferredPaymentTypeGUID
      End If
    End Get

    Set(Value As Guid)
      _view.ClientPaymentTypeGUID = Value
    End Set
  End Property
  Public Property ItemGSTApplicable As Boolean
    Get
      Return _itemGSTApplicable
    End Get
    Set(value As Boolean)
      _itemGSTApplicable = value
    End Set
  End Property

  Public Property ItemPriceIncludesGST As Boolean
    Get
      Return _ItemPriceIncludesGST
    End Get
    Set(value As Boolean)
      _ItemPriceIncludesGST = value
    End Set
  End Property

  Public Property InvoiceItemCode As String
    Get
      Return _invoiceItemCode
    End Get
    Set(value As String)
      _invoiceItemCode = value
    End Set
  End Property

  Public Property InvoiceItemDecription As String
    Get
      Return _invoiceItemDescription
    End Get
    Set(value As String)
      _invoiceItemDescription = value
    End Set
  End Property


#End Region


#Region " Invoice Payments "


  Public Property PayDS As XPCollection(Of GeneralLedgerPayment)
    Get
      Return _payDS
    End Get
    Set(value As XPCollection(Of GeneralLedgerPayment))
      _payDS = value
    End Set
  End Property

  ''' <summary>
  ''' Loads every payment link row for the invoice, keeps the collection in PayDS and returns it.
  ''' </summary>
  Public Function PaymentRecordsForInvoice(InvoiceGUID As Guid) As XPCollection(Of GeneralLedgerPayment)

    PayDS = New XPCollection(Of GeneralLedgerPayment)(uOW,
                                                      GeneralLedgerPayment.Fields.GLPaymentForGLGUID = InvoiceGUID,
                                                      Nothing)

    Return PayDS

  End Function

  ''' <summary>
  ''' Returns the payment ledger row of the first link row found for the invoice, or Nothing when
  ''' there is none; the collection is unsorted, so 'first' is not decided by date.
  ''' </summary>
  Public Function FirstPaymentForInvoice(InvoiceGUID As Guid) As GeneralLedger

    Dim list As XPCollection(Of GeneralLedgerPayment)

    list = New XPCollection(Of GeneralLedgerPayment)(uOW,
                                                      GeneralLedgerPayment.Fields.GLPaymentForGLGUID = InvoiceGUID,
                                                      Nothing)

    If list.Count > 0 Then
      Return list.Item(0).GLGUID
    Else
      Return Nothing
    End If

  End Function

  ''' <summary>
  ''' Lets pending window messages run, then copies the view invoice's key and grand total and
  ''' commits. A failed commit shows only Update's message, and the result is discarded.
  ''' </summary>
  Public Sub SaveInvoice()
    Application.DoEvents()

    ' Update the Invoice Header and Items
    InvoiceGUID = _view.Invoice.GLGUID
    ' Keeps GLAmount equal to the lines' grand total, as AddInvoiceItem does.
    InvoiceRow.GLAmount = _view.Invoice.InvoiceGrandTotal
    Update()

  End Sub

  ''' <summary>
  ''' A failed commit drops every pending change in the unit of work, shows a message and returns
  ''' False.
  ''' </summary>
  Private Function Update() As Boolean
    Try
      uOW.CommitChanges()
      Return True
    Catch ex As Exception
      MsgBox(ex.Message)
      uOW.DropChanges()
      Return False
    End Try
  End Function

  Public Property InvoiceGUID As Guid
    Get
      Return _invoiceGUID
    End Get
    Set(value As Guid)
      If _invoiceGUID = value Then Return
      _invoiceGUID = value
    End Set
  End Property

  Public Property InvoiceRow As GeneralLedger
    Get
      Return _invoiceRow
    End Get
    Set(value As GeneralLedger)
      _invoiceRow = value
    End Set
  End Property

  ''' <summary>
  ''' Loads a ledger row into uOW and shows it. If nothing is found, the view gets Nothing for both
  ''' invoice and payments. Otherwise the location goes to the field and the view, and payments are
  ''' loaded only for the Invoice transaction type. The view's transaction type is set, and the
  ''' appointment list is rebuilt last because the third-party case reads the view invoice's items.
  ''' </summary>
  Public Sub Load(ByVal guid As Guid)

    InvoiceRow = uOW.GetObjectByKey(Of GeneralLedger)(guid)

    _view.Invoice = InvoiceRow

    If InvoiceRow Is Nothing Then
      _view.Payments = Nothing
      Return
    End If

    _invoiceGUID = InvoiceRow.GLGUID
    If Not IsDBNull(InvoiceRow.GLLocationID) Then
      _locationID = InvoiceRow.GLLocationID
      _view.LocationID = _locationID
    End If

    If _view.Invoice.GLTransactionTypeID = TransactionType.Invoice Then
      _view.Payments = Me.PaymentRecordsForInvoice(guid)
    Else
      _view.Payments = Nothing
    End If

    _view.TransactionTypeID = InvoiceRow.GLTransactionTypeID

    GetAppointments()

  End Sub

#End Region

#Region " Locations "

  ''' <summary>
  ''' Only locations that are neither inactive nor system rows, sorted by the Location field
  ''' ascending.
  ''' </summary>
  Private Sub GetLocations()
    Dim criteria = CriteriaOperator.And(New BinaryOperator(Locations.Fields.LocationInactive.PropertyName, 0),
                                New BinaryOperator(Locations.Fields.System.PropertyName, 0))
    Dim collection As XPCollection(Of Locations) = New XPCollection(Of Locations)(uOW, criteria,
                                         New SortProperty(Locations.Fields.Location.PropertyName, SortingDirection.Ascending))
    _view.LocationList = collection
  End Sub

#End Region

#Region "  Next Invoice Number  "

  Public Property InvoiceID As Integer
    Get
      Return _invoiceID
    End Get
    Set(Value As Integer)
      _invoiceID = Value
    End Set
  End Property

  ''' <summary>
  ''' Chooses per-location or global numbering; any exception is shown and turned into -1, which
  ''' each create method treats as 'no number'.
  ''' </summary>
  Private Function GetInvoiceID(LocationID As Integer) As Integer

    Try

      Select Case InvoiceNumberingPerLocation
        Case True
          Return GetNextInvoiceID(LocationID)
        Case Else
          Return GetNextInvoiceID()
      End Select

    Catch ex As Exception

      XtraMessageBox.Show(ex.Message, "GetInvoiceID")
      Return -1

    End Try

  End Function

  ''' <summary>
  ''' -1 selects the global counter, matching the -1 location IncrementNextGLID uses when numbering
  ''' is not per location.
  ''' </summary>
  Private Function GetNextInvoiceID(Optional LocationID As Integer = -1) As Integer

    Dim nextID As Integer

    Select Case LocationID
      Case -1
        nextID = Config.GetNextInvoiceID()
      Case Else
        nextID = Config.GetNextInvoiceIDByLocationID(LocationID)
    End Select

    Return nextID

  End Function

  ''' <summary>
  ''' Uses the same numbering choice and -1 failure value as GetInvoiceID, but for payment numbers.
  ''' </summary>
  Public Function GetPaymentID(LocationID As Integer) As Integer

    Try

      Select Case InvoiceNumberingPerLocation
        Case True
          Return PaymentHelper.GetNextTransactionID(TransactionType.Payment, LocationID)
        Case Else
          Return PaymentHelper.GetNextTransactionID(TransactionType.Payment, -1)
      End Select

    Catch ex As Exception

      XtraMessageBox.Show(ex.Message, "GetPaymentID")
      Return -1

    End Try

  End Function

#End Region

#Region " Table Updates "

  ''' <summary>
  ''' Removes the links between one payment and the loaded invoice, then commits. The invoice GUID
  ''' must match the loaded invoice, or ArgumentException is thrown before anything changes.
  ''' </summary>
  Public Function RemovePaymentAndAssignToCredit(PaymentGUID As Guid, InvoiceGUID As Guid) As Boolean

    If Not InvoiceGUID = _invoiceRow.GLGUID Then
      Throw New ArgumentException(
        "Invoice GUID arguments need to match the invoice that has already been loaded. Expected InvoiceGUID: " & _invoiceRow.GLGUID.ToString())
    End If

    Try
      ' Update the Invoice Header
      Dim payments = New XPCollection(Of GeneralLedgerPayment)(uOW,
                                                 (GeneralLedgerPayment.Fields.GLGUID = PaymentGUID) And
                                                (GeneralLedgerPayment.Fields.GLPaymentForGLGUID = InvoiceGUID),
                                                 Nothing)

      Dim sumAmtPaid As Decimal = 0.0D

      ' Runs backwards because deleting an object can take it out of the collection, which would
      ' make a forward index skip rows.
      For i As Integer = payments.Count - 1 To 0 Step -1

        sumAmtPaid += payments(i).AmountPaid

        payments(i).Delete()

      Next i

      uOW.CommitChanges()

      Return True

    Catch ex As Exception

      ' Any failure returns False, and the deletions are dropped so that no later commit makes
      ' them.
      uOW.DropChanges()
      Return False

    End Try

  End Function

#End Region


#Region " Dispose "

  ' To detect redundant calls
  Private disposedValue As Boolean

  ' IDisposable
  Protected Overridable Sub Dispose(disposing As Boolean)
    If Not Me.disposedValue Then

    End If
    Me.disposedValue = True

  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
    Dispose(True)
  End Sub

#End Region

  ''' <summary>
  ''' Passes each history row carrying this ClaimID to Main.CheckStatus and returns its answer.
  ''' </summary>
  Public Function GetClaimStatus(ByVal ClaimID As String) As String

    Return Main.CheckStatus(
      New XPCollection(Of MedicareClaimHistory)(uOW, CriteriaOperator.Parse("ClaimID = ?", ClaimID), Nothing))

  End Function

  ''' <summary>
  ''' Undoes a failed claim's payment with three direct SQL statements run through uOW, in this
  ''' order. First, the payment ledger row recorded on the claim history loses the claim amount and
  ''' gets status -1 and a history note. Next, that payment's link rows lose the claim amount and
  ''' the claimed line's GST. Last, the invoice gets status 1 and its own note. The first two touch
  ''' only rows with a positive amount, and COALESCE makes a NULL amount subtract 0.
  ''' </summary>
  Public Sub PrepareForResubmission(invoiceGUID As Guid, claimType As String, originalClaimID As String, medicareClaimHistoryGUID As Guid)

    'update the amounts on the invoice to represent that no payment was made
    Dim strHist As String = TransactionHistoryFormatter.TransactionMessageAdded(InvoiceRow.GLHistory, _view.CurrentUser.UserFirstLastName,
                                                                                $"Medicare Payment Failed ClaimID: {originalClaimID}")

    ' Single quotes in the history text are doubled so that it stays a valid SQL string literal.
    Dim glHeaderSQL As String = $"UPDATE GeneralLedger SET GLAmount = (GLAmount - (SELECT COALESCE(ClaimAmount, 0.00)  FROM MedicareClaimHistory WHERE MedicareClaimHistoryGUID = '{medicareClaimHistoryGUID.ToString()}' AND Invoice = '{invoiceGUID.ToString()}')), InvoiceStatus = -1, GLHistory = '{Replace(strHist, "'", "''")}' WHERE GLAmount > 0 AND GLGUID IN (SELECT Payment FROM MedicareClaimHistory WHERE MedicareClaimHistoryGUID = '{medicareClaimHistoryGUID.ToString()}' AND Invoice = '{invoiceGUID.ToString()}')"
    Dim glPaymentSQLUpdate As String = $"UPDATE GeneralLedgerPayment SET GeneralLedgerPaymentGST = (GeneralLedgerPaymentGST - (SELECT COALESCE(InvoicesItems.itemgstamount, 0.00) FROM MedicareClaimHistory INNER JOIN InvoicesItems ON MedicareClaimHistory.InvoiceItem = InvoicesItems.InvoiceItemGUID   WHERE Invoice = '{invoiceGUID.ToString()}' AND MedicareClaimHistoryGUID = '{medicareClaimHistoryGUID.ToString()}')), AmountPaid = (AmountPaid - (SELECT COALESCE(ClaimAmount, 0.00)  FROM MedicareClaimHistory WHERE Invoice = '{invoiceGUID.ToString()}' AND MedicareClaimHistoryGUID = '{medicareClaimHistoryGUID.ToString()}'))  WHERE AmountPaid > 0 AND GLGUID IN  (SELECT Payment FROM MedicareClaimHistory WHERE Invoice = '{invoiceGUID.ToString()}' AND MedicareClaimHistoryGUID = '{medicareClaimHistoryGUID.ToString()}')"

    Dim strHistory As String =
      TransactionHistoryFormatter.TransactionMessageAdded(
        InvoiceRow.GLHistory, _view.CurrentUser.UserFirstLastName,
        $"Medicare Payment Failed - ClaimID: {originalClaimID}")

    Dim invoiceUpdateSql As String =
      $"UPDATE GeneralLedger SET InvoiceStatus = 1 , GLHistory = '{Replace(strHistory, "'", "''")}' WHERE GLGUID = '{invoiceGUID.ToString()}'"

    uOW.ExecuteNonQuery(glHeaderSQL)
    uOW.ExecuteNonQuery(glPaymentSQLUpdate)
    uOW.ExecuteNonQuery(invoiceUpdateSql)

  End Sub

  ''' <summary>
  ''' Changes the view's document to an Invoice, stamps it with the current time and commits.
  ''' Returns True whenever the commit returns; an exception from the commit is not caught here.
  ''' </summary>
  Public Function ConvertToInvoice() As Boolean

    Dim success As Boolean = True

    _view.Invoice.GLTransactionTypeID = TransactionType.Invoice
    _view.Invoice.GLTransactionDateTime = DateTime.Now

    _view.Invoice.Save()

    uOW.CommitChanges()

    Return success
  End Function

  ''' <summary>
  ''' Points every line on the view's invoice at the appointment when it is found; an unknown GUID
  ''' leaves the lines as they were. A Quote is set to QuoteIssued. Saves and commits, returning
  ''' True unless the commit throws.
  ''' </summary>
  Public Function LinkToAppointment(AppointmentGuid As Guid) As Boolean

    Dim success As Boolean = True

    Dim appoint = uOW.FindObject(Of Appointments)(CriteriaOperator.Parse("AppointmentGUID = ?", AppointmentGuid))

    If appoint IsNot Nothing Then

      For Each item As InvoicesItems In _view.Invoice.InvoicesItems
        item.Appointment = appoint
      Next

    End If

    If _view.Invoice.GLTransactionTypeID = TransactionType.Quote Then
      _view.Invoice.InvoiceStatus = InvoiceStatusType.QuoteIssued
    End If

    _view.Invoice.Save()

    uOW.CommitChanges()

    Return success

  End Function

  ''' <summary>
  ''' True when any line on the given invoice has an appointment; an invoice with no lines gives
  ''' False.
  ''' </summary>
  Public Function IsInvoiceLinkedToAppointment(invoice As GeneralLedger) As Boolean

    Dim success = False

    For Each item In invoice.InvoicesItems
      If item.Appointment IsNot Nothing Then
        success = True
      End If
    Next

    Return success

  End Function
End Class
