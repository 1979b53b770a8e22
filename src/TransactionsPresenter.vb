' Loads ledger transactions for a date range and shapes them into DataSets for the transactions
' view. Each public Fill method starts from one of the SQL strings below and adds @FromDate and
' @ToDate from the view. It appends a client-access filter when HasPermission4000 is false, and a
' status filter when deleted rows are hidden. Reader rows are then copied into DataTables built
' from the reader's schema. Follow-up queries on the same command add related payments or
' invoices, joined by a DataRelation, or referenced client names, and the DataSet goes to the
' view's TransactionList. On construction the view also gets client, payment method and location
' lists, the last two read through a lazily created XPO UnitOfWork.
Imports MPLicense
Imports vellaLix.Data

<Serializable()>
Public Class TransactionsPresenter

    'vellaLix Transaction Presenter Class
    'Interfaces to TransactionView in vellaLix v4 UI 
    'All SQL Query result set are being meged and then passed onto the View for dsiplay.

    Private _view As ITransactions
    ''' <summary>
    ''' Created on the first read of Uow rather than here; Init reads Uow during construction, so it
    ''' exists once the constructor returns.
    ''' </summary>
    Private _uow As DevExpress.Xpo.UnitOfWork

#Region "Constructor"

    ''' <summary>
    ''' The view is stored before Init because Init writes the lookup lists straight into it. The
    ''' ReadOnly filter fields below are already built by then, holding the current user's ID as it
    ''' stood at construction.
    ''' </summary>
    Public Sub New(ByVal view As ITransactions)

        _view = view
        Init()

    End Sub

#End Region

#Region "SQL Strings and lists for Filling the Transaction list at the bottom of the Transaction Screen"

#Region "Extended Invoice String"

    ''' <summary>
    ''' Returns one row per ledger entry in the date range, for every type except 5. GST comes from
    ''' subqueries x (invoice item GST times quantity) and y (payment GST), each summed per GLGUID
    ''' before the join, so several items or allocations cannot multiply a ledger row. Client is the
    ''' name of the GLReferenceToClientGUID client. A ToDate of day D matches entries before
    ''' midnight at the start of D+1, so the whole last day is kept. Callers append to the WHERE and
    ''' must add the ORDER BY clause last.
    ''' </summary>
    Private Const sqlExtendedInvoicePayments As String =
        "
SELECT 
    GeneralLedger.GLGUID, CASE WHEN GLTransactionTypeID = 2 THEN 'Invoice' WHEN GLTransactionTypeID = 1 THEN 'Payment' WHEN GLTransactionTypeID = 3 THEN 'Refund' ELSE '' END AS TransactionType,
	GeneralLedger.GLID, GeneralLedger.GLTransactionDateTime, InvoiceStatus.[Status] AS [status],  GeneralLedger.GLAmount, PaymentTypes.PaymentType, GeneralLedger.ClientGUID,
	Client_1.FirstName + ' ' + Client_1.LastName AS Client, Locations.Location, Users.UserFirstName + ' ' + Users.UserLastName AS Practitioner, x.InvoiceGST, y.PaymentGST, HealthFund.HealthFund
FROM
    GeneralLedger
	LEFT OUTER JOIN InvoiceStatus ON InvoiceStatus.ID = GeneralLedger.InvoiceStatus
	LEFT OUTER JOIN (SELECT GLGUID, SUM(GeneralLedgerPaymentGST) AS PaymentGST FROM GeneralLedgerPayment GROUP BY GLGUID) AS y ON GeneralLedger.GLGUID = y.GLGUID
	LEFT OUTER JOIN (SELECT GLGUID, SUM(ItemGSTAmount * ItemQuantity) AS InvoiceGST FROM InvoicesItems GROUP BY GLGUID) AS x ON GeneralLedger.GLGUID = x.GLGUID
	LEFT OUTER JOIN Users ON GeneralLedger.GLPractitionerID = Users.UserID
	LEFT OUTER JOIN Locations ON GeneralLedger.GLLocationID = Locations.LocationID
	LEFT OUTER JOIN Client AS Client_1 ON GeneralLedger.GLReferenceToClientGUID = Client_1.ClientGUID
	LEFT OUTER JOIN Client ON GeneralLedger.ClientGUID = Client.ClientGUID
	LEFT OUTER JOIN PaymentTypes ON GeneralLedger.GLPaymentTypeGUID = PaymentTypes.PaymentTypeGUID
	LEFT OUTER JOIN HealthFund ON GeneralLedger.HealthFund = HealthFund.HealthFundGUID
WHERE
	GLTransactionTypeID <> 5 AND
	(GeneralLedger.GLTransactionDateTime >= CONVERT(DATETIME, @FromDate, 102)) AND
	(GeneralLedger.GLTransactionDateTime < DATEADD(day, 1, CONVERT(DATETIME, @ToDate, 102)))
"

    ''' <summary>
    ''' Appended after every WHERE fragment, so the newest entries come first.
    ''' </summary>
    Private Const sqlExtendedInvoicePaymentsOrderByClause As String =
        " ORDER BY GeneralLedger.GLTransactionDateTime DESC "

#End Region

