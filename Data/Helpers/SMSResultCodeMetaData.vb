Namespace vellaLix.Data

    ''' <summary>The SMS result codes and the text shown for each.</summary>
    Public Class SMSResultCodeMetaData

        Public Shared ReadOnly Property Values As Array
            Get
                ' GetValues returns the members sorted by value: 0, 1, 2, 3, 4, 7, 10.
                Return [Enum].GetValues(GetType(SMSResultCode))
            End Get
        End Property

        ''' <summary>
        ''' A code with no member here, such as 5, falls through to Case Else and reads "Unknown
        ''' (5)".
        ''' </summary>
        Public Shared Function GetDescription(code As SMSResultCode) As String
            Select Case code
                Case SMSResultCode.NotProcessed
                    Return "Not processed"
                Case SMSResultCode.Queued
                    Return "Queued"
                Case SMSResultCode.Sent
                    Return "Sent"
                Case SMSResultCode.Accepted
                    Return "Accepted by the network"
                Case SMSResultCode.Delivered
                    Return "Delivered"
                Case SMSResultCode.Undelivered
                    Return "Not delivered"
                Case SMSResultCode.Expired
                    Return "Expired"
                Case Else
                    ' CInt shows the raw number, so an unmapped code can still be told apart from
                    ' others.
                    Return "Unknown (" & CInt(code).ToString() & ")"
            End Select
        End Function

    End Class

End Namespace
