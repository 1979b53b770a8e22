' Loads the data an invoice master view needs for one client: settings, lookup lists, the client's
' transactions and, for ordinary clients, third-party invoices. The client GUID is read from the
' view once at construction. All XPO queries run in the unit of work passed in, which must be set
' before Init runs. ReloadTransactions re-runs the transaction query so the view can refresh after
' its options change.
Imports DevExpress.Xpo
Public Class InvoiceMasterPresenter

    Private _uow As Data.UOWBPA
    Public Property UOW() As Data.UOWBPA
        Get
            Return _uow
        End Get
        Set(ByVal value As Data.UOWBPA)
            _uow = value
        End Set
    End Property

    Private _view As IInvoiceMaster
    Private _clientGUID As Guid
    Private _referencedClientGUID As Guid
    Public Sub New(ByVal session As Data.UOWBPA, ByVal view As IInvoiceMaster)
        _view = view
        _clientGUID = _view.ClientGUID
        _referencedClientGUID = _view.ReferencedClientGUID
        ' UOW is assigned before Init because the status and transaction queries use it.
        UOW = session
        Init()
    End Sub

    Private Sub Init()

        _view.AllowInvoiceItemPriceEdit = GetAllowInvoiceItemPriceEdit()

        _view.TransactionTypeList = GetTransactionTypes()
        _view.InvoiceStatusList = GetInvoiceStatuses()

        GetTransactions()
        ' Third-party invoices are fetched only when the view's entry type is Client.
        If _view.ClientEntryTypeID = ApplicationEnums.ClientType.Client Then
            GetThirdPartyTransactions()
        End If


    End Sub

    Private Function GetInvoiceStatuses() As XPCollection(Of Data.InvoiceStatus)
        Return New XPCollection(Of Data.InvoiceStatus)(UOW,
                                                       Data.InvoiceStatus.Fields.Enabled = 1,
                                                       Nothing)
    End Function


    Private Function GetAllowInvoiceItemPriceEdit() As Boolean
        Return Data.Utils.GetAllowInvoicePriceEditing()
    End Function

    Private Sub GetTransactions()
        Dim lst As ICollection(Of Data.Transactions)
        ' The view's ShowDeletedVoidedTransactions flag picks which stored procedure runs; both
        ' take only the client GUID.
        If _view.ShowDeletedVoidedTransactions Then
            lst = UOW.GetObjectsFromSproc(Of Data.Transactions)("sp_ClientTransactionsIncDeletedVoided", _clientGUID)
        Else
            lst = UOW.GetObjectsFromSproc(Of Data.Transactions)("sp_ClientTransactions", _clientGUID)
        End If

        _view.TransactionList = lst

        lst = Nothing
        GC.Collect()
    End Sub


    Private Sub GetThirdPartyTransactions()
        _view.ClientThirdPartyInvoices = Data.vwClientThirdPartyInvoices.GetList(_clientGUID)
    End Sub

    ''' <summary>
    ''' Uses the view's current ShowDeletedVoidedTransactions value, so that flag should be set
    ''' before calling.
    ''' </summary>
    Public Sub ReloadTransactions()
        GetTransactions()
    End Sub

    Private TransactionTypeDatatable As New DataTable
    ''' <summary>
    ''' Builds a two-column lookup of transaction type ID and its one-letter code (Invoice I,
    ''' Payment P, Refund R, Quote Q) in the presenter's own DataTable. AcceptChanges leaves the
    ''' rows unchanged so they do not show as new.
    ''' </summary>
    Private Function GetTransactionTypes() As DataTable

        Dim dt As DataTable = TransactionTypeDatatable

        dt.Columns.Add("ID", GetType(Integer))
        dt.Columns.Add("TType", GetType(String))
        dt.BeginLoadData()

        Dim trInvoice As DataRow = TransactionTypeDatatable.NewRow
        With trInvoice
            .Item(0) = Data.TransactionType.Invoice
            .Item(1) = "I"
        End With
        dt.Rows.Add(trInvoice)

        Dim trPayment As DataRow = TransactionTypeDatatable.NewRow
        With trPayment
            .Item(0) = Data.TransactionType.Payment
            .Item(1) = "P"
        End With
        dt.Rows.Add(trPayment)

        Dim trRefund As DataRow = TransactionTypeDatatable.NewRow
        With trRefund
            .Item(0) = Data.TransactionType.Refund
            .Item(1) = "R"
        End With
        dt.Rows.Add(trRefund)

        Dim trQuote As DataRow = TransactionTypeDatatable.NewRow
        With trQuote
            .Item(0) = Data.TransactionType.Quote
            .Item(1) = "Q"
        End With
        dt.Rows.Add(trQuote)

        dt.EndLoadData()
        dt.AcceptChanges()

        Return TransactionTypeDatatable


    End Function

End Class