#Region "Invoices String"

    ''' <summary>
    ''' Groups item rows per invoice. InvoiceTotal sums (sell price + GST - discount) * quantity, so
    ''' an item at 100 with 10 GST, 5 discount and quantity 2 adds 210, and adds 20 to
    ''' InvoiceGSTTotal. Payments are summed per invoice in derived table a before the join, and
    ''' TotalAmountPaid is a GROUP BY column, so PaidAmount is not multiplied by the number of item
    ''' rows. It has no WHERE or HAVING of its own.
    ''' </summary>
    Private Const sqlInvoicesString As String =
        "
SELECT
    GeneralLedger.GLGUID AS InvoiceGUID, InvoiceStatus.[Status] AS [status], GeneralLedger.ClientGUID, GeneralLedger.GLTransactionDateTime AS InvoiceDate,
    GeneralLedger.GLLocationID AS LocationID, GeneralLedger.GLPractitionerID AS InvoicePractitionerID,
    SUM(COALESCE((InvoicesItems.InvoiceItemSellPrice + InvoicesItems.ItemGSTAmount - InvoicesItems.ItemDiscount) * InvoicesItems.ItemQuantity, 0)) AS InvoiceTotal, 
    SUM(COALESCE(InvoicesItems.ItemGSTAmount * InvoicesItems.ItemQuantity, 0)) AS InvoiceGSTTotal, GeneralLedger.GLID AS InvoiceID, GeneralLedger.InvoicePrinted,
	COALESCE(a.TotalAmountPaid, 0) AS PaidAmount, HealthFund.HealthFund
FROM
    (SELECT GLPaymentForGLGUID, SUM(COALESCE(AmountPaid, 0)) AS TotalAmountPaid FROM GeneralLedgerPayment GROUP BY GLPaymentForGLGUID) AS a
    RIGHT OUTER JOIN GeneralLedger ON a.GLPaymentForGLGUID = GeneralLedger.GLGUID
    LEFT OUTER JOIN InvoicesItems ON GeneralLedger.GLGUID = InvoicesItems.GLGUID
    LEFT OUTER JOIN InvoiceStatus ON GeneralLedger.InvoiceStatus = InvoiceStatus.ID
	LEFT OUTER JOIN HealthFund ON GeneralLedger.HealthFund = HealthFund.HealthFundGUID
GROUP BY
    GeneralLedger.GLGUID, [status], GeneralLedger.ClientGUID, GeneralLedger.GLTransactionDateTime, GeneralLedger.GLLocationID, GeneralLedger.GLPractitionerID,
	GeneralLedger.GLID, GeneralLedger.InvoicePrinted, a.TotalAmountPaid, GeneralLedger.GLTransactionTypeID, HealthFund.HealthFund
"

#End Region

#Region "Invoice Payments String"

    ''' <summary>
    ''' Returns one row per allocation of a payment (type 1) to an invoice (type 2) whose own date
    ''' is in the range, so a payment dated after ToDate still appears against an invoice dated
    ''' inside it. PaymentTotal is the whole payment, while PaidOffInvoice is the share allocated to
    ''' this invoice. InvoiceID is the paid invoice's GLID, read through the second GeneralLedger
    ''' alias. Status, client and health fund are those of the payment.
    ''' </summary>
    Private Const sqlInvoicesPayments As String =
        "
SELECT
    GeneralLedger.GLGUID, InvoiceStatus.[Status] AS [status], GeneralLedger.ClientGUID, GeneralLedger.GLTransactionDateTime, GeneralLedger.GLLocationID,
    GeneralLedger.GLPractitionerID, GeneralLedger.GLID, GeneralLedger.GLAmount AS PaymentTotal, GeneralLedger.GLPaymentBanked, GeneralLedger.GLPaymentBankedDate,
	GeneralLedger.GLPaymentTypeGUID, GeneralLedger.ChequeNumber, GeneralLedgerPayment.GLPaymentForGLGUID, GeneralLedgerPayment.AmountPaid AS PaidOffInvoice,
    GeneralLedgerPayment.GeneralLedgerPaymentGST AS GSTPaidOffInvoice, GeneralLedger_1.GLID AS InvoiceID, HealthFund.HealthFund
FROM
    GeneralLedger
	INNER JOIN GeneralLedgerPayment ON GeneralLedger.GLGUID = GeneralLedgerPayment.GLGUID
	INNER JOIN GeneralLedger AS GeneralLedger_1 ON GeneralLedgerPayment.GLPaymentForGLGUID = GeneralLedger_1.GLGUID
    LEFT OUTER JOIN InvoiceStatus ON GeneralLedger.InvoiceStatus = InvoiceStatus.ID
	LEFT OUTER JOIN HealthFund ON GeneralLedger.HealthFund = HealthFund.HealthFundGUID
WHERE
    (GeneralLedger.GLTransactionTypeID = 1) AND
    (GeneralLedgerPayment.GLPaymentForGLGUID IN (SELECT GLGUID FROM GeneralLedger AS GeneralLedger1 WHERE (GeneralLedger1.GLTransactionDateTime >= CONVERT(DATETIME, @FromDate, 102)) AND (GeneralLedger1.GLTransactionDateTime < DATEADD(day, 1, CONVERT(DATETIME, @ToDate, 102)))  AND (GeneralLedger1.GLTransactionTypeID = 2)))
"

#End Region

#Region "Payments String"

    ''' <summary>
    ''' Returns one row per payment (type 1) or refund (type 3), with GLAmount negated for refunds,
    ''' so a refund of 50 lists as -50. TotalAmountPaid and GSTAmount sum the entry's allocation
    ''' rows, and COALESCE turns an entry with no allocations into 0. The date range sits in HAVING,
    ''' which works because GLTransactionDateTime is grouped. Fragments that callers append extend
    ''' that HAVING.
    ''' </summary>
    Private Const sqlPaymentsString As String =
        "
SELECT
    GeneralLedger.GLGUID, CASE WHEN GLTransactionTypeID = 2 THEN 'Invoice' WHEN GLTransactionTypeID = 1 THEN 'Payment' WHEN GLTransactionTypeID = 3 THEN 'Refund' ELSE '' END AS TransactionType,
	InvoiceStatus.[Status] AS [status], GeneralLedger.ClientGUID, GeneralLedger.GLTransactionDateTime, GeneralLedger.GLLocationID, GeneralLedger.GLPractitionerID, GeneralLedger.GLID,
	GLAmount = CASE WHEN GLTransactionTypeID = 1 THEN GeneralLedger.GLAmount WHEN GLTransactionTypeID = 3 THEN -1 * GeneralLedger.GLAmount END, GeneralLedger.GLPaymentBanked,
    GeneralLedger.GLPaymentBankedDate, GeneralLedger.GLPaymentTypeGUID, GeneralLedger.ChequeNumber, GeneralLedger.GLFullPartialPayment, SUM(COALESCE(GeneralLedgerPayment_1.AmountPaid, 0)) AS TotalAmountPaid,
	SUM(COALESCE (GeneralLedgerPayment_1.GeneralLedgerPaymentGST, 0)) AS GSTAmount, HealthFund.HealthFund
FROM
    GeneralLedger
	LEFT OUTER JOIN GeneralLedgerPayment AS GeneralLedgerPayment_1 ON GeneralLedger.GLGUID = GeneralLedgerPayment_1.GLGUID
    LEFT OUTER JOIN InvoiceStatus ON GeneralLedger.InvoiceStatus = InvoiceStatus.ID
	LEFT OUTER JOIN HealthFund ON GeneralLedger.HealthFund = HealthFund.HealthFundGUID
WHERE
    (GeneralLedger.GLTransactionTypeID = 1 OR GeneralLedger.GLTransactionTypeID = 3)
GROUP BY
    GeneralLedger.GLGUID, [status], GeneralLedger.ClientGUID, GeneralLedger.GLTransactionDateTime, GeneralLedger.GLLocationID, GeneralLedger.GLPractitionerID, GeneralLedger.GLID,
	GeneralLedger.GLAmount, GeneralLedger.GLPaymentBankedDate, GeneralLedger.GLPaymentTypeGUID, GeneralLedger.ChequeNumber, GeneralLedger.GLFullPartialPayment, GeneralLedger.GLPaymentBanked,
	GeneralLedger.GLTransactionTypeID, HealthFund.HealthFund
HAVING
    (GeneralLedger.GLTransactionDateTime >= CONVERT(DATETIME, @FromDate, 102)) AND (GeneralLedger.GLTransactionDateTime < DATEADD(day, 1, CONVERT(DATETIME, @ToDate, 102))) 
"

#End Region

#Region "Payment Invoices String"

    ''' <summary>
    ''' For payments (type 1) dated in the range, lists each allocation with the invoice (type 2) it
    ''' was applied to, using the same InvoiceTotal formula as sqlInvoicesString. GeneralLedger_2 is
    ''' the invoice, and GeneralLedger is the paying entry, whose GLID becomes PaymentID and whose
    ''' status is shown. Grouping on a.GeneralLedgerPaymentGUID keeps one row per allocation, so an
    ''' invoice paid in two allocations appears twice. The GLGUID column is the payment's.
    ''' </summary>
    Private Const sqlPaymentsInvoices As String =
        "
