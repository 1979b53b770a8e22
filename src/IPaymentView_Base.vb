''' <summary>
''' Base contract inherited by IPaymentView: a read-only current user and an editable payment
''' record.
''' </summary>
Public Interface IPaymentView_Base

    ReadOnly Property CurrentUser() As Data.Users
    Property Payment() As Data.GeneralLedger

End Interface
