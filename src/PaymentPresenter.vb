' Presents a client's payment to a payment view: it loads or creates ledger payment rows, lists
' the client's outstanding invoices, and keeps the allocation records that link a payment to the
' invoices and refunds it covers. The constructor that takes IPaymentView loads the lookup lists.
' GetPayment or CreateNewPayment then sets PaymentRow and pushes it, with its allocated invoices
' and refunds, to the view. Rows picked by the user come back through AddInvoice and the
' InvoicesToBePaid dataset into SavePaymentDetail, which syncs allocation records and then
' recomputes each invoice's status. Most work shares the one lazily created unit of work from uow,
' so a CommitChanges in any helper also persists pending edits made elsewhere.
Imports DevExpress.Xpo
Imports DevExpress.Xpo.DB
Imports MPLicense
Imports vellaLix.Data

Public Class PaymentPresenter
    Private _uow As UOWBPA
    Private _view As IPaymentView
    Private _viewBase As IPaymentView_Base
    ''' <summary>
    ''' Payment types sorted by name, kept so the same collection is handed to the view.
    ''' </summary>
    Private _paymentTypesList As DevExpress.Xpo.XPCollection(Of PaymentTypes)
    ''' <summary>
    ''' Key of the current payment; GetRefundList reads this field rather than the view, so it must
    ''' be set before refunds are loaded.
    ''' </summary>
    Private _paymentGUID As Guid
    ''' <summary>
    ''' Built only from the reader's first row; stays Nothing when the client has no qualifying
    ''' invoices.
    ''' </summary>
    Private _clientOutstandingInvoices As DataTable
    Private _paymentID As Integer
    Private _paymentRow As GeneralLedger
    Private _preferredPaymentTypeGUID As Guid
    ''' <summary>
    ''' Read once when the presenter is constructed; the numbering branches in GetNextID,
    ''' IncrementNextGLID and ResetNextIDNumberOnDeletion use this cached value, while the
    ''' InvoiceNumberingPerLocation property re-reads the setting.
    ''' </summary>
    Private _invoiceNumberingPerLocation As Boolean = Config.GetInvoiceNumberingPerLocation
    ''' <summary>
    ''' Lazily created by the InvoicesToBePaidFromPayment property with the column layout from
    ''' GetNewInvoicesToBePaidDataSet.
    ''' </summary>
    Private _invoicesToBePaidFromPayment As DataSet
    ''' <summary>
    ''' Cached allocation records for the current payment; see the GLPaymentDSExistingRecords
    ''' property.
    ''' </summary>
    Private _gLPaymentDSExistingRecords As DevExpress.Xpo.XPCollection(Of GeneralLedgerPayment)

    ''' <summary>
    ''' Only stores the view. Init is not run and _view stays unset, so members that go through
    ''' _view need the other constructor.
    ''' </summary>
    Public Sub New(ByVal view As IPaymentView_Base)
        _viewBase = view
    End Sub

    Public Sub New(ByVal view As IPaymentView)
        _view = view

        ' Payment ID and GUID are captured from the view before Init, so a view opened on an
        ' existing payment starts with its key; otherwise a default GUID is used.
        _paymentID = view.PaymentID
        If IsNothing(_view.Payment) Then
            _paymentGUID = New Guid()
        Else
            _paymentGUID = _view.Payment.GLGUID
        End If

        Init()
    End Sub
    ''' <summary>
    ''' Fills the view's payment-type and location lists, then asks the view to load its user list,
    ''' in that order.
    ''' </summary>
    Private Sub Init()
        GetPaymentTypes()
        GetLocations()
        _view.SetUserList()

    End Sub
    Private Sub GetLocations()
        ' Only locations with both LocationInactive and System equal to 0 are offered, sorted by
        ' location name.
        Dim locationList = New XPCollection(Of Locations)(uow, DevExpress.Data.Filtering.CriteriaOperator.And(Locations.Fields.LocationInactive = 0, Locations.Fields.System = 0), New SortProperty(Locations.Fields.Location, DevExpress.Xpo.DB.SortingDirection.Ascending))
        _view.LocationList = locationList
    End Sub
    Private Sub GetPaymentTypes()
        ' No filter criteria, so every payment type is listed, sorted by PaymentType.
        _paymentTypesList = New XPCollection(Of PaymentTypes)(uow, Nothing, New SortProperty(PaymentTypes.Fields.PaymentType, DevExpress.Xpo.DB.SortingDirection.Ascending))
        _view.PaymentTypesList = _paymentTypesList
    End Sub
    ''' <summary>
    ''' PaymentGUID is assigned first because GetRefundList reads the field. When no ledger row has
    ''' that key, the view receives Nothing, the invoice list is not loaded, and GetRefundAmount
    ''' returns 0.
    ''' </summary>
    Public Sub GetPayment(ByVal lPaymentGUID As Guid)
        PaymentGUID = lPaymentGUID
        PaymentRow = uow.GetObjectByKey(Of GeneralLedger)(PaymentGUID)
        _view.Payment = PaymentRow

        If Not (IsNothing(PaymentRow)) Then

            GetInvoicesToBePaidDataset(PaymentGUID)
        End If
        _view.RefundAmount = GetRefundAmount()
        _view.RefundList = GetRefundList()
    End Sub
    Private Function GetRefundList() As XPDataView
        ' Refunds are ledger rows with GLTransactionTypeID 3 that an allocation record links to
        ' this payment through GLPaymentForGLGUID; rows with InvoiceStatus 5 or more are left out.
        ' The allocation's AmountPaid is returned under the alias GLAmount.
        Dim results As SelectedData = uow.ExecuteQuery(String.Format("SELECT dbo.GeneralLedger.GLGUID, dbo.GeneralLedger.GLID, dbo.GeneralLedgerPayment.AmountPaid AS GLAmount FROM dbo.GeneralLedger INNER JOIN dbo.GeneralLedgerPayment ON dbo.GeneralLedger.GLGUID = dbo.GeneralLedgerPayment.GLPaymentForGLGUID WHERE (dbo.GeneralLedger.GLTransactionTypeID = 3) AND (dbo.GeneralLedgerPayment.GLGUID = '{0}') AND GeneralLedger.InvoiceStatus < 5", _paymentGUID.ToString))

        ' The three property names must match the query's column aliases in order, because
        ' LoadData maps result columns by position.
        Dim refundList As New XPDataView(uow.Dictionary, uow.GetClassInfo(Of GeneralLedger), {"GLGUID", "GLID", "GLAmount"})
        refundList.LoadData(results)
        Return refundList
    End Function
    Private Function GetRefundAmount() As Decimal
        If IsNothing(_view.Payment) Then
            Return New Decimal
        Else
            ' Sums the allocation amounts of the same refund links that GetRefundList lists. When
            ' no row matches, ExecuteScalar gives Nothing, which converts to 0.
            Dim result As Decimal = uow.ExecuteScalar(String.Format("SELECT SUM(dbo.GeneralLedgerPayment.AmountPaid) AS RefundAmount FROM dbo.GeneralLedger INNER JOIN dbo.GeneralLedgerPayment ON dbo.GeneralLedger.GLGUID = dbo.GeneralLedgerPayment.GLPaymentForGLGUID GROUP BY dbo.GeneralLedger.GLTransactionTypeID, dbo.GeneralLedgerPayment.GLGUID, GeneralLedger.InvoiceStatus HAVING(dbo.GeneralLedger.GLTransactionTypeID = 3) AND (dbo.GeneralLedgerPayment.GLGUID = '{0}')  AND GeneralLedger.InvoiceStatus < 5", _view.Payment.GLGUID.ToString()))
            Return result

        End If
    End Function
    Private Sub GetInvoicesToBePaidDataset(ByVal paymentGUID As Guid)

        ' Only allocations whose target ledger row has GLTransactionTypeID 2 (the type the
        ' outstanding-invoice query selects) are loaded; refund links are excluded.
        Dim paymentDetail As New DevExpress.Xpo.XPCollection(Of GeneralLedgerPayment)(uow, (GeneralLedgerPayment.Fields.GLGUID = paymentGUID) And (GeneralLedgerPayment.Fields.GLPaymentForGLGUID.GLTransactionTypeID = 2))
        Dim gl As DevExpress.Xpo.XPCollection(Of GeneralLedger)
        For Each paymentRecord As GeneralLedgerPayment In paymentDetail
            gl = Nothing

            If Not (IsNothing(paymentRecord.GLPaymentForGLGUID)) Then
                'check if GLGUID invoices exist
                gl = New DevExpress.Xpo.XPCollection(Of GeneralLedger)(uow, GeneralLedger.Fields.GLGUID = paymentRecord.GLPaymentForGLGUID)
                ' An allocation that points at a GUID with no ledger row has its reference
                ' cleared, and the collection is saved into the unit of work; the change reaches
                ' the database at the next CommitChanges.
                If gl.Count = 0 Then
                    'no invoices for GLGUID. Clear reference.
                    paymentRecord.GLPaymentForGLGUID = Nothing
                    uow.Save(paymentDetail)
                Else


                    ' Payment-side amounts come from the allocation record, while the invoice
                    ' totals, dates and IDs come from the invoice row found above.
                    Dim row As DataRow = Me.InvoicesToBePaidFromPayment.Tables(0).NewRow
                    row.Item("InvoiceGUID") = paymentRecord.GLPaymentForGLGUID.GLGUID
                    row.Item("PaidAmount") = paymentRecord.AmountPaid
                    row.Item("PaidGSTAmount") = paymentRecord.GeneralLedgerPaymentGST
                    row.Item("ClientGUID") = _view.ClientGUID
                    row.Item("InvoiceDate") = gl(0).GLTransactionDateTime
                    row.Item("InvoicePractitionerID") = gl(0).GLPractitionerID
                    row.Item("LocationID") = gl(0).GLLocationID
                    row.Item("InvoiceID") = gl(0).GLID
                    row.Item("InvoiceAmount") = gl(0).InvoiceGrandTotal
                    row.Item("InvoiceGSTAmount") = gl(0).InvoiceGSTTotal
                    row.Item("AmountPaid") = gl(0).InvoiceTotalPaid
                    row.Item("OutstandingBalance") = gl(0).InvoiceBalanceOwing
                    row.Item("GLTransactionTypeID") = gl(0).GLTransactionTypeID
                    ' Rows are appended to the cached dataset; nothing clears earlier rows first.
                    Me.InvoicesToBePaidFromPayment.Tables(0).Rows.Add(row)
                End If
            End If
        Next

        ' AcceptChanges marks the loaded rows as Unchanged, so later edits in the view are the
        ' only pending changes.
        InvoicesToBePaidFromPayment.AcceptChanges()
        _view.InvoicesToBePaid = InvoicesToBePaidFromPayment
    End Sub
    ''' <summary>
    ''' Linear scan of the view's invoices-to-be-paid table by InvoiceGUID. For example, adding an
    ''' invoice already listed returns True on the first matching row.
    ''' </summary>
    Public Function InvoiceAlreadyAdded(ByVal row As DataRow) As Boolean
        For Each existingRow As DataRow In _view.InvoicesToBePaid.Tables(0).Rows
            If CType(existingRow.Item("InvoiceGUID"), Guid) = CType(row.Item("InvoiceGUID"), Guid) Then
                Return True
            End If
        Next
        Return False
    End Function
    Public Sub GetClientOutstandingInvoices(ClientGUID As Guid)
        ' Client name logic: if invoice items reference more than one distinct client, no client
        ' is joined and ClientName becomes 'Multiple Clients'. If exactly one item references a
        ' client, that client is used. Otherwise the invoice's own ClientGUID is used; two items
        ' naming the same client make the non-distinct count 2, so this branch is taken. Worked
        ' balance: GLAmount 100 with payments of 30 and 20 gives AmountPaid 50 and
        ' OutstandingBalance 50, so the invoice is listed; with payments totalling 100 it is
        ' filtered out.
        Dim cmdText As String = "SELECT
	gl.GLGUID AS InvoiceGUID, gl.ClientGUID, gl.GLTransactionDateTime AS InvoiceDate, gl.GLPractitionerID AS InvoicePractitionerID, gl.GLLocationID AS LocationID, gl.GLID AS InvoiceID, 
	gl.GLAmount AS InvoiceAmount, (SELECT SUM(COALESCE(i2.ItemGSTAmount, 0) * COALESCE(i2.ItemQuantity, 0)) FROM InvoicesItems i2 WHERE i2.GLGUID = gl.GLGUID) AS InvoiceGSTAmount,
	ISNULL((SELECT SUM(glp2.AmountPaid) FROM GeneralLedgerPayment glp2 where glp2.GLPaymentForGLGUID = gl.GLGUID), 0) AS AmountPaid,
	gl.GLAmount - ISNULL((SELECT SUM(glp2.AmountPaid) FROM GeneralLedgerPayment glp2 where glp2.GLPaymentForGLGUID = gl.GLGUID), 0) AS OutstandingBalance,
	gl.GLTransactionTypeID, 0.00 AS [Allocated], gl.InvoiceStatus,
	ISNULL(c.LastName + ', ' + c.FirstName, 'Multiple Clients') AS ClientName, c.MedicareNo, c.FriendlyClientID AS ClientID, c.SLK, c.DVANumber, c.NDISNumber
FROM
	GeneralLedger gl
	LEFT OUTER JOIN Client c ON c.ClientGUID = 
	CASE
		WHEN
			(SELECT COUNT(DISTINCT i1.InvoiceItemReferencedClientGUID) FROM InvoicesItems i1
			WHERE i1.GLGUID = gl.GLGUID AND i1.InvoiceItemReferencedClientGUID IS NOT NULL AND i1.InvoiceItemReferencedClientGUID <> '00000000-0000-0000-0000-000000000000') > 1
		THEN 
		    NULL
		WHEN
			(SELECT COUNT(i1.InvoiceItemReferencedClientGUID) FROM InvoicesItems i1
			WHERE i1.GLGUID = gl.GLGUID AND i1.InvoiceItemReferencedClientGUID IS NOT NULL AND i1.InvoiceItemReferencedClientGUID <> '00000000-0000-0000-0000-000000000000') = 1
		THEN 
			(SELECT i1.InvoiceItemReferencedClientGUID FROM InvoicesItems i1
			WHERE i1.GLGUID = gl.GLGUID AND i1.InvoiceItemReferencedClientGUID IS NOT NULL AND i1.InvoiceItemReferencedClientGUID <> '00000000-0000-0000-0000-000000000000')
	ELSE
	    gl.ClientGUID
	END
WHERE
	gl.ClientGUID = '{0}' AND
	gl.GLTransactionTypeID = 2 AND gl.InvoiceStatus < 5 AND
	(gl.GLAmount - ISNULL((SELECT SUM(glp2.AmountPaid) FROM GeneralLedgerPayment glp2 where glp2.GLPaymentForGLGUID = gl.GLGUID), 0) > 0)
"
        ' The command and its connection come from Config; the connection is opened and closed
        ' here around one reader.
        Dim theCmd As IDbCommand = Config.getDBCommand
        Dim rs As IDataReader
        Dim ds As New DataSet


        cmdText = String.Format(cmdText, ClientGUID.ToString)
        With theCmd
            .CommandText = cmdText
            .Connection.Open()
            rs = .ExecuteReader

            _clientOutstandingInvoices = Nothing
            Dim row As DataRow
            Dim itemArray() As Object
            While rs.Read

                ' The table schema is built from the reader's schema on the first row only, so
                ' column order matches the SELECT list; AddInvoice relies on that order.
                If _clientOutstandingInvoices Is Nothing Then
                    _clientOutstandingInvoices = New DataTable()
                    Dim sct As DataTable = rs.GetSchemaTable()

                    For Each drow As DataRow In sct.Rows
                        _clientOutstandingInvoices.Columns.Add(drow("ColumnName").ToString, System.Type.GetType(drow("DataType").ToString))
                    Next
                    ' Selected is added after all query columns and defaults to False for use as a
                    ' pick box in the view.
                    _clientOutstandingInvoices.Columns.Add(New DataColumn("Selected", System.Type.GetType("System.Boolean")))
                    _clientOutstandingInvoices.Columns.Item("Selected").DefaultValue = False
                End If

                row = _clientOutstandingInvoices.NewRow()
                ' The array has one more slot than the reader returns; the trailing Nothing for
                ' Selected leaves that column at its default False when ItemArray is assigned.
                ReDim itemArray(_clientOutstandingInvoices.Columns.Count - 1)
                rs.GetValues(itemArray)
                row.ItemArray = itemArray

                _clientOutstandingInvoices.Rows.Add(row)

            End While
            .Connection.Close()
        End With
        ds.Tables.Clear()
        ' With no rows the view receives Nothing rather than an empty dataset, so the view has to
        ' handle a missing table.
        If Not IsNothing(_clientOutstandingInvoices) Then
            ds.Tables.Add(_clientOutstandingInvoices)
            _view.ClientOutstandingInvoices = ds
        Else
            _view.ClientOutstandingInvoices = Nothing
        End If
    End Sub
    Private Sub GetPreferredPaymentType()
        Dim sqlstatement As String
        Dim result As Object
        Dim clientGUID As Guid
        ' Reads the client's stored preferred payment type; a missing client row gives Nothing and
        ' falls back to a default GUID.
        sqlstatement = "SELECT [PreferredPaymentTypeGUID] FROM [Client] WHERE [ClientGUID] = '{0}'"
        clientGUID = _view.ClientGUID
        sqlstatement = String.Format(sqlstatement, clientGUID.ToString)

        result = uow.ExecuteScalar(sqlstatement)
        If IsNothing(result) Then
            PreferredPaymentTypeGUID = New Guid
        Else
            PreferredPaymentTypeGUID = CType(result, Guid)
        End If
    End Sub
    ''' <summary>
    ''' Soft delete: the payment row is marked Deleted rather than removed.
    ''' DeleteGeneralLedgerPaymentRecord commits the shared unit of work, which also saves the
    ''' status change, and SavePayment commits the cleared GLAutoGeneratedPaymentGUID and refreshes
    ''' _paymentGUID.
    ''' </summary>
    Public Sub DeletePayment()
        If Not IsNothing(PaymentRow) Then
            Dim GLGUID = PaymentRow.GLGUID
            PaymentRow.InvoiceStatus = InvoiceStatus.Deleted
            DeleteGeneralLedgerPaymentRecord(GLGUID)
            DeleteGLAutoGeneratedPaymentGUID(GLGUID)
            SavePayment()
        End If
    End Sub
    Private Sub DeleteGeneralLedgerPaymentRecord(ByVal PaymentGuid As Guid)
        Dim collGLP As DevExpress.Xpo.XPCollection(Of GeneralLedgerPayment)
        ' Selects every allocation record owned by the payment, including refund links.
        collGLP = New DevExpress.Xpo.XPCollection(Of GeneralLedgerPayment)(uow, GeneralLedgerPayment.Fields.GLGUID = PaymentGuid)
        DeleteGeneralLedgerPaymentRecordExtracted(uow, collGLP)
    End Sub

    Private Sub DeleteGeneralLedgerPaymentRecord(ByVal PaymentGUID As Guid, ByVal InvoiceGUID As Guid)
        Dim collGLP As DevExpress.Xpo.XPCollection(Of GeneralLedgerPayment)

        ' Narrows to the single payment-to-invoice link used by RemoveInvoice.
        collGLP = New DevExpress.Xpo.XPCollection(Of GeneralLedgerPayment)(uow, (GeneralLedgerPayment.Fields.GLGUID = PaymentGUID) And _
                                                                           GeneralLedgerPayment.Fields.GLPaymentForGLGUID = InvoiceGUID)
        DeleteGeneralLedgerPaymentRecordExtracted(uow, collGLP)

    End Sub

    ''' <summary>
    ''' Deletes walk from the last index down so earlier indices stay valid if the collection drops
    ''' deleted items. The commit persists every pending change in the given unit of work, not just
    ''' these deletions.
    ''' </summary>
    Private Shared Sub DeleteGeneralLedgerPaymentRecordExtracted(ByVal tmpUOW As UOWBPA, ByVal collGLP As DevExpress.Xpo.XPCollection(Of GeneralLedgerPayment))
        For i = collGLP.Count - 1 To 0 Step -1
            collGLP(i).Delete()
        Next

        tmpUOW.CommitChanges()
    End Sub

    Private Sub DeleteGLAutoGeneratedPaymentGUID(ByVal payGUID As Guid)
        Dim collGL As DevExpress.Xpo.XPCollection(Of GeneralLedger)

        collGL = New DevExpress.Xpo.XPCollection(Of GeneralLedger)(uow, GeneralLedger.Fields.GLAutoGeneratedPaymentGUID = payGUID)
        ' The reference is cleared only when exactly one ledger row carries this payment GUID;
        ' with zero or several rows nothing changes, though Update still commits.
        If collGL.Count = 1 Then
            collGL(0).GLAutoGeneratedPaymentGUID = Nothing
        End If

        Update()
    End Sub
    ''' <summary>
    ''' Returns -1 when no ID could be obtained and leaves the view untouched. Otherwise the counter
    ''' is advanced past the new ID; for example, next ID 57 gives the payment GLID 57 and stores
    ''' 58. The new row exists only in the unit of work until SavePayment commits it.
    ''' </summary>
    Public Function CreateNewPayment() As Integer

        _paymentID = GetNextID(TransactionType.Payment)
        If _paymentID = -1 Then
            Return -1
        End If
        IncrementNextGLID(TransactionType.Payment, _paymentID)
        GetPreferredPaymentType()
        PaymentRow = New GeneralLedger(uow)
        With PaymentRow
            .Client = uow.GetObjectByKey(Of Client)(_view.ClientGUID)
            .GLEntryCreatedBy = _view.CurrentUser.UserID
            .GLTransactionDateTime = DateTime.Now()
            .GLAmount = 0
            ' A payment type is set only when the client has a preferred one recorded; otherwise
            ' the row keeps its default type.
            If Not (PreferredPaymentTypeGUID = Nothing) Then
                .GLPaymentTypeGUID = PreferredPaymentTypeGUID
            End If
            .GLID = _paymentID
            .GLPaymentBanked = False
            .GLLocationID = _view.LocationID
            ' The practitioner is copied from the client loaded on the previous line, so the
            ' client lookup must come first.
            .GLPractitionerID = .Client.ClientPractitionerID
            .GLTransactionTypeID = TransactionType.Payment
        End With
        _view.Payment = PaymentRow
        Return _paymentID
    End Function
    ''' <summary>
    ''' Stores ID + 1 as the next number. The location key is the view's LocationID in the
    ''' per-location case and -1 for the shared counter.
    ''' </summary>
    Public Sub IncrementNextGLID(ByVal TType As TransactionType, ByVal ID As Integer)


        Const USE_ONE_GL_ID = 0
        Const USE_ID_PER_LOCATION As Integer = 1
        Dim updater As New GeneralLedgerNextIDUpdater
        Select Case _invoiceNumberingPerLocation
            Case USE_ID_PER_LOCATION
                updater.ProcessNewID(TType, _view.LocationID, ID + 1)
            Case USE_ONE_GL_ID
                updater.ProcessNewID(TType, -1, ID + 1)
        End Select

    End Sub
    Public Property PaymentRow() As GeneralLedger
        Get
            Return _paymentRow
        End Get
        Set(ByVal Value As GeneralLedger)
            _paymentRow = Value
        End Set
    End Property
    Public Sub SavePayment()
        ' Commits every pending change in the shared unit of work; the GUID is refreshed
        ' afterwards so a newly created payment's key is available to later queries.
        Update()
        If Not IsNothing(PaymentRow) Then
            _paymentGUID = PaymentRow.GLGUID
        End If
    End Sub
    Private Sub Update()
        uow.CommitChanges()
    End Sub
    Public Property PreferredPaymentTypeGUID() As Guid
        Get
            Return _preferredPaymentTypeGUID
        End Get
        Set(ByVal Value As Guid)
            _preferredPaymentTypeGUID = Value
        End Set
    End Property

    Public Property PaymentGUID() As Guid
        Get
            Return _paymentGUID
        End Get
        Set(ByVal Value As Guid)
            _paymentGUID = Value
        End Set
    End Property
    Public ReadOnly Property InvoiceNumberingPerLocation() As Boolean
        Get
            ' Unlike the field initialiser, this re-reads the setting on each access and also
            ' overwrites the cached field used by the numbering methods.
            _invoiceNumberingPerLocation = Config.GetInvoiceNumberingPerLocation
            Return _invoiceNumberingPerLocation
        End Get
    End Property

    Public Property uow() As UOWBPA
        Get
            If IsNothing(_uow) Then
                ' Created on first use from the default XPO data layer; every presenter member
                ' that uses uow shares this one instance unless it is replaced through the setter.
                _uow = New UOWBPA(XpoDefault.DataLayer)
            End If
            Return _uow
        End Get


        Set(ByVal Value As UOWBPA)
            _uow = Value
        End Set
    End Property


    ''' <summary>
    ''' Any exception while reading the counter is shown to the user and turned into -1, which
    ''' CreateNewPayment and CreateNewRefund treat as failure.
    ''' </summary>
    Public Function GetNextID(ByVal TType As TransactionType) As Integer
        Const USE_ONE_GL_ID = 0
        Const USE_ID_PER_LOCATION As Integer = 1

        Dim payID As Integer
        Try
            Select Case _invoiceNumberingPerLocation
                Case USE_ID_PER_LOCATION
                    payID = PaymentHelper.GetNextTransactionID(TType, _view.LocationID)
                Case USE_ONE_GL_ID
                    payID = PaymentHelper.GetNextTransactionID(TType, -1)
            End Select
        Catch ex As Exception
            DevExpress.XtraEditors.XtraMessageBox.Show(ex.Message, "GetPaymentID")
            payID = -1

        End Try
        Return payID


    End Function


    Public Property InvoicesToBePaidFromPayment() As DataSet
        Get
            ' First access builds the empty table, so callers never see Nothing here.
            If _invoicesToBePaidFromPayment Is Nothing Then
                GetNewInvoicesToBePaidDataSet()
            End If
            Return _invoicesToBePaidFromPayment
        End Get
        Set(ByVal value As DataSet)
            _invoicesToBePaidFromPayment = value
        End Set
    End Property
    Public Property GLPaymentDSExistingRecords() As DevExpress.Xpo.XPCollection(Of GeneralLedgerPayment)
        Get
            If IsNothing(_gLPaymentDSExistingRecords) Then
                ' Filters on _view.Payment.GLGUID at first access and then stays cached, so the
                ' view must already hold the payment. Only links to ledger rows with
                ' GLTransactionTypeID 2 are included, so SavePaymentDetail never touches refund
                ' links.
                _gLPaymentDSExistingRecords = New DevExpress.Xpo.XPCollection(Of GeneralLedgerPayment)(uow, (GeneralLedgerPayment.Fields.GLGUID = _view.Payment.GLGUID) And (GeneralLedgerPayment.Fields.GLPaymentForGLGUID.GLTransactionTypeID = 2))

            End If
            Return _gLPaymentDSExistingRecords
        End Get
        Set(ByVal value As DevExpress.Xpo.XPCollection(Of GeneralLedgerPayment))
            _gLPaymentDSExistingRecords = value
        End Set
    End Property
    Private Sub GetNewInvoicesToBePaidDataSet()
        ' Column order matters: the first twelve columns line up by position with the
        ' outstanding-invoice query, which AddInvoice copies by index.
        Dim dt As New System.Data.DataTable
        With dt.Columns
            .Add(New DataColumn("InvoiceGUID", System.Type.GetType("System.Guid")))
            .Add(New DataColumn("ClientGUID", System.Type.GetType("System.Guid")))
            .Add(New DataColumn("InvoiceDate", System.Type.GetType("System.DateTime")))
            .Add(New DataColumn("InvoicePractitionerID", System.Type.GetType("System.Int32")))
            .Add(New DataColumn("LocationID", System.Type.GetType("System.Int32")))
            .Add(New DataColumn("InvoiceID", System.Type.GetType("System.Int32")))
            .Add(New DataColumn("InvoiceAmount", System.Type.GetType("System.Decimal")))
            .Add(New DataColumn("InvoiceGSTAmount", System.Type.GetType("System.Decimal")))
            .Add(New DataColumn("AmountPaid", System.Type.GetType("System.Decimal")))
            .Add(New DataColumn("OutstandingBalance", System.Type.GetType("System.Decimal")))
            .Add(New DataColumn("GLTransactionTypeID", System.Type.GetType("System.Int32")))
            .Add(New DataColumn("Allocated", System.Type.GetType("System.Decimal")))
            .Add(New DataColumn("PaidAmount", System.Type.GetType("System.Decimal")))
            .Add(New DataColumn("PaidGSTAmount", System.Type.GetType("System.Decimal")))
            .Add(New DataColumn("Selected", System.Type.GetType("System.Boolean")))
            ' PaidAmount and Allocated start at 0 and Selected at False, so new rows are usable
            ' without every field filled.
            .Item("PaidAmount").DefaultValue = 0
            .Item("Allocated").DefaultValue = 0
            .Item("Selected").DefaultValue = False
        End With
        _invoicesToBePaidFromPayment = New System.Data.DataSet
        _invoicesToBePaidFromPayment.Tables.Add(dt)
    End Sub
    Public Sub GetInvoicesToBePaidList()
        _view.InvoicesToBePaid = InvoicesToBePaidFromPayment

    End Sub
    Public Function AddInvoice(ByVal OutstandingInvoiceRow As DataRow) As DataRow
        Dim row As DataRow = _view.InvoicesToBePaid.Tables(0).NewRow
        ' Copies by index up to Count - 8. With the query's 19 columns plus Selected, Count is 20,
        ' so indices 0 to 12 are copied; 0 to 11 match by name, and index 12 (InvoiceStatus) lands
        ' in PaidAmount, which the next line overwrites.
        For i = 0 To _view.ClientOutstandingInvoices().Tables(0).Columns.Count - 8
            row.Item(i) = OutstandingInvoiceRow.Item(i)
        Next
        ' The amount to pay is taken from what the user allocated in the outstanding-invoice grid.
        row.Item("PaidAmount") = row.Item("Allocated")
        _view.InvoicesToBePaid.Tables(0).Rows.Add(row)
        Return row
    End Function
    Public Function CheckIfExportedToXero(ByVal glGuid As Guid) As Boolean
        Dim tmpPaymentsXeroUow As New UOWBPA(XpoDefault.DataLayer)
        ' Uses a separate unit of work and finds the one allocation linking the current payment to
        ' the given invoice. Returns True only when that record's external invoice GUID is set and
        ' non-empty.
        Dim tmpGLP = tmpPaymentsXeroUow.FindObject(Of GeneralLedgerPayment)((GeneralLedgerPayment.Fields.GLGUID = _view.Payment.GLGUID) And (GeneralLedgerPayment.Fields.GLPaymentForGLGUID = glGuid))
        If tmpGLP.XeroInvoiceGUID = Nothing OrElse tmpGLP.XeroInvoiceGUID = Guid.Empty Then
            Return False
        Else
            Return True
        End If
    End Function
    Public Function CheckIfPaymentFromTyroHP() As Boolean
        ' Returns True only when the payment's type GUID equals this fixed GUID.
        If _view.Payment.GLPaymentTypeGUID = New Guid("11111111-1111-1111-1111-111111111112") Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Function CheckIfExportedToMYOB() As Boolean
        ' Returns True only when the payment's own external GUID field is set and non-empty.
        If _view.Payment.MYOBGUID = Nothing OrElse _view.Payment.MYOBGUID = Guid.Empty Then
            Return False
        Else
            Return True
        End If
    End Function
    Public Sub RemoveInvoice(ByVal invoiceGuid As Guid)
        ' Deleting the link commits the shared unit of work first, so the invoice reloaded below
        ' in a separate unit of work already reflects the removal when its balance and status are
        ' read.
        DeleteGeneralLedgerPaymentRecord(_view.Payment.GLGUID, invoiceGuid)
        Dim tmpInvoiceUOW As New UOWBPA(XpoDefault.DataLayer)
        Dim tmpInvoice = tmpInvoiceUOW.GetObjectByKey(Of GeneralLedger)(invoiceGuid)

        ' The removal is recorded on both sides: on the payment's history (a pending change in the
        ' shared unit of work) and on the invoice through the paired formatter call. The amount
        ' shown is the invoice's total paid, formatted as currency.
        _view.Payment.GLHistory = TransactionHistoryFormatter.TransactionAddedRemovedFromExisting(_view.Payment.GLHistory, _view.CurrentUser.UserFirstLastName, "Invoice", "Removed", tmpInvoice.GLID.ToString, String.Format("{0:c}", tmpInvoice.InvoiceTotalPaid))
        TransactionHistoryFormatter.TransactionAddedRemovedFromExisting_UpdateOpposite(invoiceGuid, _view.CurrentUser.UserFirstLastName, "Payment", "Removed", _view.Payment.GLID, String.Format("{0:c}", tmpInvoice.InvoiceTotalPaid))

        ' Any remaining balance above 0 reverts the invoice to Unpaid; zero or less marks it Paid.
        If tmpInvoice.InvoiceBalanceOwing > 0 Then
            tmpInvoice.InvoiceStatus = InvoiceStatus.Unpaid
        Else
            tmpInvoice.InvoiceStatus = InvoiceStatus.Paid
        End If
        tmpInvoiceUOW.CommitChanges()

    End Sub
    ''' <summary>
    ''' Runs in three passes: sync existing allocation records with the dataset, add records for new
    ''' rows, commit, then recompute each listed invoice's status.
    ''' </summary>
    Public Sub SavePaymentDetail(ByVal invoicesToBePaid As DataSet)
        'update existing child records in GLP

        For paymentItem = GLPaymentDSExistingRecords.Count - 1 To 0 Step -1
            ' Existing records are updated with the row's PaidAmount and GST, with a null GST
            ' treated as 0. A record whose invoice no longer appears in the dataset is deleted.
            ' The loop runs backwards so deletions do not shift the indices still to visit.
            If Not (IsNothing(GLPaymentDSExistingRecords(paymentItem).GLPaymentForGLGUID)) Then
                Dim foundExistingInDS As Boolean = False
                For Each row As DataRow In invoicesToBePaid.Tables(0).Rows
                    Dim currentGuid As Guid = GLPaymentDSExistingRecords(paymentItem).GLPaymentForGLGUID.GLGUID
                    If currentGuid.Equals(CType(row.Item("InvoiceGUID"), Guid)) Then
                        GLPaymentDSExistingRecords(paymentItem).AmountPaid = CType(row.Item("PaidAmount"), Decimal)
                        GLPaymentDSExistingRecords(paymentItem).GeneralLedgerPaymentGST = CType(If(IsDBNull(row.Item("PaidGSTAmount")), 0, row.Item("PaidGSTAmount")), Decimal)
                        foundExistingInDS = True
                        Exit For
                    End If
                Next
                If Not (foundExistingInDS) Then
                    'record has been removed from the dataset so also remove from GLP
                    GLPaymentDSExistingRecords(paymentItem).Delete()
                End If
            End If
        Next
        'if it is not an Invoice GUID then don't save to the GLPayment table EG INFORMATION RECORD IN GL
        For Each row As DataRow In invoicesToBePaid.Tables(0).Rows
            If Not (IsNothing(row.Item("InvoiceGUID"))) Then
                Dim existinggLPDetail As Boolean = False
                ' A dataset row gets a new allocation record only when no existing record already
                ' points at its invoice, so one invoice gets at most one link from this pass.
                For Each pDetail As GeneralLedgerPayment In GLPaymentDSExistingRecords
                    If Not (IsNothing(pDetail.GLPaymentForGLGUID)) Then
                        Dim foundGuid As Guid = CType(row.Item("InvoiceGUID"), Guid)
                        If foundGuid.Equals(pDetail.GLPaymentForGLGUID.GLGUID) Then
                            'yes there is existing record in GLP for GL
                            existinggLPDetail = True
                            Exit For
                        End If
                    End If
                Next
                If existinggLPDetail = False Then
                    'no record
                    'create new record in GLP
                    Dim paymentDetail = New GeneralLedgerPayment(uow)
                    With paymentDetail
                        .GLGUID = _view.Payment
                        .GLPaymentForGLGUID = uow.GetObjectByKey(Of GeneralLedger)(CType(row.Item("InvoiceGUID"), Guid))
                        .AmountPaid = CType(row.Item("PaidAmount"), Decimal)
                        If IsDBNull(row.Item("PaidGSTAmount")) Then
                            .GeneralLedgerPaymentGST = 0.0
                        Else
                            .GeneralLedgerPaymentGST = CType(row.Item("PaidGSTAmount"), Decimal)
                        End If

                    End With
                    ' Adding the new record to the cached collection keeps later matches in this
                    ' loop aware of it.
                    GLPaymentDSExistingRecords.Add(paymentDetail)

                End If
            End If
        Next

        ' One commit saves all updates, deletions and new links together before statuses are
        ' recomputed.
        uow.CommitChanges()

        For Each row As DataRow In invoicesToBePaid.Tables(0).Rows
            If Not (IsNothing(row.Item("InvoiceGUID"))) Then
                ' Each invoice is reloaded in its own fresh unit of work after the commit, so its
                ' balance owing is read after the new allocations are saved; the balance decides
                ' Unpaid versus Paid.
                Dim tmpUOW As New UOWBPA(XpoDefault.DataLayer)
                Dim invoice As GeneralLedger = tmpUOW.GetObjectByKey(Of GeneralLedger)(CType(row.Item("InvoiceGUID"), Guid))
                If invoice.InvoiceBalanceOwing > 0 Then
                    invoice.InvoiceStatus = InvoiceStatus.Unpaid
                Else
                    invoice.InvoiceStatus = InvoiceStatus.Paid
                End If

                tmpUOW.CommitChanges()
            End If
        Next

    End Sub
    ''' <summary>
    ''' Returns -1 without changes when no refund ID is available. The refund row comes from the
    ''' caller's PaymentDetails and is filled and committed first. Then the current payment's
    ''' history is updated, and finally an allocation record links the payment (GLGUID) to the
    ''' refund (GLPaymentForGLGUID) with GST 0. That link is what GetRefundList and GetRefundAmount
    ''' read. PaymentRow must be set, since its GLID appears in both history messages.
    ''' </summary>
    Public Function CreateNewRefund(ByVal refundDetails As PaymentDetails) As Integer
        Dim refundID As Integer
        refundID = GetNextID(TransactionType.Refund)
        If refundID = -1 Then
            Return -1
        End If
        IncrementNextGLID(TransactionType.Refund, refundID)
        Dim refundGLRecord As GeneralLedger = refundDetails.GLRecord
        With refundGLRecord
            .Client = uow.GetObjectByKey(Of Client)(_view.ClientGUID)
            .GLEntryCreatedBy = _view.CurrentUser.UserID
            .GLTransactionDateTime = refundDetails.GLRecord.GLTransactionDateTime
            .GLAmount = refundDetails.Amount
            .GLPaymentTypeGUID = refundDetails.Method
            .GLID = refundID
            .GLPaymentBanked = False
            .GLLocationID = refundDetails.LocationID
            .GLPractitionerID = refundDetails.PractitionerID
            .GLTransactionTypeID = TransactionType.Refund
            .GLHistory = TransactionHistoryFormatter.TransactionMessageAdded(.GLHistory, _view.CurrentUser.UserFirstLastName, "Refunded " & String.Format("{0:c}", refundDetails.Amount) & " from Payment " & PaymentRow.GLID.ToString).Trim
        End With
        uow.CommitChanges()
        PaymentRow.GLHistory = TransactionHistoryFormatter.TransactionMessageAdded(PaymentRow.GLHistory, _view.CurrentUser.UserFirstLastName, "Refund " & refundID.ToString & " Added " & String.Format("{0:c}", refundDetails.Amount)).Trim
        uow.CommitChanges()
        Dim paymentDetail = New GeneralLedgerPayment(uow)
        With paymentDetail
            .GLGUID = PaymentRow
            .GLPaymentForGLGUID = refundGLRecord
            .GeneralLedgerPaymentGST = 0.0
            .AmountPaid = refundDetails.Amount
        End With
        uow.CommitChanges()
        Return refundID
    End Function
    ''' <summary>
    ''' Hard delete: the ledger row is removed and committed, then the ID counter is rolled back if
    ''' this payment held the last issued number.
    ''' </summary>
    Public Sub DeletePaymentAndReset()
        If Not IsNothing(PaymentRow) Then
            Dim paymentID = PaymentRow.GLID
            PaymentRow.Delete()
            SavePayment()
            ResetNextIDNumberOnDeletion(TransactionType.Payment, paymentID)
        End If
    End Sub

    ''' <summary>
    ''' Rolls the counter back only when the deleted ID is the latest one issued: deleting 57 while
    ''' the next ID is 58 stores 57 for reuse, while a next ID of 60 leaves it unchanged. The lookup
    ''' reads the Payment counter whatever type is passed; the only caller here passes Payment.
    ''' </summary>
    Private Sub ResetNextIDNumberOnDeletion(ByVal TransactionType As TransactionType, ByVal ID As Integer)
        Const USE_ONE_GL_ID = 0
        Const USE_ID_PER_LOCATION As Integer = 1

        Dim nextID As Integer
        Select Case _invoiceNumberingPerLocation
            Case USE_ID_PER_LOCATION
                nextID = PaymentHelper.GetNextTransactionID(TransactionType.Payment, _view.LocationID)
            Case USE_ONE_GL_ID
                nextID = PaymentHelper.GetNextTransactionID(TransactionType.Payment, -1)
        End Select

        If nextID = ID + 1 Then
            Dim updater As New GeneralLedgerNextIDUpdater
            Select Case _invoiceNumberingPerLocation
                Case USE_ID_PER_LOCATION
                    updater.ProcessNewID(TransactionType, _view.LocationID, ID)
                Case USE_ONE_GL_ID
                    updater.ProcessNewID(TransactionType, -1, ID)
            End Select
        End If
    End Sub

End Class
