Namespace vellaLix.Data

    ''' <summary>
    ''' Links an appointment, held as a bare Guid, to an online-booking status held as an integer
    ''' code.
    ''' </summary>
    Public Class OnlineBooking
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property OnlineBookingGUID As Guid
        Public Property AppointmentGUID As Guid
        Public Property OnlineBookingStatusID As Integer
    End Class

End Namespace
