' Manages one client credit entry in the general ledger and the payment rows that apply it to that
' client's invoices. It talks to a credit screen through ICreditView, which supplies the client,
' location, user and amounts and receives datasets back. Persistence mostly goes through one XPO
' unit of work that the uow property creates lazily. The constructor loads locations; GetCredit
' loads a credit and builds the credited-invoice table; AddInvoice and RemoveInvoice edit that
' table; SaveCreditDetail writes it back to payment rows and recomputes invoice statuses. New
' credit and refund numbers come from GetNextID followed by IncrementNextGLID, using either shared
' numbering (location -1) or per-location numbering, depending on the licence configuration flag.
Imports System.ComponentModel
Imports DevExpress.Xpo
Imports vellaLix.Data
Imports DevExpress.Data.Filtering
Imports System.Data.SqlClient
Imports vellaLix.MPLicense
Imports DevExpress.XtraEditors

Public Class CreditPresenter

    ''' <summary>
    ''' Created on first access by the uow property. Every presenter read and write goes through it,
    ''' except the invoice status updates in RemoveInvoice and SaveCreditDetail, which use fresh
    ''' units.
    ''' </summary>
    Private _uow As UOWBPA
    Private _view As ICreditView
    ''' <summary>
    ''' Rebuilt by GetClientOutstandingInvoices from the query schema plus a trailing Selected
    ''' column. It is left as Nothing when the query returns no rows.
    ''' </summary>
    Private _clientOutstandingInvoices As DataTable
    Private _creditID As Integer
    Private _creditRow As GeneralLedger
    Private _preferredPaymentTypeGUID As Guid
    Private _CreditGUID As Guid
    ''' <summary>
    ''' Read once, when the presenter is constructed. The InvoiceNumberingPerLocation property reads
    ''' the setting again and refreshes this field.
    ''' </summary>
    Private _invoiceNumberingPerLocation As Boolean = MPLicense.Config.GetInvoiceNumberingPerLocation()
    ''' <summary>
    ''' Filled lazily by the InvoicesToBeCredited property. GetPaidForInvoicesDataset appends to it.
    ''' </summary>
    Private _invoicesToBeCredited As DataSet


#Region "Start up" '============================================================================================================

    ''' <summary>
    ''' The view must already expose a Credit object, because its GLGUID is read here before
    ''' anything else runs.
    ''' </summary>
    Public Sub New(view As ICreditView)
        _view = view
        _creditID = view.CreditID
        Me.CreditGUID = view.Credit.GLGUID
        Init()
    End Sub

    Private Sub Init()

        GetLocations()

    End Sub

#End Region 'start up=========================================================================================================

#Region "Locations"

    Private Sub GetLocations()
        ' Keeps only locations that are active and not system entries, sorted ascending by the
        ' Location field. The collection is bound to uow.
        Dim locationList As New XPCollection(Of Locations)(uow, CriteriaOperator.And(CriteriaOperator.Parse("LocationInactive = 0"), CriteriaOperator.Parse("System = 0")), New SortProperty(Locations.Fields.Location.PropertyName, DevExpress.Xpo.DB.SortingDirection.Ascending))

        _view.LocationList = locationList

    End Sub

#End Region

