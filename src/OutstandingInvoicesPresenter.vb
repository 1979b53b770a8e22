' Lists every invoice that still has money owed, one row per invoice with its paid and outstanding
' amounts, using one fixed SQL query run through DataTableBuilder. Construction fills the view's
' client list. GetOutstandingInvoices adds a per-user client filter when the user lacks the
' all-clients permission and returns the resulting table.
Imports vellaLix.DTO
Imports vellaLix.Data
Imports System.Collections.Generic
Imports DevExpress.XtraEditors

Public Class OutstandingInvoicesPresenter
    ''' <summary>
    ''' Inner query a groups each type 2 invoice with its GeneralLedgerPayment rows and computes
    ''' OutstandingBalance as the rounded amount minus the rounded total paid. For example, 120.00
    ''' with payments of 50.00 and 20.00 gives 50.00. Because AND binds tighter than OR, HAVING
    ''' keeps two alternatives: invoices not in status 5 or 6 with a positive balance, or invoices
    ''' below status 5 with a positive amount and no payment rows. The outer join back to
    ''' GeneralLedger adds notes and the printed flag.
    ''' </summary>
    Private Const STR_SELECTInvoices As String = "SELECT a.GLGUID, a.ClientGUID, a.InvoiceDate, a.InvoicePractitionerID, a.LocationID, a.GLID, a.InvoiceAmount, a.AmountPaid, a.OutstandingBalance, a.InvoiceStatus," _
                                               & " a.ClientEntryTypeID, GeneralLedger_1.GLTransactionNotes, (SELECT TOP (1) InvoiceItemReferencedClientGUID FROM InvoicesItems WHERE (GLGUID = a.GLGUID) " _
                                               & "AND (InvoiceItemReferencedClientGUID IS NOT NULL)) AS GLReferenceToClientGUID, GeneralLedger_1.InvoicePrinted FROM (SELECT GeneralLedger.GLGUID, GeneralLedger.ClientGUID, GeneralLedger.GLReferenceToClientGUID, " _
                                               & "GeneralLedger.GLTransactionDateTime AS InvoiceDate, GeneralLedger.GLPractitionerID AS InvoicePractitionerID, GeneralLedger.GLLocationID AS LocationID, GeneralLedger.GLID, " _
                                               & "ROUND(GeneralLedger.GLAmount, 2) AS InvoiceAmount, ROUND(SUM(COALESCE (GeneralLedgerPayment.AmountPaid, 0)), 2) AS AmountPaid, " _
                                               & "ROUND(GeneralLedger.GLAmount, 2) - ROUND(SUM(COALESCE(GeneralLedgerPayment.AmountPaid, 0)), 2) AS OutstandingBalance, GeneralLedger.InvoiceStatus, Client.ClientEntryTypeID" _
                                               & " FROM GeneralLedger INNER JOIN Client ON GeneralLedger.ClientGUID = Client.ClientGUID LEFT OUTER JOIN GeneralLedgerPayment ON GeneralLedger.GLGUID" _
                                               & " = GeneralLedgerPayment.GLPaymentForGLGUID GROUP BY GeneralLedger.GLGUID, GeneralLedger.ClientGUID, GeneralLedger.GLReferenceToClientGUID, " _
                                               & "GeneralLedger.GLTransactionTypeID, GeneralLedger.GLAmount, GeneralLedger.GLTransactionDateTime," _
                                               & " GeneralLedger.InvoiceStatus, GeneralLedgerPayment.GLPaymentForGLGUID, GeneralLedger.GLPractitionerID, GeneralLedger.GLLocationID," _
                                               & " GeneralLedger.GLID, Client.ClientEntryTypeID HAVING (GeneralLedger.GLTransactionTypeID = 2) AND " _
                                               & "(GeneralLedger.InvoiceStatus <> 5 AND GeneralLedger.InvoiceStatus <> 6) AND (ROUND(GeneralLedger.GLAmount, 2) " _
                                               & "- ROUND(SUM(COALESCE (GeneralLedgerPayment.AmountPaid, 0)), 2) > 0) OR (GeneralLedger.GLTransactionTypeID = 2) AND (GeneralLedger.InvoiceStatus < 5) AND (GeneralLedger.GLAmount > 0) AND " _
                                               & "(GeneralLedgerPayment.GLPaymentForGLGUID IS NULL)) AS a INNER JOIN GeneralLedger AS GeneralLedger_1 ON a.GLGUID = GeneralLedger_1.GLGUID"
    Private ReadOnly _view As IOutstandingInvoices

    Sub New(ByVal view As IOutstandingInvoices)
        _view = view

        Init()
    End Sub
    ''' <summary>
    ''' This parameterless constructor is private, so instances can only be created with a view.
    ''' </summary>
    Private Sub New()

    End Sub

    Private Sub Init()
        GetClientList()
    End Sub

    Private Sub GetClientList()
        _view.ClientList = PermissionsManager.ClientList(False, False, True, False, True)
    End Sub

    Public Function GetOutstandingInvoices() As DataTable
        Dim dtb As DataTableBuilder = New DataTableBuilder()

        Try
            Dim invoicesSQL As String = STR_SELECTInvoices

            'add permission check here for client list
            If Not PermissionsManager.HasPermission(PermissionCodes.AllClients) Then
                ' The query constant ends after its join with no WHERE, so this filter becomes the
                ' outer query's only WHERE. It limits rows to clients the user can access with
                ' Demographics above zero, and single quotes in the user ID are doubled.
                invoicesSQL += String.Format(" WHERE a.ClientGUID IN (SELECT ClientGUID FROM ClientAccess WHERE UserID = '{0}' AND Demographics > 0)",
                                             Convert.ToString(_view.UserID).Replace("'", "''"))
                _view.ShowFlyout()
            End If

            Return dtb.GetDataTableReport(invoicesSQL)
        Catch ex As Exception
            ' Errors from building or running the query are shown to the user and Nothing is
            ' returned, so callers must handle a missing table.
            XtraMessageBox.Show(ex.Message, "GetOutstandingInvoices")
            Return Nothing
        End Try

    End Function

End Class
