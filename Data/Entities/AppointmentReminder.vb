Namespace vellaLix.Data

    ''' <summary>Reminder flags of one appointment; the key is the appointment's GUID (GetObjectByKey(Of AppointmentReminder)(appointmentGUID)).</summary>
    Public Class AppointmentReminder
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key> Public Property AppointmentGUID As Guid
        Public Property AppointmentSMSReminder As Boolean
        Public Property AppointmentSMSReminderSent As Boolean
        Public Property AppointmentEmailReminder As Boolean
        Public Property AppointmentEmailReminderSent As Boolean
        Public Property AppointmentPhoneReminder As Boolean
        Public Property AppointmentPhoneReminderSent As Boolean

        Private _appointment As Appointments
        ''' <summary>The appointment; setting it sets the key AppointmentGUID.</summary>
        <NonPersistent> Public Property Appointment As Appointments
            Get
                ' A lookup that finds nothing leaves the cache Nothing, so the next read queries
                ' again; a key of Guid.Empty never queries.
                If _appointment Is Nothing AndAlso AppointmentGUID <> Guid.Empty Then
                    _appointment = Session.GetObjectByKey(Of Appointments)(AppointmentGUID)
                End If
                Return _appointment
            End Get
            Set(value As Appointments)
                _appointment = value
                If value Is Nothing Then
                    AppointmentGUID = Guid.Empty
                Else
                    ' A new appointment gets its GUID here, before it is saved, so both rows carry
                    ' the same key from the start.
                    If value.AppointmentGUID = Guid.Empty Then value.AppointmentGUID = Guid.NewGuid()
                    AppointmentGUID = value.AppointmentGUID
                End If
            End Set
        End Property

        ''' <summary>True when a flag differs from the stored row, or when there is no stored row yet.</summary>
        Public Function HasChanges() As Boolean
            ' A separate session on the shared data layer reads the row as saved, because the
            ' object's own session would hand back this same object with its unsaved edits.
            Using stored As New Session(XpoDefault.DataLayer)
                Dim s = stored.GetObjectByKey(Of AppointmentReminder)(AppointmentGUID)
                ' A reminder that has not been saved yet counts as changed.
                If s Is Nothing Then Return True
                ' One differing flag out of the six is enough; for example, a stored
                ' SMSReminderSent of False against True here returns True.
                Return s.AppointmentSMSReminder <> AppointmentSMSReminder OrElse s.AppointmentSMSReminderSent <> AppointmentSMSReminderSent OrElse
                       s.AppointmentEmailReminder <> AppointmentEmailReminder OrElse s.AppointmentEmailReminderSent <> AppointmentEmailReminderSent OrElse
                       s.AppointmentPhoneReminder <> AppointmentPhoneReminder OrElse s.AppointmentPhoneReminderSent <> AppointmentPhoneReminderSent
            End Using
        End Function
    End Class

End Namespace
