Namespace vellaLix.Data

    ''' <summary>Health fund claims (invoices made out with a health fund) of a period, to reconcile with HealthPoint.</summary>
    Public Class vwHealthPointClaimsReconciliation

        Private Const PaidSql As String = "COALESCE((SELECT SUM(p.AmountPaid) FROM GeneralLedgerPayment p WHERE p.GLPaymentForGLGUID = gl.GLGUID), 0)"

        ''' <summary>
        ''' Invoices with a health fund, not deleted or voided, from fromDate to before toDate (yyyy-MM-dd),
        ''' by date; with unpaid only those not fully paid: GLGUID, GLID, GLTransactionDateTime,
        ''' ClientFirstName, ClientLastName, HealthFund, ClaimAmount (the items' rebates), GLAmount, AmountPaid.
        ''' The ledger keeps no merchant, so every row belongs to the practice's own terminal (merchantID).
        ''' </summary>
        Public Shared Function GetClaimsData(fromDate As String, toDate As String, merchantID As String, unpaid As Boolean) As XPDataView
            Return Query.DataView(
                "SELECT gl.GLGUID, gl.GLID, gl.GLTransactionDateTime, c.FirstName, c.LastName, hf.HealthFund, " &
                "COALESCE((SELECT SUM(ii.InvoiceItemRebateAmount) FROM InvoicesItems ii WHERE ii.GLGUID = gl.GLGUID), 0), gl.GLAmount, " & PaidSql & " " &
                "FROM GeneralLedger gl INNER JOIN HealthFund hf ON hf.HealthFundGUID = gl.HealthFund " &
                "LEFT OUTER JOIN Client c ON c.ClientGUID = gl.ClientGUID " &
                "WHERE gl.GLTransactionTypeID = 2 AND COALESCE(gl.InvoiceStatus, 0) NOT IN (5, 6) " &
                "AND gl.GLTransactionDateTime >= @p0 AND gl.GLTransactionDateTime < @p1 " &
                "AND (@p2 = 0 OR " & PaidSql & " < gl.GLAmount) ORDER BY gl.GLTransactionDateTime",
                {Query.Column("GLGUID", GetType(Guid)), Query.Column("GLID", GetType(Integer)),
                 Query.Column("GLTransactionDateTime", GetType(Date)), Query.Column("ClientFirstName", GetType(String)),
                 Query.Column("ClientLastName", GetType(String)), Query.Column("HealthFund", GetType(String)),
                 Query.Column("ClaimAmount", GetType(Decimal)), Query.Column("GLAmount", GetType(Decimal)),
                 Query.Column("AmountPaid", GetType(Decimal))},
                Query.ParseDate(fromDate), Query.ParseDate(toDate), If(unpaid, 1, 0))
        End Function

    End Class

End Namespace
