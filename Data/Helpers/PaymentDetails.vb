Namespace vellaLix.Data

    ''' <summary>What a payment or refund is made of, handed to the presenters that create it.</summary>
    Public Class PaymentDetails
        Public Property Amount As Decimal
        Public Property ClientEntryTypeID As Integer
        ''' <summary>The ledger row the payment or refund is made against.</summary>
        Public Property GLRecord As GeneralLedger
        Public Property LocationID As Integer
        ''' <summary>The payment type (PaymentTypes.PaymentTypeGUID).</summary>
        Public Property Method As Guid
        Public Property PractitionerID As Integer
    End Class

End Namespace
