Imports MPLicense

Module PaymentHelper

    ''' <summary>
    ''' LocationID -1 means no location, so the global counters are used. A transaction type other
    ''' than payment, refund or credit returns 0, the Integer default.
    ''' </summary>
    Public Function GetNextTransactionID(ByVal TType As Data.TransactionType, Optional ByVal LocationID As Integer = -1) As Integer
        If LocationID = -1 Then
            Select Case TType
                Case Data.TransactionType.PAYMENT
                    Return Config.GetNextPaymentID
                Case Data.TransactionType.REFUND
                    Return Config.GetNextRefundID
                Case Data.TransactionType.Credit
                    Return Config.GetNextCreditID
                Case Else

            End Select
        Else
            Select Case TType
                Case Data.TransactionType.PAYMENT
                    Return Config.GetNextPaymentIDByLocationID(LocationID)
                Case Data.TransactionType.REFUND
                    Return Config.GetNextRefundIDByLocationID(LocationID)
                Case Data.TransactionType.Credit
                    Return Config.GetNextCreditIDByLocationID(LocationID)
            End Select

        End If

    End Function

End Module