SELECT
    GeneralLedger_2.GLGUID AS InvoiceGUID, InvoiceStatus.[Status] AS [status], GeneralLedger_2.ClientGUID, GeneralLedger_2.GLTransactionDateTime AS InvoiceDate,
    GeneralLedger_2.GLLocationID AS LocationID, GeneralLedger_2.GLPractitionerID AS InvoicePractitionerID,
	SUM(COALESCE((InvoicesItems.InvoiceItemSellPrice + InvoicesItems.ItemGSTAmount - InvoicesItems.ItemDiscount) * InvoicesItems.ItemQuantity, 0)) AS InvoiceTotal,
	SUM(COALESCE(InvoicesItems.ItemGSTAmount * InvoicesItems.ItemQuantity, 0)) AS InvoiceGSTTotal, GeneralLedger_2.GLID AS InvoiceID, GeneralLedger_2.InvoicePrinted,
	a.GLGUID, a.GeneralLedgerPaymentGUID, a.AmountPaid, a.GeneralLedgerPaymentGST, GeneralLedger.GLID AS PaymentID, HealthFund.HealthFund
FROM
    (SELECT GeneralLedgerPaymentGUID, GLGUID, GLPaymentForGLGUID, AmountPaid, GeneralLedgerPaymentGST FROM GeneralLedgerPayment) AS a
    LEFT OUTER JOIN GeneralLedger ON a.GLGUID = GeneralLedger.GLGUID
	RIGHT OUTER JOIN GeneralLedger AS GeneralLedger_2 ON a.GLPaymentForGLGUID = GeneralLedger_2.GLGUID
	LEFT OUTER JOIN InvoicesItems ON GeneralLedger_2.GLGUID = InvoicesItems.GLGUID
    LEFT OUTER JOIN InvoiceStatus ON GeneralLedger.InvoiceStatus = InvoiceStatus.ID
	LEFT OUTER JOIN HealthFund ON GeneralLedger_2.HealthFund = HealthFund.HealthFundGUID
GROUP BY
    GeneralLedger_2.GLGUID, [status], GeneralLedger_2.ClientGUID, GeneralLedger_2.GLTransactionDateTime, GeneralLedger_2.GLLocationID,
    GeneralLedger_2.GLPractitionerID, GeneralLedger_2.GLID, GeneralLedger_2.InvoicePrinted, a.AmountPaid, GeneralLedger_2.GLTransactionTypeID,
	a.GLGUID, a.GeneralLedgerPaymentGUID, a.GeneralLedgerPaymentGST, GeneralLedger.GLID, HealthFund.HealthFund
HAVING
	(GeneralLedger_2.GLTransactionTypeID = 2) AND 
	(a.GLGUID IN (SELECT GeneralLedger_1.GLGUID FROM GeneralLedger AS GeneralLedger_1 LEFT OUTER JOIN GeneralLedgerPayment AS GeneralLedgerPayment_1 ON GeneralLedger_1.GLGUID = GeneralLedgerPayment_1.GLGUID WHERE (GeneralLedger_1.GLTransactionDateTime >= CONVERT(DATETIME, @FromDate, 102)) AND (GeneralLedger_1.GLTransactionDateTime < DATEADD(day, 1, CONVERT(DATETIME, @ToDate, 102))) AND (GeneralLedger_1.GLTransactionTypeID = 1)))
"

#End Region

#Region "ReferenceToClientGUID String"

    ''' <summary>
    ''' Fetches the referenced client name for each invoice item. {0} takes the comma-separated
    ''' quoted GUIDs from GetGuidList or GetInvoiceGLGuidList. An empty list would leave IN () as
    ''' invalid SQL, so callers only fill it with at least one GUID. The inner join drops items
    ''' whose referenced client has no Client row.
    ''' </summary>
    Private Const sqlGLReferenceToClientGUID As String =
        "SELECT InvoicesItems.GLGUID, InvoicesItems.InvoiceItemReferencedClientGUID, Client.FirstName + ' ' + Client.LastName AS Client FROM InvoicesItems INNER JOIN Client ON InvoicesItems.InvoiceItemReferencedClientGUID = Client.ClientGUID WHERE InvoicesItems.InvoiceItemReferencedClientGUID IS NOT NULL AND InvoicesItems.GLGUID IN ({0})"

#End Region

