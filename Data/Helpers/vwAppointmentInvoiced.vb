Namespace vellaLix.Data

    ''' <summary>
    ''' Whether an appointment is on an invoice or a quote: an item of a ledger row of that type, not
    ''' deleted or voided (InvoiceStatus 5, 6), refers to the appointment.
    ''' </summary>
    Public Class vwAppointmentInvoiced

        Private Const LinkedSql As String =
            "SELECT gl.GLGUID FROM InvoicesItems ii INNER JOIN GeneralLedger gl ON gl.GLGUID = ii.GLGUID " &
            "WHERE ii.InvoiceItemAppointmentGUID = @p0 AND COALESCE(gl.InvoiceStatus, 0) <> 5 AND COALESCE(gl.InvoiceStatus, 0) <> 6"

        ''' <summary>The invoice or quote the appointment is on; Guid.Empty when none.</summary>
        Public Shared Function GetGLGUID(appointmentGUID As Guid) As Guid
            Dim value = Query.Scalar(LinkedSql & " AND (gl.GLTransactionTypeID = 2 OR gl.GLTransactionTypeID = 5) ORDER BY gl.GLTransactionDateTime DESC", appointmentGUID)
            If value Is Nothing Then Return Guid.Empty
            Return CType(value, Guid)
        End Function

        Public Shared Function GetIsInvoiced(appointmentGUID As String) As Boolean
            Return IsLinked(appointmentGUID, TransactionType.Invoice)
        End Function

        Public Shared Function GetIsLinkedToQuote(appointmentGUID As String) As Boolean
            Return IsLinked(appointmentGUID, TransactionType.Quote)
        End Function

        Private Shared Function IsLinked(appointmentGUID As String, type As TransactionType) As Boolean
            Return Query.Rows(LinkedSql & " AND gl.GLTransactionTypeID = @p1", New Guid(appointmentGUID), CInt(type)).Length > 0
        End Function

    End Class

End Namespace
