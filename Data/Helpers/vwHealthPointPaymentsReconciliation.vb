Namespace vellaLix.Data

    ''' <summary>Payments of health fund claims in a period, to reconcile with HealthPoint.</summary>
    Public Class vwHealthPointPaymentsReconciliation

        ''' <summary>
        ''' Payments (not deleted or voided) from fromDate to before toDate (yyyy-MM-dd) paying invoices made
        ''' out with a health fund, by date: GLGUID, GLID, GLTransactionDateTime, InvoiceGLID, ClientFirstName,
        ''' ClientLastName, HealthFund, PaymentType, AmountPaid. The ledger keeps no merchant, so every row
        ''' belongs to the practice's own terminal (merchantID).
        ''' </summary>
        Public Shared Function GetPaymentsData(fromDate As String, toDate As String, merchantID As String) As XPDataView
            Return Query.DataView(
                "SELECT pay.GLGUID, pay.GLID, pay.GLTransactionDateTime, inv.GLID, c.FirstName, c.LastName, hf.HealthFund, pt.PaymentType, p.AmountPaid " &
                "FROM GeneralLedgerPayment p INNER JOIN GeneralLedger pay ON pay.GLGUID = p.GLGUID " &
                "INNER JOIN GeneralLedger inv ON inv.GLGUID = p.GLPaymentForGLGUID " &
                "INNER JOIN HealthFund hf ON hf.HealthFundGUID = inv.HealthFund " &
                "LEFT OUTER JOIN Client c ON c.ClientGUID = pay.ClientGUID " &
                "LEFT OUTER JOIN PaymentTypes pt ON pt.PaymentTypeGUID = pay.GLPaymentTypeGUID " &
                "WHERE pay.GLTransactionTypeID = 1 AND COALESCE(pay.InvoiceStatus, 0) NOT IN (5, 6) " &
                "AND pay.GLTransactionDateTime >= @p0 AND pay.GLTransactionDateTime < @p1 ORDER BY pay.GLTransactionDateTime",
                {Query.Column("GLGUID", GetType(Guid)), Query.Column("GLID", GetType(Integer)),
                 Query.Column("GLTransactionDateTime", GetType(Date)), Query.Column("InvoiceGLID", GetType(Integer)),
                 Query.Column("ClientFirstName", GetType(String)), Query.Column("ClientLastName", GetType(String)),
                 Query.Column("HealthFund", GetType(String)), Query.Column("PaymentType", GetType(String)),
                 Query.Column("AmountPaid", GetType(Decimal))},
                Query.ParseDate(fromDate), Query.ParseDate(toDate))
        End Function

    End Class

End Namespace