#Region "Deleted String"

    ''' <summary>
    ''' A HAVING fragment that limits a grouped invoice query to invoices (type 2) dated in the
    ''' range.
    ''' </summary>
    Private Const sqlByInvoiceDate As String =
        " HAVING (GeneralLedger.GLTransactionDateTime >= CONVERT(DATETIME, @FromDate, 102) AND GeneralLedger.GLTransactionDateTime < DATEADD(day, 1, CONVERT(DATETIME, @ToDate, 102)) AND (GeneralLedger.GLTransactionTypeID = 2)) "

    ''' <summary>
    ''' AND binds before OR, so this keeps rows with no status or with a status other than both
    ''' Deleted and Voided.
    ''' </summary>
    Private Const sqlByInvoiceStatus As String = " AND (InvoiceStatus.[Status] IS NULL OR InvoiceStatus.[Status] <> 'Deleted' AND InvoiceStatus.[Status] <> 'Voided') "

    ''' <summary>
    ''' Built once per presenter from the current user's ID. It keeps only clients that user has a
    ''' ClientAccess entry for with Demographics above 0. It filters on GeneralLedger.ClientGUID, so
    ''' it must follow a WHERE or HAVING in a query that uses that table name.
    ''' </summary>
    Private ReadOnly sqlByFilteredByUser As String =
                String.Format(" AND GeneralLedger.ClientGUID IN (SELECT CLientGUID FROM ClientAccess WHERE UserID = {0} AND Demographics > 0)", PermissionsManager.CurrentUser.UserID)

    ''' <summary>
    ''' The variant for sqlPaymentsInvoices, where the invoice is GeneralLedger_2, so it filters on
    ''' the invoice's client rather than the paying entry's.
    ''' </summary>
    Private ReadOnly sqlByFilteredByUser_PaymentsList As String =
                String.Format(" AND GeneralLedger_2.ClientGUID IN (SELECT CLientGUID FROM ClientAccess WHERE UserID = {0} AND Demographics > 0)", PermissionsManager.CurrentUser.UserID)

#End Region

#End Region

#Region "Initialisation"

    ''' <summary>
    ''' Called once from the constructor. The client list comes from PermissionsManager; the payment
    ''' method list, read second, is the first to touch Uow and so creates it.
    ''' </summary>
    Private Sub Init()
        _view.ClientList = GetClientList()
        _view.PaymentMethodList = GetPaymentMethodsList()
        _view.LocationList = GetLocationList()
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Lazily creates a UnitOfWork on XpoDefault.DataLayer the first time it is read. Setting it
    ''' replaces only the field and does not rebuild the collections Init already gave the view.
    ''' </summary>
    Public Property Uow As DevExpress.Xpo.UnitOfWork
        Get
            If IsNothing(_uow) Then
                _uow = New DevExpress.Xpo.UnitOfWork(DevExpress.Xpo.XpoDefault.DataLayer)
            End If
            Return _uow
        End Get
        Set(ByVal value As DevExpress.Xpo.UnitOfWork)
            _uow = value
        End Set
    End Property

    ''' <summary>
    ''' Every Locations object through the shared Uow, with no criteria; the payment method list
    ''' below uses the same unit of work.
    ''' </summary>
    Private Function GetLocationList() As DevExpress.Xpo.XPCollection(Of Locations)
        Return New DevExpress.Xpo.XPCollection(Of Locations)(Uow)
    End Function

    Private Function GetPaymentMethodsList() As DevExpress.Xpo.XPCollection(Of PaymentTypes)
        Return New DevExpress.Xpo.XPCollection(Of PaymentTypes)(Uow)
    End Function

    Private Function GetClientList() As ICollection(Of UserVisibleClientList)
        Return PermissionsManager.ClientList(False, False, True, False, True)
    End Function

#Region "Fill List"

#Region "Fill Invoice List"

    ''' <summary>
    ''' Fills TransactionList with an Invoices table for the date range, a related Payments table,
    ''' and per-invoice payment and referenced-client summaries. Three queries run in order on one
    ''' command, which keeps the date parameters, and the connection must be closed between them.
    ''' When no invoice matches, TransactionList is set to Nothing and the other two queries are
    ''' skipped.
    ''' </summary>
    Public Sub FillInvoicesList(showDeleted As Boolean)

        Dim sqlInvoiceByInvoiceDateString As String = String.Empty
        ' The command comes with its connection; this method opens and closes that connection
        ' itself around each query.
        Dim cmd As IDbCommand = Config.getDBCommand()

        ' Both inline texts equal sqlInvoicesString followed by sqlByInvoiceDate; when deleted
        ' rows are hidden, sqlByInvoiceStatus's filter is added as well.
        If showDeleted Then
            sqlInvoiceByInvoiceDateString =
                "
SELECT
    GeneralLedger.GLGUID AS InvoiceGUID, InvoiceStatus.[Status] AS [status], GeneralLedger.ClientGUID, GeneralLedger.GLTransactionDateTime AS InvoiceDate,
    GeneralLedger.GLLocationID AS LocationID, GeneralLedger.GLPractitionerID AS InvoicePractitionerID,
    SUM(COALESCE((InvoicesItems.InvoiceItemSellPrice + InvoicesItems.ItemGSTAmount - InvoicesItems.ItemDiscount) * InvoicesItems.ItemQuantity, 0)) AS InvoiceTotal, 
    SUM(COALESCE(InvoicesItems.ItemGSTAmount * InvoicesItems.ItemQuantity, 0)) AS InvoiceGSTTotal, GeneralLedger.GLID AS InvoiceID, GeneralLedger.InvoicePrinted,
	COALESCE(a.TotalAmountPaid, 0) AS PaidAmount, HealthFund.HealthFund
FROM
    (SELECT GLPaymentForGLGUID, SUM(COALESCE(AmountPaid, 0)) AS TotalAmountPaid FROM GeneralLedgerPayment GROUP BY GLPaymentForGLGUID) AS a
    RIGHT OUTER JOIN GeneralLedger ON a.GLPaymentForGLGUID = GeneralLedger.GLGUID
    LEFT OUTER JOIN InvoicesItems ON GeneralLedger.GLGUID = InvoicesItems.GLGUID
    LEFT OUTER JOIN InvoiceStatus ON GeneralLedger.InvoiceStatus = InvoiceStatus.ID
	LEFT OUTER JOIN HealthFund ON GeneralLedger.HealthFund = HealthFund.HealthFundGUID
