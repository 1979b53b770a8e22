Namespace vellaLix.Data

    ''' <summary>
    ''' One record of a sent reminder; client and appointment are plain GUID columns, not
    ''' references, and the start time has its own column, so the record stays as written when the
    ''' appointment later changes.
    ''' </summary>
    Public Class AutoReminderHistory
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property AutoReminderHistoryGUID As Guid
        Public Property InternalSessionID As Guid
        Public Property ClientGUID As Guid
        Public Property AppointmentGUID As Guid
        Public Property AppointmentStartTime As Date
        Public Property NotificationType As String
        Public Property SentTo As String
        Public Property SendDateTime As Date
        Public Property SMSResultCode As SMSResultCode
    End Class

End Namespace
