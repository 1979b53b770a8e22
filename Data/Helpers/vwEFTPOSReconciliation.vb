Namespace vellaLix.Data

    ''' <summary>The payments and refunds of a period, one row each, to reconcile with the EFTPOS terminal's report.</summary>
    Public Class vwEFTPOSReconciliation

        ''' <summary>
        ''' Payments (1) and refunds (3) not deleted or voided, from tname to before nname (yyyy-MM-dd), by
        ''' time: GLGUID, GLID, GLTransactionDateTime, GLTransactionTypeID, PaymentType, GLAmount,
        ''' ClientFirstName, ClientLastName. The ledger keeps no merchant, so every row belongs to the
        ''' practice's own terminal (merchantID).
        ''' </summary>
        Public Shared Function GetData(tname As String, nname As String, merchantID As String) As XPDataView
            Return Query.DataView(
                "SELECT gl.GLGUID, gl.GLID, gl.GLTransactionDateTime, gl.GLTransactionTypeID, pt.PaymentType, gl.GLAmount, c.FirstName, c.LastName " &
                "FROM GeneralLedger gl LEFT OUTER JOIN PaymentTypes pt ON pt.PaymentTypeGUID = gl.GLPaymentTypeGUID " &
                "LEFT OUTER JOIN Client c ON c.ClientGUID = gl.ClientGUID " &
                "WHERE gl.GLTransactionTypeID IN (1, 3) AND COALESCE(gl.InvoiceStatus, 0) NOT IN (5, 6) " &
                "AND gl.GLTransactionDateTime >= @p0 AND gl.GLTransactionDateTime < @p1 ORDER BY gl.GLTransactionDateTime",
                {Query.Column("GLGUID", GetType(Guid)), Query.Column("GLID", GetType(Integer)),
                 Query.Column("GLTransactionDateTime", GetType(Date)), Query.Column("GLTransactionTypeID", GetType(Integer)),
                 Query.Column("PaymentType", GetType(String)), Query.Column("GLAmount", GetType(Decimal)),
                 Query.Column("ClientFirstName", GetType(String)), Query.Column("ClientLastName", GetType(String))},
                Query.ParseDate(tname), Query.ParseDate(nname))
        End Function

    End Class

End Namespace