#Region "End of day processing"

    Public Sub GetCredit(CreditGUID As Guid)

        ' Returns Nothing when no ledger row has this key.
        CreditRow = uow.GetObjectByKey(Of GeneralLedger)(CreditGUID)

        ' The view is updated even with Nothing, so the screen can clear itself when the credit is
        ' not found.
        _view.Credit = CreditRow

        If Not IsNothing(CreditRow) Then

            GetPaidForInvoicesDataset(CreditGUID)

        End If

    End Sub

    ''' <summary>
    ''' Builds one credited-invoice row for each payment row of this credit whose linked invoice
    ''' still exists. Each row combines the paid amount and GST from the payment with the totals,
    ''' balance and identity of the invoice itself.
    ''' </summary>
    Private Sub GetPaidForInvoicesDataset(paymentGUID As Guid)

        Dim creditdetails As _
            New XPCollection(Of GeneralLedgerPayment)(uow, _
                                                      CriteriaOperator.[Parse]("GLGUID = ?", paymentGUID))

        Dim invoiceRows As XPCollection(Of GeneralLedger)

        For Each Row As GeneralLedgerPayment In creditdetails

            invoiceRows = Nothing

            ' Payment rows with no linked invoice add nothing to the table.
            If Not IsNothing(Row.GLPaymentForGLGUID) Then

                invoiceRows = new XPCollection(Of GeneralLedger)(uow, CriteriaOperator.Parse("GLGUID = ?", Row.GLPaymentForGLGUID))

                ' When no ledger row matches the linked invoice, the link is cleared and the
                ' collection is queued with uow.Save. It is only committed by a later commit on
                ' uow.
                If invoiceRows.Count = 0 Then

                    Row.GLPaymentForGLGUID = Nothing
                    uow.Save(creditdetails)

                Else

                    Dim newRow As DataRow = InvoicesToBeCredited.Tables(0).NewRow()

                    newRow("InvoiceGUID") = Row.GLPaymentForGLGUID.GLGUID
                    newRow("PaidAmount") = Row.AmountPaid
                    newRow("PaidGSTAmount") = Row.GeneralLedgerPaymentGST
                    newRow("ClientGUID") = _view.ClientGUID
                    newRow("InvoiceDate") = invoiceRows(0).GLTransactionDateTime
                    newRow("InvoicePractitionerID") = invoiceRows(0).GLPractitionerID
                    newRow("LocationID") = invoiceRows(0).GLLocationID
                    newRow("InvoiceID") = invoiceRows(0).GLID
                    newRow("InvoiceAmount") = invoiceRows(0).InvoiceGrandTotal
                    newRow("InvoiceGSTAmount") = invoiceRows(0).InvoiceGSTTotal
                    newRow("AmountPaid") = invoiceRows(0).InvoiceTotalPaid
                    newRow("OutstandingBalance") = invoiceRows(0).InvoiceBalanceOwing

                    InvoicesToBeCredited.Tables(0).Rows.Add(newRow)

                End If

            End If

        Next

        ' Marks the loaded rows as Unchanged, so that later edits from the screen stand out
        ' against this baseline.
        InvoicesToBeCredited.AcceptChanges()

        _view.InvoicesCredited = InvoicesToBeCredited

    End Sub

    ''' <summary>
    ''' Does a linear scan of the view's credited table, comparing InvoiceGUID values.
    ''' InvoicesCredited must already be set, by GetCredit or GetInvoicesToBeCreditedList.
    ''' </summary>
    Public Function InvoiceAlreadyAdded(row As DataRow) As Boolean

        For Each Payment As DataRow In _view.InvoicesCredited.Tables(0).Rows

            If CType(Payment("InvoiceGUID"), Guid) = CType(row("InvoiceGUID"), Guid) Then

                Return True

            End If

        Next

        Return False

    End Function

    Public Sub GetClientOutstandingInvoices(ClientGUID As Guid)

        ' The inner query groups each ledger row with its client and payments. It computes
        ' AmountPaid as the sum of the payments and OutstandingBalance as GLAmount minus that sum.
        ' It keeps transaction type 2 rows that still have a positive balance, or that have a
        ' positive amount and no payment. The outer query adds GST as the sum of item GST times
        ' quantity, filters to the client and excludes statuses 5 and 6. For example, an invoice
        ' of 100 with payments of 30 and 20 gives AmountPaid 50 and OutstandingBalance 50.
        Dim SQL As String =
            "SELECT     a.InvoiceGUID, a.ClientGUID, a.InvoiceDate, a.InvoicePractitionerID, a.LocationID, a.InvoiceID, a.InvoiceAmount, SUM(COALESCE (InvoicesItems.ItemGSTAmount, " _
            & "                       0) * COALESCE (InvoicesItems.ItemQuantity, 0)) AS InvoiceGSTAmount, a.AmountPaid, a.OutstandingBalance, a.InvoiceStatus, a.GLTransactionTypeID " _
            & "FROM         (SELECT     GeneralLedger.GLGUID AS InvoiceGUID, GeneralLedger.ClientGUID, GeneralLedger.GLTransactionDateTime AS InvoiceDate, " _
            & "                                               GeneralLedger.GLPractitionerID AS InvoicePractitionerID, GeneralLedger.GLLocationID AS LocationID, GeneralLedger.GLID AS InvoiceID, " _
            & "                                               GeneralLedger.GLAmount AS InvoiceAmount, SUM(COALESCE (GeneralLedgerPayment.AmountPaid, 0)) AS AmountPaid, " _
            & "                                               GeneralLedger.GLAmount - SUM(COALESCE (GeneralLedgerPayment.AmountPaid, 0)) AS OutstandingBalance, GeneralLedger.GLTransactionTypeID, GeneralLedger.InvoiceStatus, " _
            & "                                               Client.ClientEntryTypeID " _
            & "                        FROM          GeneralLedger INNER JOIN " _
            & "                                               Client ON GeneralLedger.ClientGUID = Client.ClientGUID LEFT OUTER JOIN " _
            & "                                               GeneralLedgerPayment ON GeneralLedger.GLGUID = GeneralLedgerPayment.GLPaymentForGLGUID " _
            & "                        GROUP BY GeneralLedger.GLGUID, GeneralLedger.ClientGUID, GeneralLedger.GLTransactionTypeID, GeneralLedger.GLAmount, " _
            & "                                               GeneralLedger.GLTransactionDateTime, GeneralLedger.InvoiceStatus, GeneralLedgerPayment.GLPaymentForGLGUID, " _
            & "                                               GeneralLedger.GLPractitionerID, GeneralLedger.GLLocationID, GeneralLedger.GLID, Client.ClientEntryTypeID " _
            & "                        HAVING      (GeneralLedger.GLTransactionTypeID = 2) AND (GeneralLedger.GLAmount - SUM(COALESCE (GeneralLedgerPayment.AmountPaid, 0)) > 0) OR " _
            & "                                               (GeneralLedger.GLTransactionTypeID = 2) AND (GeneralLedger.GLAmount > 0) AND (GeneralLedgerPayment.GLPaymentForGLGUID IS NULL)) " _
            & "                       AS a LEFT OUTER JOIN InvoicesItems ON a.InvoiceGUID = InvoicesItems.GLGUID " _
            & "WHERE (a.ClientGUID = '{0}') " _
          & " GROUP BY a.InvoiceGUID, a.ClientGUID, a.InvoiceDate, a.InvoicePractitionerID, a.LocationID, a.InvoiceID, a.InvoiceAmount, a.AmountPaid, a.OutstandingBalance, a.InvoiceStatus, a.GLTransactionTypeID " _
            & "HAVING (a.InvoiceStatus <> 5 AND a.InvoiceStatus <> 6)"

        Dim db As IDbCommand = MPLicense.Config.getDBCommand()
        Dim reader As IDataReader
        Dim ds As New DataSet()

        ' The client GUID is substituted into the quoted {0} placeholder as text.
        SQL = String.Format(SQL, ClientGUID.ToString)

        With db

            .CommandText = SQL
            ' The command and its connection come from the licence configuration. The connection
            ' is closed again after the read loop.
            .Connection.Open()

            reader = .ExecuteReader()

            ' Reset first, so a query that returns no rows leaves Nothing behind, not the previous
            ' client's table.
            _clientOutstandingInvoices = Nothing

            While (reader.Read())

                ' The schema is built on the first row from the reader's column names and types.
                ' Selected is appended last, and AddInvoice relies on that position.
                If _clientOutstandingInvoices Is Nothing Then

                    _clientOutstandingInvoices = New DataTable()
                    Dim tableFromReader As DataTable = reader.GetSchemaTable

                    For Each tableRow As DataRow In tableFromReader.Rows

                        _clientOutstandingInvoices.Columns.Add(tableRow("ColumnName").ToString, Type.GetType(tableRow("DataType").ToString))

                    Next

                    _clientOutstandingInvoices.Columns.Add(New DataColumn("Selected", Type.GetType("System.Boolean")))
                    _clientOutstandingInvoices.Columns("Selected").DefaultValue = False

                End If

                Dim modelRow As DataRow = _clientOutstandingInvoices.NewRow()

                ' The array has one slot for each table column, including Selected. The reader
                ' fills only its own fields, so the last slot stays Nothing.
                Dim values(_clientOutstandingInvoices.Columns.Count - 1) As Object

                reader.GetValues(values)

                modelRow.ItemArray = values

                _clientOutstandingInvoices.Rows.Add(modelRow)


            End While

            .Connection.Close()

        End With

        ds.Tables.Clear()

        ' The view receives Nothing when the client has no outstanding invoices, so callers must
        ' handle a missing dataset.
        If Not _clientOutstandingInvoices Is Nothing Then

            ds.Tables.Add(_clientOutstandingInvoices)
            _view.ClientOutstandingInvoices = ds

        Else

            _view.ClientOutstandingInvoices = Nothing

        End If

    End Sub

    ''' <summary>
    ''' Reads the client's preferred payment type with a scalar query. A Nothing result becomes an
    ''' empty Guid, which CreateNewCredit treats as no preference.
    ''' </summary>
    Private Sub GetPreferredPaymentType()

        Dim SQL As String =
            "SELECT [PreferredPaymentTypeGUID] FROM [Client] WHERE [ClientGUID] = '{0}'"

        Dim queryString As String
        Dim PrefPayGUID As Object

        queryString = String.Format(SQL, _view.ClientGUID.ToString)

        PrefPayGUID = uow.ExecuteScalar(queryString)

        If IsNothing(PrefPayGUID) Then

            PreferredPaymentTypeGUID = Nothing

        Else

            PreferredPaymentTypeGUID = CType(PrefPayGUID, Guid)

        End If

    End Sub

    ''' <summary>
    ''' Marks the credit as void and commits it, instead of removing the ledger row. Its payment
    ''' rows are left in place.
    ''' </summary>
    Public Sub DeleteCredit()

        If Not IsNothing(CreditRow) Then

            CreditRow.InvoiceStatus = RowStatus.Void_RowStatus

            SaveCredit()

        End If

    End Sub

    ''' <summary>
    ''' Deletes every payment row belonging to the given payment, then commits.
    ''' </summary>
    Private Sub DeleteGeneralLedgerPaymentRecord(PaymentGuid As Guid)

        Dim dsGLPayments As _
          New XPCollection(Of GeneralLedgerPayment)(uow, _
                                                    CriteriaOperator.[Parse]("GLGUID = ?", PaymentGuid))

        DeleteGeneralLedgerPaymentRecordExtracted(uow, dsGLPayments)
    End Sub

    ''' <summary>
    ''' Deletes only the payment rows that link the payment to one invoice, then commits.
    ''' </summary>
    Private Sub DeleteGeneralLedgerPaymentRecord(PaymentGUID As Guid, InvoiceGUID As Guid)

        Dim dsGLPayments As _
          New XPCollection(Of GeneralLedgerPayment)(uow, _
                                                    CriteriaOperator.[Parse]("GLGUID = ?", PaymentGUID) And CriteriaOperator.[Parse]("GLPaymentForGLGUID = ?", InvoiceGuid))

        DeleteGeneralLedgerPaymentRecordExtracted(uow, dsGLPayments)


    End Sub

    Private Shared Sub DeleteGeneralLedgerPaymentRecordExtracted(daGLPayments As UOWBPA, dsGLPayments As XPCollection(Of GeneralLedgerPayment))
        Dim x As Integer

        ' Iterates backward so that the remaining indexes stay valid if a deletion removes items
        ' from the collection.
        For x = dsGLPayments.Count - 1 To 0 Step -1

            dsGLPayments(x).Delete()

        Next

        daGLPayments.CommitChanges()
    End Sub

    Private Sub DeleteGLAutoGeneratedPaymentGUID(payGUID As Guid)

        Dim datasourceGenLedger As _
            New XPCollection(Of GeneralLedger)(uow, _
                                               CriteriaOperator.[Parse]("GLAutoGeneratedPaymentGUID = ?", payGUID))

        If datasourceGenLedger.Count = 1 Then

            datasourceGenLedger(0).GLAutoGeneratedPaymentGUID = Nothing

        End If

        Update()

    End Sub


    ''' <summary>
    ''' Rolls the stored next number back when the deleted ID was the latest one issued. For
    ''' example, deleting 57 while the next number is 58 resets it to 57, but leaves it alone if the
    ''' next number is 60. It always works with the Credit type.
    ''' </summary>
    Private Sub ResetNextIDNumberOnDeletion(TransactionType As TransactionType, ID As Integer)

        Dim nextID As Integer

        Const USE_ID_PER_LOCATION As Boolean = True

        ' When _invoiceNumberingPerLocation is False, numbering is shared and location -1 is
        ' passed.
        If _invoiceNumberingPerLocation = 0 Then

            nextID = PaymentHelper.GetNextTransactionID(TransactionType.Credit, -1)

        ElseIf _invoiceNumberingPerLocation = USE_ID_PER_LOCATION Then

            nextID = PaymentHelper.GetNextTransactionID(TransactionType.Credit, _view.LocationID)

        End If

        ' A match means no later number was issued after ID, so it can be reused without creating
        ' a duplicate.
        If nextID = ID + 1 Then

            Dim NextIDUpdater As New GeneralLedgerNextIDUpdater

            If _invoiceNumberingPerLocation = 0 Then

                NextIDUpdater.ProcessNewID(TransactionType.Credit, -1, ID)

            ElseIf _invoiceNumberingPerLocation = USE_ID_PER_LOCATION Then

                NextIDUpdater.ProcessNewID(TransactionType.Credit, _view.LocationID, ID)

            End If

        End If
    End Sub

    ''' <summary>
    ''' Reserves a number, advances the stored counter, builds a new ledger row and commits it. It
    ''' returns -1, with nothing created, when GetNextID fails. The counter is advanced before the
    ''' save, so a failed commit still consumes the number.
    ''' </summary>
    Public Function CreateNewCredit() As Integer

        _creditID = GetNextID(TransactionType.Credit)

        If _creditID = -1 Then

            Return -1

        Else

            IncrementNextGLID(TransactionType.Credit, _creditID)

            GetPreferredPaymentType()

            CreditRow = New GeneralLedger(uow)

            With CreditRow

                .Client = uow.GetObjectByKey(Of Client)(_view.ClientGUID) 'clientguid
                .GLEntryCreatedBy = _view.CurrentUser 'caption
                .GLTransactionDateTime = Now
                .GLAmount = 0
                ' Comparing with Nothing compares with an empty Guid, so the payment type is set
                ' only when the client has a preference.
                If PreferredPaymentTypeGUID <> Nothing Then .GLPaymentTypeGUID = PreferredPaymentTypeGUID
                .GLID = _creditID
                .GLPaymentBanked = False
                .GLLocationID = _view.LocationID
                ' Copies the practitioner from the client, so the client lookup by ClientGUID must
                ' succeed.
                .GLPractitionerID = .Client.ClientPractitionerID

                .GLTransactionTypeID = TransactionType.Credit

            End With

            _view.Credit = CreditRow

            ' Commits the new row and records its GLGUID in CreditGUID.
            SaveCredit()

            Return _creditID
        End If


    End Function

    ''' <summary>
    ''' Stores ID + 1 as the next number, using location -1 under shared numbering. For example,
    ''' issuing 57 stores 58.
    ''' </summary>
    Public Sub IncrementNextGLID(TType As TransactionType, ID As Integer)

        Const USE_ID_PER_LOCATION As Boolean = True

        Dim NextIDUpdater As New GeneralLedgerNextIDUpdater

        If _invoiceNumberingPerLocation = 0 Then

            NextIDUpdater.ProcessNewID(TType, -1, ID + 1)

        ElseIf _invoiceNumberingPerLocation = USE_ID_PER_LOCATION Then

            NextIDUpdater.ProcessNewID(TType, _view.LocationID, ID + 1)

        End If

    End Sub


    Public Property CreditRow As GeneralLedger
        Get
            Return _creditRow
        End Get
        Set(value As GeneralLedger)
            _creditRow = value
        End Set
    End Property


    ''' <summary>
    ''' Commits everything pending in uow, then keeps CreditGUID in step with the current credit
    ''' row.
    ''' </summary>
    Public Sub SaveCredit()

        Update()

        If Not IsNothing(CreditRow) Then

            CreditGUID = CreditRow.GLGUID

        End If

    End Sub

    ''' <summary>
    ''' Commits all pending work in uow, including changes queued earlier by other methods, such as
    ''' the Save in GetPaidForInvoicesDataset.
    ''' </summary>
    Private Sub Update()

        uow.CommitChanges()

    End Sub

    Public Property PreferredPaymentTypeGUID As Guid
        Get
            Return _preferredPaymentTypeGUID
        End Get
        Set(value As Guid)
            _preferredPaymentTypeGUID = value
        End Set
    End Property

    Public Property CreditGUID As Guid
        Get
            Return _CreditGUID
        End Get
        Set(value As Guid)
            _CreditGUID = value
        End Set
    End Property
#End Region

#Region "Config"

    Private ReadOnly Property IsNetworkVersion As Boolean

        Get
            Return MPLicense.Config.getIsNetworkVersion()
        End Get

    End Property

    ''' <summary>
    ''' Reads the configuration again on each access and overwrites the cached field, so later
    ''' numbering calls follow the current setting.
    ''' </summary>
    Public ReadOnly Property InvoiceNumberingPerLocation As Boolean

        Get

            _invoiceNumberingPerLocation = MPLicense.Config.GetInvoiceNumberingPerLocation()
            Return _invoiceNumberingPerLocation

        End Get

    End Property

#End Region

#Region "Invoice number handling"

    Public Property uow() As UOWBPA
        Get
            ' Created on first use from XpoDefault.DataLayer, which must therefore be configured
            ' before any data access.
            If IsNothing(_uow) Then _uow = New UOWBPA(XpoDefault.DataLayer)

            Return _uow
        End Get
        Set(value As UOWBPA)
            _uow = value
        End Set
    End Property

#End Region

#Region "Invoice number handling"

    ''' <summary>
    ''' Asks PaymentHelper for the next number, either shared (location -1) or for the view's
    ''' location. Any exception is shown in a message box and turned into -1, which callers treat as
    ''' failure.
    ''' </summary>
    Public Function GetNextID(TType As TransactionType) As Integer

        Const USE_ID_PER_LOCATION As Boolean = True

        Try

            If _invoiceNumberingPerLocation = 0 Then

                Return PaymentHelper.GetNextTransactionID(TType, -1)

            ElseIf _invoiceNumberingPerLocation = USE_ID_PER_LOCATION Then

                Return PaymentHelper.GetNextTransactionID(TType, _view.LocationID)

            End If

        Catch ex As Exception


            XtraMessageBox.Show(ex.Message, "GetPaymentID")

            Return -1
        End Try

    End Function

