Namespace vellaLix.Data

    ''' <summary>The invoices, not deleted or voided.</summary>
    Public Class vwInvoiceList

        ''' <summary>GLGUID, GLID, GLTransactionDateTime, ClientGUID, ClientFirstLastName, GLAmount, InvoiceStatus; by invoice number.</summary>
        Public Shared Function GetList() As XPView
            ' Rows are ledger entries, read in a new session on the default data layer.
            Dim view As New XPView(New Session(XpoDefault.DataLayer), GetType(GeneralLedger))
            view.AddProperty("GLGUID", "GLGUID")
            view.AddProperty("GLID", "GLID")
            view.AddProperty("GLTransactionDateTime", "GLTransactionDateTime")
            ' ClientGUID is mapped to the Client reference itself, not to a member of it, while
            ' ClientFirstLastName follows that reference.
            view.AddProperty("ClientGUID", "Client")
            view.AddProperty("ClientFirstLastName", "Client.ClientFirstLastName")
            view.AddProperty("GLAmount", "GLAmount")
            view.AddProperty("InvoiceStatus", "InvoiceStatus")
            ' Both conditions must hold: the transaction type is Invoice, and the status is
            ' neither VoidedInvoice nor VoidedByUser, with each enum passed as its integer value.
            view.Criteria = CriteriaOperator.Parse("GLTransactionTypeID = ? And Not InvoiceStatus In (?, ?)",
                                                   CInt(TransactionType.Invoice), CInt(InvoiceStatusType.VoidedInvoice), CInt(InvoiceStatusType.VoidedByUser))
            ' Sorting by GLID lists invoices by number rather than by transaction date.
            view.Sorting.Add(New SortProperty("GLID", DevExpress.Xpo.DB.SortingDirection.Ascending))
            Return view
        End Function

    End Class

End Namespace
