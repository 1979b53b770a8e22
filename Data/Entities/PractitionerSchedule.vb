Namespace vellaLix.Data

    ''' <summary>One block of a practitioner's working hours, as the schedule's scheduler storage binds it.</summary>
    Public Class PractitionerSchedule
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property PractitionerScheduleGUID As Guid
        Public Property PractitionerID As Integer
        Public Property Start As Date
        Public Property [End] As Date
    End Class

End Namespace
