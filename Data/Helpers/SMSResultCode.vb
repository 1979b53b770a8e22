Namespace vellaLix.Data

    ''' <summary>
    ''' Delivery state of a sent SMS, as the providers report it (Contacts.SMSResult): SMSGlobal's and SMS
    ''' Central's three-digit codes and MessageMedia's numbers share these values.
    ''' </summary>
    Public Enum SMSResultCode
        NotProcessed = 0
        Queued = 1
        Sent = 2
        Accepted = 3
        Delivered = 4
        Undelivered = 7
        Expired = 10
    End Enum

End Namespace
