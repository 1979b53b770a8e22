Namespace vellaLix.Data

    ''' <summary>Medicare claims (MedicareClaimHistory) and the invoice items claimed.</summary>
    Public Class vwMedicareClaims

        ''' <summary>
        ''' The claims of invoices dated from fromDate to before toDate (yyyy-MM-dd; both empty: every
        ''' claim), newest first: MedicareClaimHistoryGUID, ClaimID, ClaimStatus, ClaimAmount, CannotResubmit,
        ''' InvoiceItem, InvoiceGUID, InvoiceGLID, InvoiceDate, ClientFirstLastName, PaymentGUID.
        ''' </summary>
        Public Shared Function GetMedicareClaims(fromDate As String, toDate As String) As XPView
            Dim view As New XPView(New Session(XpoDefault.DataLayer), GetType(MedicareClaimHistory))
            view.AddProperty("MedicareClaimHistoryGUID", "MedicareClaimHistoryGUID")
            view.AddProperty("ClaimID", "ClaimID")
            view.AddProperty("ClaimStatus", "ClaimStatus")
            view.AddProperty("ClaimAmount", "ClaimAmount")
            view.AddProperty("CannotResubmit", "CannotResubmit")
            view.AddProperty("InvoiceItem", "InvoiceItem")
            view.AddProperty("InvoiceGUID", "Invoice")
            view.AddProperty("InvoiceGLID", "Invoice.GLID")
            view.AddProperty("InvoiceDate", "Invoice.GLTransactionDateTime")
            view.AddProperty("ClientFirstLastName", "Invoice.Client.ClientFirstLastName")
            view.AddProperty("PaymentGUID", "Payment")
            If Not String.IsNullOrEmpty(fromDate) Then
                view.Criteria = CriteriaOperator.Parse("Invoice.GLTransactionDateTime >= ? And Invoice.GLTransactionDateTime < ?",
                                                       Query.ParseDate(fromDate), Query.ParseDate(toDate))
            End If
            view.Sorting.Add(New SortProperty("Invoice.GLTransactionDateTime", DevExpress.Xpo.DB.SortingDirection.Descending))
            Return view
        End Function

        ''' <summary>The items of an invoice, in item order: InvoiceItemGUID, InvoiceItemCode, InvoiceItemDescription, ItemQuantity, InvoiceItemSellPrice, ItemNettPrice, InvoiceItemRebateAmount, InvoiceItemResponseCode.</summary>
        Public Shared Function GetInvoiceItems(invoiceGUID As Guid) As XPView
            Dim view As New XPView(New Session(XpoDefault.DataLayer), GetType(InvoicesItems))
            For Each name In {"InvoiceItemGUID", "InvoiceItemCode", "InvoiceItemDescription", "ItemQuantity", "InvoiceItemSellPrice", "ItemNettPrice", "InvoiceItemRebateAmount", "InvoiceItemResponseCode"}
                view.AddProperty(name, name)
            Next
            view.Criteria = CriteriaOperator.Parse("GeneralLedger.GLGUID = ?", invoiceGUID)
            view.Sorting.Add(New SortProperty("ItemOrder", DevExpress.Xpo.DB.SortingDirection.Ascending))
            Return view
        End Function

    End Class

End Namespace
