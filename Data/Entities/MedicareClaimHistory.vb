Namespace vellaLix.Data

    ''' <summary>
    ''' One claim against an invoice line. Invoice and Payment are GeneralLedger references stored
    ''' in columns of those names, while the item is kept as a bare Guid that XPO does not resolve
    ''' to an object.
    ''' </summary>
    Public Class MedicareClaimHistory
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property MedicareClaimHistoryGUID As Guid
        ''' <summary>The invoice claimed.</summary>
        Public Property Invoice As GeneralLedger
        ''' <summary>The payment made for the claim.</summary>
        Public Property Payment As GeneralLedger
        ''' <summary>The InvoicesItems row claimed.</summary>
        Public Property InvoiceItem As Guid
        Public Property ClaimID As String
        Public Property ClaimStatus As String
        Public Property ClaimAmount As Decimal
        Public Property CannotResubmit As Boolean
    End Class

End Namespace
