Namespace vellaLix.Data

    ''' <summary>Invoices made out to third parties for a client.</summary>
    Public Class vwClientThirdPartyInvoices

        ''' <summary>
        ''' Invoices of third parties (ClientEntryTypeID 3) with an item for the client: GLGUID, GLID,
        ''' GLTransactionDateTime, ThirdPartyGUID, ThirdPartyName, GLAmount, InvoiceStatus; newest first.
        ''' </summary>
        Public Shared Function GetList(clientGUID As Guid) As XPView
            Dim view As New XPView(New Session(XpoDefault.DataLayer), GetType(GeneralLedger))
            view.AddProperty("GLGUID", "GLGUID")
            view.AddProperty("GLID", "GLID")
            view.AddProperty("GLTransactionDateTime", "GLTransactionDateTime")
            view.AddProperty("ThirdPartyGUID", "Client")
            view.AddProperty("ThirdPartyName", "Client.ClientFirstLastName")
            view.AddProperty("GLAmount", "GLAmount")
            view.AddProperty("InvoiceStatus", "InvoiceStatus")
            view.Criteria = CriteriaOperator.And(
                CriteriaOperator.Parse("GLTransactionTypeID = ? And Client.ClientEntryTypeID = ?", CInt(TransactionType.Invoice), CInt(ClientEntryType.ThirdParty)),
                New ContainsOperator("InvoicesItems", CriteriaOperator.Parse("InvoiceItemReferencedClientGUID = ?", clientGUID)))
            view.Sorting.Add(New SortProperty("GLTransactionDateTime", DevExpress.Xpo.DB.SortingDirection.Descending))
            Return view
        End Function

    End Class

End Namespace