GROUP BY
    GeneralLedger.GLGUID, [status], GeneralLedger.ClientGUID, GeneralLedger.GLTransactionDateTime, GeneralLedger.GLLocationID, GeneralLedger.GLPractitionerID,
	GeneralLedger.GLID, GeneralLedger.InvoicePrinted, a.TotalAmountPaid, GeneralLedger.GLTransactionTypeID, HealthFund.HealthFund
 HAVING (GeneralLedger.GLTransactionDateTime >= CONVERT(DATETIME, @FromDate, 102) AND GeneralLedger.GLTransactionDateTime < DATEADD(day, 1, CONVERT(DATETIME, @ToDate, 102)) AND (GeneralLedger.GLTransactionTypeID = 2)) "

        Else
            sqlInvoiceByInvoiceDateString =
       "
SELECT
    GeneralLedger.GLGUID AS InvoiceGUID, InvoiceStatus.[Status] AS [status], GeneralLedger.ClientGUID, GeneralLedger.GLTransactionDateTime AS InvoiceDate,
    GeneralLedger.GLLocationID AS LocationID, GeneralLedger.GLPractitionerID AS InvoicePractitionerID,
    SUM(COALESCE((InvoicesItems.InvoiceItemSellPrice + InvoicesItems.ItemGSTAmount - InvoicesItems.ItemDiscount) * InvoicesItems.ItemQuantity, 0)) AS InvoiceTotal, 
    SUM(COALESCE(InvoicesItems.ItemGSTAmount * InvoicesItems.ItemQuantity, 0)) AS InvoiceGSTTotal, GeneralLedger.GLID AS InvoiceID, GeneralLedger.InvoicePrinted,
	COALESCE(a.TotalAmountPaid, 0) AS PaidAmount, HealthFund.HealthFund
FROM
    (SELECT GLPaymentForGLGUID, SUM(COALESCE(AmountPaid, 0)) AS TotalAmountPaid FROM GeneralLedgerPayment GROUP BY GLPaymentForGLGUID) AS a
    RIGHT OUTER JOIN GeneralLedger ON a.GLPaymentForGLGUID = GeneralLedger.GLGUID
    LEFT OUTER JOIN InvoicesItems ON GeneralLedger.GLGUID = InvoicesItems.GLGUID
    LEFT OUTER JOIN InvoiceStatus ON GeneralLedger.InvoiceStatus = InvoiceStatus.ID
	LEFT OUTER JOIN HealthFund ON GeneralLedger.HealthFund = HealthFund.HealthFundGUID
