Imports MPLicense

Module PaymentHelper

    ''' <summary>
    ''' LocationID -1 means no location, so the global counters are used. A transaction type other
    ''' than payment or refund returns 0, the Integer default.
    ''' </summary>
    Public Function GetNextTransactionID(ByVal TType As Data.TransactionType, Optional ByVal LocationID As Integer = -1) As Integer
        If LocationID = -1 Then
            Select Case TType
                Case Data.TransactionType.PAYMENT
                    Return Config.GetNextPaymentID
                Case Data.TransactionType.REFUND
                    Return Config.GetNextRefundID
                Case Else

            End Select
        Else
            Select Case TType
                Case Data.TransactionType.PAYMENT
                    Return Config.GetNextPaymentIDByLocationID(LocationID)
                Case Data.TransactionType.REFUND
                    Return Config.GetNextRefundIDByLocationID(LocationID)
            End Select

        End If

    End Function

End Module