#End Region

#Region "Populate Screen"

    ''' <summary>
    ''' Created on first read with an empty table of the fixed layout, so callers always get a
    ''' usable dataset.
    ''' </summary>
    Public Property InvoicesToBeCredited As DataSet
        Get
            If _invoicesToBeCredited Is Nothing Then

                GetNewInvoicesToBeCreditedDataSet()

            End If
            Return _invoicesToBeCredited
        End Get
        Set(value As DataSet)
            _invoicesToBeCredited = value
        End Set
    End Property

    ''' <summary>
    ''' The layout mirrors the outstanding-invoice query without InvoiceStatus and Selected, and
    ''' adds PaidAmount and PaidGSTAmount. PaidAmount defaults to 0.
    ''' </summary>
    Private Sub GetNewInvoicesToBeCreditedDataSet()

        Dim tbl As DataTable = New DataTable()

        With tbl.Columns

            .Add(New DataColumn("InvoiceGUID", Type.GetType("System.Guid")))
            .Add(New DataColumn("ClientGUID", Type.GetType("System.Guid")))
            .Add(New DataColumn("InvoiceDate", Type.GetType("System.DateTime")))
            .Add(New DataColumn("InvoicePractitionerID", Type.GetType("System.Int32")))
            .Add(New DataColumn("LocationID", Type.GetType("System.Int32")))
            .Add(New DataColumn("InvoiceID", Type.GetType("System.Int32")))
            .Add(New DataColumn("InvoiceAmount", Type.GetType("System.Decimal")))
            .Add(New DataColumn("InvoiceGSTAmount", Type.GetType("System.Decimal")))
            .Add(New DataColumn("AmountPaid", Type.GetType("System.Decimal")))
            .Add(New DataColumn("OutstandingBalance", Type.GetType("System.Decimal")))
            .Add(New DataColumn("PaidAmount", Type.GetType("System.Decimal")))
            .Add(New DataColumn("PaidGSTAmount", Type.GetType("System.Decimal")))
            .Add(New DataColumn("GLTransactionTypeID", Type.GetType("System.Int32")))

            .Item("PaidAmount").DefaultValue = 0

        End With

        _invoicesToBeCredited = New DataSet
        _invoicesToBeCredited.Tables.Add(tbl)

    End Sub

    Public Sub GetInvoicesToBeCreditedList()

        _view.InvoicesCredited = InvoicesToBeCredited

    End Sub

    ''' <summary>
    ''' Copies a selected outstanding invoice into the credited table and decides how much of the
    ''' credit to apply to it. The row must come from the view's ClientOutstandingInvoices table,
    ''' since that table's column count limits the copy loop.
    ''' </summary>
    Public Sub AddInvoice(OutstandingInvoiceRow As DataRow)


        Dim newRow As DataRow = _view.InvoicesCredited.Tables(0).NewRow()

        ' Columns are copied by name, up to but not including Selected; those that the layout in
        ' GetNewInvoicesToBeCreditedDataSet lacks are skipped.
        For i As Integer = 0 To _view.ClientOutstandingInvoices.Tables(0).Columns.Count - 2

            Dim name As String = OutstandingInvoiceRow.Table.Columns(i).ColumnName
            If newRow.Table.Columns.Contains(name) Then newRow(name) = OutstandingInvoiceRow(i)

        Next

        Dim PaymentAmount As Decimal


        ' This is the part of the credit not yet assigned. For example, a credit of 200 with 120
        ' already assigned and no account credit leaves 80.
        PaymentAmount = _view.CreditAmount - (_view.AssignedToInvoices + _view.AccountCredit)

        ' Applies the smaller of the remaining amount and the invoice balance. With 80 remaining,
        ' a balance of 50 pays 50 and a balance of 100 pays 80.
        If CDec(newRow.Item("OutstandingBalance")) >= PaymentAmount Then

            newRow.Item("PaidAmount") = PaymentAmount 'amount assigned

        Else

            newRow.Item("PaidAmount") = newRow.Item("OutstandingBalance")

        End If

        ' When there is account credit, it replaces the amount worked out above. The paid amount
        ' becomes the smaller of the balance and the account credit, so a balance of 50 with
        ' account credit of 30 pays 30.
        If _view.AccountCredit > 0 Then

            If CDec(newRow.Item("OutstandingBalance")) <= _view.AccountCredit Then

                newRow.Item("PaidAmount") = newRow.Item("OutstandingBalance")

            Else

                newRow.Item("PaidAmount") = _view.AccountCredit

            End If

        End If

        _view.InvoicesCredited.Tables(0).Rows.Add(newRow)

    End Sub

    ''' <summary>
    ''' Deletes the credit's payment rows for this invoice and commits at once. It then recomputes
    ''' the invoice's status and finally drops the row from the view's table.
    ''' </summary>
    Public Sub RemoveInvoice(InvoiceToBePaid As DataRow)

        DeleteGeneralLedgerPaymentRecord(_view.Credit.GLGUID, DirectCast(InvoiceToBePaid("InvoiceGUID"), Guid))

        ' A fresh unit loads the invoice after the deletion has been committed, instead of reusing
        ' an object cached in uow.
        Dim daTemp As UnitOfWork = New UOWBPA(XpoDefault.DataLayer)

        Dim dsGeneralLedger As GeneralLedger = daTemp.GetObjectByKey(Of GeneralLedger)(DirectCast(InvoiceToBePaid("InvoiceGUID"), Guid))

        ' A remaining balance of, say, 40 makes the invoice Partial; a balance of 0 or less makes
        ' it Finalised.
        If dsGeneralLedger.InvoiceBalanceOwing > 0 Then

            dsGeneralLedger.InvoiceStatus = InvoiceStatus.Partial

        Else

            dsGeneralLedger.InvoiceStatus = InvoiceStatus.Finalised

        End If

        daTemp.CommitChanges()


        _view.InvoicesCredited.Tables(0).Rows.Remove(InvoiceToBePaid)

    End Sub

    ''' <summary>
    ''' Reconciles the credit's payment rows with the edited table in three committed passes. The
    ''' first updates or deletes existing links, the second adds links for new invoices, and the
    ''' third recomputes each listed invoice's status.
    ''' </summary>
    Public Sub SaveCreditDetail(invoicesToBePaid As DataSet)


        Dim datasource As _
            New XPCollection(Of GeneralLedgerPayment)(uow, _
                                                    CriteriaOperator.[Parse]("GLGUID = ?", _view.Credit.GLGUID))

        Dim x As Integer

        ' Iterates backward because unmatched payment rows are deleted during the loop.
        For x = datasource.Count - 1 To 0 Step -1

            ' Payment rows with no linked invoice are neither updated nor deleted.
            If Not IsNothing(datasource.Item(x).GLPaymentForGLGUID) Then

                Dim foundInvoice As Boolean = False

                For Each row As DataRow In invoicesToBePaid.Tables(0).Rows

                    Dim forGLID As Guid = datasource.Item(x).GLPaymentForGLGUID.GLGUID

                    If forGLID.Equals(DirectCast(row.Item("InvoiceGUID"), Guid)) Then

                        datasource.Item(x).AmountPaid = CType(row.Item("PaidAmount"), Decimal)
                        ' A missing GST value is stored as 0.
                        datasource.Item(x).GeneralLedgerPaymentGST = CType(If(IsDBNull(row.Item("PaidGSTAmount")), 0, row.Item("PaidGSTAmount")), Decimal)
                        foundInvoice = True
                        Exit For
                    End If

                Next

                If Not foundInvoice Then

                    datasource.Item(x).Delete()

                End If


            End If

        Next x

        uow.CommitChanges()

        For Each newRow As DataRow In invoicesToBePaid.Tables(0).Rows
            Dim paidGLID As Guid
            Dim foundInvoice As Boolean = False

            If Not IsNothing(newRow.Item("InvoiceGUID")) Then

                ' Matches against the payment rows left after the first pass. An invoice with no
                ' match gets a new payment row.
                For Each Row In datasource

                    If Not IsNothing(Row.GLPaymentForGLGUID) Then

                        paidGLID = CType(newrow.Item("InvoiceGUID"), Guid)

                        If paidGLID.Equals(Row.GLPaymentForGLGUID.GLGUID) Then

                            foundInvoice = True

                            Exit For

                        End If

                    End If

                Next

                If Not foundInvoice Then


                    Dim newDatasourceRow As GeneralLedgerPayment = New GeneralLedgerPayment(uow)

                    With newDatasourceRow

                        ' Links the new payment to the view's credit object.
                        .GLGUID = _view.Credit
                        .GLPaymentForGLGUID = uow.GetObjectByKey(Of GeneralLedger)(CType(newRow.Item("InvoiceGUID"), Guid))
                        .AmountPaid = CDec(newRow.Item("PaidAmount"))

                        If IsDBNull(newRow.Item("PaidGSTAmount")) Then

                            .GeneralLedgerPaymentGST = 0

                        Else

                            .GeneralLedgerPaymentGST = CType(newRow.Item("PaidGSTAmount"), Decimal)

                        End If

                    End With

                    'if not found then add

                    datasource.Add(newDatasourceRow)


                End If

            End If

        Next



        uow.CommitChanges()

        For Each invoiceRow As DataRow In invoicesToBePaid.Tables(0).Rows


            If Not IsNothing(invoiceRow("InvoiceGUID")) Then

                ' Each invoice is loaded in its own fresh unit after both commits, so its balance
                ' is read after the payment changes.
                Dim da As UnitOfWork = New UOWBPA(XpoDefault.DataLayer)

                Dim dsGeneralLedger As GeneralLedger = da.GetObjectByKey(Of GeneralLedger)(DirectCast(invoiceRow.Item("InvoiceGUID"), Guid))

                If dsGeneralLedger.InvoiceBalanceOwing > 0 Then

                    dsGeneralLedger.InvoiceStatus = InvoiceStatus.Partial

                Else

                    dsGeneralLedger.InvoiceStatus = InvoiceStatus.Finalised

                End If

                da.CommitChanges()

            End If

        Next

    End Sub

    ''' <summary>
    ''' Reserves and advances a refund number, then fills the supplied ledger record as a refund for
    ''' the view's client. It returns the refund number, or -1 when no number could be obtained.
    ''' </summary>
    Public Function GenerateRefund(PaymentDetails As PaymentDetails) As Integer

        Dim RefundID As Integer = GetNextID(TransactionType.Refund)

        If RefundID = -1 Then

            Return -1

        Else

            IncrementNextGLID(TransactionType.Refund, RefundID)

            With PaymentDetails.GLRecord

                ' The client is loaded through the record's own session, so the reference belongs
                ' to the same session as the record.
                .Client = PaymentDetails.GLRecord.Session.GetObjectByKey(Of Client)(_view.ClientGUID) 'clientguid

                ' The payment type is taken from PaymentDetails.Method only when an amount is
                ' supplied.
                If IsNothing(PaymentDetails.Amount) Then
                    .GLAmount = 0
                Else
                    .GLAmount = PaymentDetails.Amount
                    .GLPaymentTypeGUID = PaymentDetails.Method
                End If

                .GLEntryCreatedBy = _view.CurrentUser 'caption
                .GLPractitionerID = .Client.ClientPractitionerID
                .GLTransactionDateTime = Now
                .GLID = RefundID
                .GLLocationID = PaymentDetails.LocationID
                .GLPaymentBanked = False
                .GLTransactionTypeID = TransactionType.Refund
                .GLPaidByClientEntryTypeID = PaymentDetails.ClientEntryTypeID

            End With

            ' Only queues the record on uow; nothing in this method commits it.
            uow.Save(PaymentDetails.GLRecord)

            Return RefundID


        End If  'transactionid = -1

    End Function

#End Region


End Class