GROUP BY
    GeneralLedger.GLGUID, [status], GeneralLedger.ClientGUID, GeneralLedger.GLTransactionDateTime, GeneralLedger.GLLocationID, GeneralLedger.GLPractitionerID,
	GeneralLedger.GLID, GeneralLedger.InvoicePrinted, a.TotalAmountPaid, GeneralLedger.GLTransactionTypeID, HealthFund.HealthFund
 HAVING (GeneralLedger.GLTransactionDateTime >= CONVERT(DATETIME, @FromDate, 102) AND GeneralLedger.GLTransactionDateTime < DATEADD(day, 1, CONVERT(DATETIME, @ToDate, 102)) AND (GeneralLedger.GLTransactionTypeID = 2)) " &
    " AND (InvoiceStatus.[Status] IS NULL OR InvoiceStatus.[Status] <> 'Deleted' AND InvoiceStatus.[Status] <> 'Voided') "
        End If

        Dim dr As IDataReader
        With cmd
            .CommandType = CommandType.Text
            ' Parameters are set once here and reused by the later queries on this command.
            AddDateRangeParameters(cmd)
            ' The client-access fragment extends the HAVING just built, which is valid because
            ' ClientGUID is a grouped column.
            If PermissionsManager.HasPermission4000() = False Then
                sqlInvoiceByInvoiceDateString += sqlByFilteredByUser
                _view.ShowFlyout()
            End If
            .CommandText = sqlInvoiceByInvoiceDateString
            ' This reader is opened without CommandBehavior.CloseConnection, so the explicit Close
            ' below is what frees the connection for the next Open.
            .Connection.Open()

            dr = .ExecuteReader()


            'References
            'http://msdn.microsoft.com/en-us/library/s069fxws(v=vs.71).aspx
            'http://www.dreamincode.net/forums/post/1037853/
            Dim ds As New DataSet
            Dim dt As DataTable = Nothing
            Dim dtr As DataRow
            Dim Values(0) As Object

            ' The table is built from the reader's schema on the first row only, so dt stays
            ' Nothing when nothing matched. Type.GetType resolves each column's DataType name.
            ' Values is resized to the column count, so GetValues copies every field into
            ' ItemArray.
            While dr.Read
                If dt Is Nothing Then
                    dt = New DataTable("Invoices")
                    'fetch scheme information from datareader
                    Dim schemaTable As DataTable = dr.GetSchemaTable()
                    For Each row As DataRow In schemaTable.Rows
                        dt.Columns.Add(row("ColumnName").ToString, Type.GetType(row("DataType").ToString()))
                    Next
                End If
                dtr = dt.NewRow()
                ReDim Values(dt.Columns.Count - 1)
                dr.GetValues(Values)
                dtr.ItemArray = Values
                dt.Rows.Add(dtr)
            End While
            ' These columns start empty. Client and ClientQtyOnInvoice are filled from referenced
            ' clients and the Payment columns from the payments query.
            If Not dt Is Nothing Then
                dt.Columns.Add("Client", Type.GetType("System.String"))
                dt.Columns.Add("ClientQtyOnInvoice", Type.GetType("System.Int32"))
                dt.Columns.Add("PaymentID", Type.GetType("System.String"))
                dt.Columns.Add("PaymentDate", Type.GetType("System.DateTime"))
                dt.Columns.Add("PaymentMethod", Type.GetType("System.Guid"))
                dt.Columns.Add("PaymentAmount", Type.GetType("System.Decimal"))
                ds.Tables.Add(dt)

                ' Closed before reopening, because Open on a connection that is already open
                ' throws.
                If .Connection.State <> ConnectionState.Closed Then .Connection.Close()

  
                'Invoice Payment List

                sqlInvoiceByInvoiceDateString = sqlInvoicesPayments
                ' Payment rows are filtered on the paying entry's client, which can differ from
                ' the invoice client the first query filtered on.
                If PermissionsManager.HasPermission4000() = False Then
                    sqlInvoiceByInvoiceDateString += sqlByFilteredByUser
                End If
                .CommandText = sqlInvoiceByInvoiceDateString
                .Connection.Open()

                dr = .ExecuteReader(CommandBehavior.CloseConnection)

                Dim dtInvoicePayments As DataTable = Nothing
                Dim dtrInvoicePayments As DataRow
                Dim ValuesInvoicePayments(0) As Object
                While dr.Read
                    If dtInvoicePayments Is Nothing Then
                        dtInvoicePayments = New DataTable("Payments")
                        'fetch scheme information from datareader
                        Dim schemaTable As DataTable = dr.GetSchemaTable()
                        For Each row As DataRow In schemaTable.Rows
                            dtInvoicePayments.Columns.Add(row("ColumnName").ToString, Type.GetType(row("DataType").ToString()))
                        Next
                    End If
                    dtrInvoicePayments = dtInvoicePayments.NewRow()
                    ReDim ValuesInvoicePayments(dtInvoicePayments.Columns.Count - 1)
                    dr.GetValues(ValuesInvoicePayments)
                    dtrInvoicePayments.ItemArray = ValuesInvoicePayments
                    dtInvoicePayments.Rows.Add(dtrInvoicePayments)
                End While

                If Not dtInvoicePayments Is Nothing Then
                    ds.Tables.Add(dtInvoicePayments)
                    ' Created without constraints: a payment of an invoice that the filters above
                    ' leave out (deleted or voided, or another client's) simply has no parent row.
                    ' Both columns must be of the same type.
                    ds.Relations.Add("Payments", ds.Tables("Invoices").Columns("InvoiceGUID"), ds.Tables("Payments").Columns("GLPaymentForGLGUID"), False)

                    ' An invoice takes its payment's details when exactly one payment row refers
                    ' to it. A second matching row sets PaymentID to 'Multiple*' and clears
                    ' amount, date and method, and further matches leave it that way. Invoices
                    ' with no payment keep DBNull. Every invoice is compared with every payment
                    ' row.
                    For Each InvoiceDetail As DataRow In ds.Tables("Invoices").Rows
                        For Each PaymentDetail As DataRow In ds.Tables("Payments").Rows
                            If Object.Equals(InvoiceDetail("InvoiceGUID"), PaymentDetail("GLPaymentFORGLGUID")) Then
                                If IsDBNull(InvoiceDetail("PaymentID")) Then
                                    InvoiceDetail("PaymentID") = PaymentDetail("GLID")
                                    InvoiceDetail("PaymentAmount") = PaymentDetail("PaymentTotal")
                                    InvoiceDetail("PaymentDate") = PaymentDetail("GLTransactionDateTime")
                                    InvoiceDetail("PaymentMethod") = PaymentDetail("GLPaymentTypeGUID")
                                Else
                                    InvoiceDetail("PaymentID") = "Multiple*"
                                    InvoiceDetail("PaymentAmount") = DBNull.Value
                                    InvoiceDetail("PaymentDate") = DBNull.Value
                                    InvoiceDetail("PaymentMethod") = DBNull.Value
                                End If
                            End If
                        Next
                    Next
                End If
                ' Closed here so the next Open on the same command succeeds.
                If .Connection.State <> ConnectionState.Closed Then .Connection.Close()
                Dim GLGUIDList As String
                ' dt holds at least one row at this point, so the IN list is never empty.
                GLGUIDList = GetGuidList(dt)
                .CommandText = String.Format(sqlGLReferenceToClientGUID, GLGUIDList)
                .Connection.Open()
                dr = .ExecuteReader(CommandBehavior.CloseConnection)
                Dim dtReferenceToClientGUID As DataTable = Nothing
                Dim dtrReferenceToClientGUID As DataRow
                Dim ValuesReferenceToClientGUID(0) As Object
                While dr.Read
                    If dtReferenceToClientGUID Is Nothing Then
                        dtReferenceToClientGUID = New DataTable("RefGLGUID")
                        'fetch scheme information from datareader
                        Dim schemaTable As DataTable = dr.GetSchemaTable()
                        For Each row As DataRow In schemaTable.Rows
                            dtReferenceToClientGUID.Columns.Add(row("ColumnName").ToString, Type.GetType(row("DataType").ToString()))
                        Next
                    End If
                    dtrReferenceToClientGUID = dtReferenceToClientGUID.NewRow()
                    ReDim ValuesReferenceToClientGUID(dtReferenceToClientGUID.Columns.Count - 1)
                    dr.GetValues(ValuesReferenceToClientGUID)
                    dtrReferenceToClientGUID.ItemArray = ValuesReferenceToClientGUID
                    dtReferenceToClientGUID.Rows.Add(dtrReferenceToClientGUID)
                End While
                ' ClientQtyOnInvoice is reset to 0 only when some referenced client was found;
                ' otherwise it stays DBNull.
                If Not dtReferenceToClientGUID Is Nothing Then
                    For Each InvoiceDetail As DataRow In ds.Tables("Invoices").Rows
                        InvoiceDetail("ClientQtyOnInvoice") = 0

                        For Each RefItemDetail As DataRow In dtReferenceToClientGUID.Rows
                            If Object.Equals(InvoiceDetail("InvoiceGUID"), RefItemDetail("GLGUID")) Then
                                ' The first referenced client sets Client and a count of 1. A
                                ' later, different name sets '*Multiple*' and raises the count,
                                ' and a repeat of the same name changes nothing. With referenced
                                ' clients A then B, the row ends as '*Multiple*' with 2.
                                If IsDBNull(InvoiceDetail("Client")) AndAlso CInt(InvoiceDetail("ClientQtyOnInvoice")) = 0 Then
                                    InvoiceDetail("Client") = RefItemDetail("Client")
                                    InvoiceDetail("ClientQtyOnInvoice") = 1
                                Else
                                    If Not Object.Equals(InvoiceDetail("Client"), RefItemDetail("Client")) Then
                                        InvoiceDetail("Client") = "*Multiple*"
                                        InvoiceDetail("ClientQtyOnInvoice") = CInt(InvoiceDetail("ClientQtyOnInvoice")) + 1
                                    End If
                                End If
                            End If
                        Next
                    Next
                End If
                _view.TransactionList = ds
            Else
                ' Nothing, not an empty DataSet, tells the view that no invoice matched.
                _view.TransactionList = Nothing
            End If

            If .Connection.State <> ConnectionState.Closed Then .Connection.Close()
        End With
        cmd = Nothing

    End Sub

