Namespace vellaLix.Data

    ''' <summary>The payments and refunds of a period, totalled by payment type.</summary>
    Public Class vwDailyTransactionSummary

        ''' <summary>
        ''' Payments (1) and refunds (3) not deleted or voided, from tname to before nname (yyyy-MM-dd):
        ''' GLTransactionTypeID, PaymentType, TransactionCount, TotalAmount.
        ''' </summary>
        Public Shared Function GetData(tname As String, nname As String) As XPDataView
            Return Query.DataView(
                "SELECT gl.GLTransactionTypeID, pt.PaymentType, COUNT(*), SUM(gl.GLAmount) " &
                "FROM GeneralLedger gl LEFT OUTER JOIN PaymentTypes pt ON pt.PaymentTypeGUID = gl.GLPaymentTypeGUID " &
                "WHERE gl.GLTransactionTypeID IN (1, 3) AND COALESCE(gl.InvoiceStatus, 0) NOT IN (5, 6) " &
                "AND gl.GLTransactionDateTime >= @p0 AND gl.GLTransactionDateTime < @p1 " &
                "GROUP BY gl.GLTransactionTypeID, pt.PaymentType ORDER BY gl.GLTransactionTypeID, pt.PaymentType",
                {Query.Column("GLTransactionTypeID", GetType(Integer)), Query.Column("PaymentType", GetType(String)),
                 Query.Column("TransactionCount", GetType(Integer)), Query.Column("TotalAmount", GetType(Decimal))},
                Query.ParseDate(tname), Query.ParseDate(nname))
        End Function

    End Class

End Namespace