#End Region

#Region "Fill Extended Invoice Payments List"

    ''' <summary>
    ''' Fills TransactionList with one ExtendedInvoicePayments table of all ledger entries in the
    ''' range, newest first. It then adds ClientQtyOnInvoice and referenced-client summaries for the
    ''' invoice rows. Fragments are appended to the WHERE in this order: client access, status, then
    ''' ORDER BY, which has to come last.
    ''' </summary>
    Public Sub FillExtendedInvoicesPaymentsList(showDeleted As Boolean)

        Dim sqlByInvoicePayments As String = String.Empty
        Dim cmd As IDbCommand = Config.getDBCommand()

        sqlByInvoicePayments = sqlExtendedInvoicePayments
        AddDateRangeParameters(cmd)
        If PermissionsManager.HasPermission4000() = False Then
            sqlByInvoicePayments += sqlByFilteredByUser
            _view.ShowFlyout()
        End If
        If Not showDeleted Then
            sqlByInvoicePayments += sqlByInvoiceStatus
        End If
        sqlByInvoicePayments += sqlExtendedInvoicePaymentsOrderByClause

        'References
        'http://msdn.microsoft.com/en-us/library/s069fxws(v=vs.71).aspx
        'http://www.dreamincode.net/forums/post/1037853/
        Dim ds As New DataSet
        Dim dt As DataTable = Nothing
        Dim dr As IDataReader
        With cmd
            .CommandType = CommandType.Text
            .CommandText = sqlByInvoicePayments
            .Connection.Open()

            dr = .ExecuteReader(CommandBehavior.CloseConnection)

            Dim dtr As DataRow
            Dim Values(0) As Object
            While dr.Read
                If dt Is Nothing Then
                    dt = New DataTable("ExtendedInvoicePayments")

                    Dim schemaTable As DataTable = dr.GetSchemaTable()
                    For Each row As DataRow In schemaTable.Rows
                        dt.Columns.Add(row("ColumnName").ToString, Type.GetType(row("DataType").ToString()))
                    Next
                End If
                dtr = dt.NewRow()
                ReDim Values(dt.Columns.Count - 1)
                dr.GetValues(Values)
                dtr.ItemArray = Values
                dt.Rows.Add(dtr)
            End While

            If Not dt Is Nothing Then
                ds.Tables.Add(dt)
                ' The DataSet is given to the view here, before the step below adds and fills
                ' ClientQtyOnInvoice.
                _view.TransactionList = ds
            Else
                _view.TransactionList = Nothing
            End If

            If .Connection.State <> ConnectionState.Closed Then .Connection.Close()
        End With

        ' Only Invoice rows are listed. With no table or no invoice rows, the list is empty and
        ' the follow-up query is skipped, leaving the table without a ClientQtyOnInvoice column.
        Dim GLGUIDListString = GetInvoiceGLGuidList(dt)
        If GLGUIDListString <> "" Then
            ' The command still carries the date parameters, which this query does not use.
            cmd.CommandText = String.Format(sqlGLReferenceToClientGUID, GLGUIDListString)
            cmd.Connection.Open()
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Dim dtReferenceToClientGUID As DataTable = Nothing
            Dim dtrReferenceToClientGUID As DataRow
            Dim ValuesReferenceToClientGUID(0) As Object
            While dr.Read
                If dtReferenceToClientGUID Is Nothing Then
                    dtReferenceToClientGUID = New DataTable("RefGLGUID")

                    Dim schemaTable As DataTable = dr.GetSchemaTable()
                    For Each row As DataRow In schemaTable.Rows
                        dtReferenceToClientGUID.Columns.Add(row("ColumnName").ToString, Type.GetType(row("DataType").ToString()))
                    Next
                End If

                dtrReferenceToClientGUID = dtReferenceToClientGUID.NewRow()
                ReDim ValuesReferenceToClientGUID(dtReferenceToClientGUID.Columns.Count - 1)
                dr.GetValues(ValuesReferenceToClientGUID)
                dtrReferenceToClientGUID.ItemArray = ValuesReferenceToClientGUID
                dtReferenceToClientGUID.Rows.Add(dtrReferenceToClientGUID)
            End While
            If Not dtReferenceToClientGUID Is Nothing Then

                ' Added only when at least one referenced client was read.
                ds.Tables("ExtendedInvoicePayments").Columns.Add("ClientQtyOnInvoice", Type.GetType("System.Int32"))

                For Each InvoiceDetail As DataRow In ds.Tables("ExtendedInvoicePayments").Rows
                    ' Every row starts at 0, payments and refunds included, but only Invoice rows
                    ' can match, since only their GUIDs were queried.
                    InvoiceDetail("ClientQtyOnInvoice") = 0

                    For Each RefItemDetail As DataRow In dtReferenceToClientGUID.Rows
                        If Object.Equals(InvoiceDetail("GLGUID"), RefItemDetail("GLGUID")) Then
                            ' Client may already hold the GLReferenceToClientGUID name from the
                            ' query. For such a row, the first referenced client that differs sets
                            ' '*Multiple*' with a count of 1, while a matching name leaves it
                            ' unchanged. Rows with no Client follow the same steps as in
                            ' FillInvoicesList.
                            If IsDBNull(InvoiceDetail("Client")) AndAlso CInt(InvoiceDetail("ClientQtyOnInvoice")) = 0 Then
                                InvoiceDetail("Client") = RefItemDetail("Client")
                                InvoiceDetail("ClientQtyOnInvoice") = 1
                            Else
                                If Not Object.Equals(InvoiceDetail("Client"), RefItemDetail("Client")) Then
                                    InvoiceDetail("Client") = "*Multiple*"
                                    InvoiceDetail("ClientQtyOnInvoice") = CInt(InvoiceDetail("ClientQtyOnInvoice")) + 1
                                End If
                            End If
                        End If
                    Next
                Next

            End If
            If cmd.Connection.State <> ConnectionState.Closed Then cmd.Connection.Close()
            cmd = Nothing
        End If

    End Sub
#End Region
#Region "GetGuidList"
    ''' <summary>
    ''' Quotes each InvoiceGUID and joins them with commas for the IN list, so two rows give 'g1',
    ''' 'g2'. A missing or empty table gives an empty string.
    ''' </summary>
    Private Function GetGuidList(ByVal dt As DataTable) As String

        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then Return ""

        Dim outVar As String = ""

        For Each dr As DataRow In dt.Rows
            If outVar.Length > 0 Then outVar = outVar & ", "
            outVar &= "'" & dr("InvoiceGUID").ToString & "'"
        Next
        GetGuidList = outVar
    End Function
    ''' <summary>
    ''' Works like GetGuidList but reads GLGUID and keeps only rows whose TransactionType is
    ''' 'Invoice'. The result can therefore be empty even when the table has rows.
    ''' </summary>
    Private Function GetInvoiceGLGuidList(ByVal dt As DataTable) As String

        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then Return ""

        Dim outVar As String = ""

        For Each dr As DataRow In dt.Rows
            If dr("TransactionType").ToString = "Invoice" Then
                If outVar.Length > 0 Then outVar = outVar & ", "
                outVar &= "'" & dr("GLGUID").ToString & "'"
            End If
        Next
        GetInvoiceGLGuidList = outVar
    End Function
    ''' <summary>
    ''' Clears the command's parameters first, so calling it again cannot add duplicates. A FromDate
    ''' or ToDate of Nothing is sent as DBNull, and the range comparisons then match no rows.
    ''' </summary>
    Private Sub AddDateRangeParameters(ByVal cmd As IDbCommand)
        cmd.Parameters.Clear()
        Dim fromDateParameter As IDbDataParameter = cmd.CreateParameter()
        fromDateParameter.ParameterName = "@FromDate"
        fromDateParameter.Value = If(CObj(_view.FromDate), DBNull.Value)
        cmd.Parameters.Add(fromDateParameter)
        Dim toDateParameter As IDbDataParameter = cmd.CreateParameter()
        toDateParameter.ParameterName = "@ToDate"
        toDateParameter.Value = If(CObj(_view.ToDate), DBNull.Value)
        cmd.Parameters.Add(toDateParameter)
    End Sub
#End Region
#Region "Fill Payments List"

    ''' <summary>
    ''' Fills TransactionList with a Payments table of payments and refunds in the range and a child
    ''' Invoices table of the invoices those payments were applied to. When no payment matches,
    ''' TransactionList is Nothing and the invoice query is skipped.
    ''' </summary>
    Public Sub FillPaymentsList(showDeleted As Boolean)

        Dim sqlByPayments As String = String.Empty
        Dim cmd As IDbCommand = Config.getDBCommand()
        Dim dr As IDataReader

        sqlByPayments = sqlPaymentsString
        AddDateRangeParameters(cmd)
        If PermissionsManager.HasPermission4000() = False Then
            sqlByPayments += sqlByFilteredByUser
            _view.ShowFlyout()
        End If
        ' When deleted rows are hidden, the status filter follows the client filter; both extend
        ' the HAVING of sqlPaymentsString.
        If Not showDeleted Then sqlByPayments += sqlByInvoiceStatus

        With cmd
            .CommandType = CommandType.Text
            .CommandText = sqlByPayments
            .Connection.Open()

            dr = .ExecuteReader(CommandBehavior.CloseConnection)

            'References
            'http://msdn.microsoft.com/en-us/library/s069fxws(v=vs.71).aspx
            'http://www.dreamincode.net/forums/post/1037853/
            Dim ds As New DataSet
            Dim dt As DataTable = Nothing
            Dim dtPay As DataTable = Nothing
            Dim dtr As DataRow
            Dim Values(0) As Object
            Dim dtrPay As DataRow
            Dim ValuesPay(0) As Object

            While dr.Read
                If dt Is Nothing Then
                    dt = New DataTable("Payments")
                    'fetch scheme information from datareader
                    Dim schemaTable As DataTable = dr.GetSchemaTable()
                    For Each row As DataRow In schemaTable.Rows
                        dt.Columns.Add(row("ColumnName").ToString, Type.GetType(row("DataType").ToString()))
                    Next
                End If
                dtr = dt.NewRow()
                ReDim Values(dt.Columns.Count - 1)
                dr.GetValues(Values)
                dtr.ItemArray = Values
                dt.Rows.Add(dtr)
            End While

            'Processing Payments

            If Not dt Is Nothing Then
                ds.Tables.Add(dt)
                ' Closed before the next Open on the same command, which would throw on an open
                ' connection.
                .Connection.Close()
                sqlByPayments = sqlPaymentsInvoices
                ' The invoice query gets only the client filter, in the variant keyed on
                ' GeneralLedger_2.
                If PermissionsManager.HasPermission4000() = False Then sqlByPayments += sqlByFilteredByUser_PaymentsList
                .CommandText = sqlByPayments
                .Connection.Open()
                dr = .ExecuteReader(CommandBehavior.CloseConnection)

                While dr.Read
                    If dtPay Is Nothing Then
                        ' Named Invoices although it comes from sqlPaymentsInvoices; it holds one
                        ' row per payment allocation and carries the payment's GLGUID.
                        dtPay = New DataTable("Invoices")

                        'fetch scheme information from datareader
                        Dim schemaTable As DataTable = dr.GetSchemaTable()
                        For Each row As DataRow In schemaTable.Rows
                            dtPay.Columns.Add(row("ColumnName").ToString, Type.GetType(row("DataType").ToString()))
                        Next
                    End If

                    dtrPay = dtPay.NewRow()
                    ReDim ValuesPay(dtPay.Columns.Count - 1)
                    dr.GetValues(ValuesPay)
                    dtrPay.ItemArray = ValuesPay
                    dtPay.Rows.Add(dtrPay)
                End While

                If Not dtPay Is Nothing Then
                    ds.Tables.Add(dtPay)
                    ' Links each payment to the invoices it paid through the payment's GLGUID.
                    ' Created without constraints: an invoice paid by a payment that the filters
                    ' above leave out (deleted or voided, or another client's) has no parent row.
                    ds.Relations.Add("Invoices", ds.Tables("Payments").Columns("GLGUID"), ds.Tables("Invoices").Columns("GLGUID"), False)
                End If

                ' Given to the view whether or not any allocation was found; without one, the set
                ' holds only Payments and no relation.
                _view.TransactionList = ds

            Else
                _view.TransactionList = Nothing
            End If

            If .Connection.State <> ConnectionState.Closed Then .Connection.Close()

        End With

        cmd = Nothing

    End Sub

#End Region

#End Region

#End Region

End Class
