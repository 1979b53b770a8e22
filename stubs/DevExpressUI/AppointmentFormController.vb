' Stand-in for DevExpress.XtraScheduler.UI.AppointmentFormController: our own plain code, not the library.

Namespace DevExpress.XtraScheduler.UI

    ''' <summary>
    ''' Edits one appointment through a copy. Start, End, AllDay and ResourceId read and write the
    ''' copy (EditedAppointmentCopy); SourceAppointment is left alone until ApplyChanges.
    ''' </summary>
    Public Class AppointmentFormController

        Private ReadOnly _control As SchedulerControl
        Private ReadOnly _source As Appointment
        Private ReadOnly _copy As Appointment

        Public Sub New(control As SchedulerControl, apt As Appointment)
            _control = control
            _source = apt
            _copy = apt.Copy()
        End Sub

        Public ReadOnly Property SourceAppointment As Appointment
            Get
                Return _source
            End Get
        End Property

        Public ReadOnly Property EditedAppointmentCopy As Appointment
            Get
                Return _copy
            End Get
        End Property

        ''' <summary>True while the source appointment is not in the control's storage.</summary>
        Public ReadOnly Property IsNewAppointment As Boolean
            Get
                Return _control Is Nothing OrElse _control.Storage Is Nothing OrElse _source.Storage IsNot _control.Storage.Appointments
            End Get
        End Property

        Public Property Start As Date
            Get
                Return _copy.Start
            End Get
            Set(value As Date)
                _copy.Start = value
            End Set
        End Property

        Public Property [End] As Date
            Get
                Return _copy.End
            End Get
            Set(value As Date)
                _copy.End = value
            End Set
        End Property

        Public Property AllDay As Boolean
            Get
                Return _copy.AllDay
            End Get
            Set(value As Boolean)
                _copy.AllDay = value
            End Set
        End Property

        Public Property ResourceId As Object
            Get
                Return _copy.ResourceId
            End Get
            Set(value As Object)
                _copy.ResourceId = value
            End Set
        End Property

        ''' <summary>
        ''' Whether the copy's standard values (Start, End, AllDay, ResourceId, Subject, Description)
        ''' differ from the source's. Custom fields are left to derived classes.
        ''' </summary>
        Public Overridable Function IsAppointmentChanged() As Boolean
            Return _copy.Start <> _source.Start OrElse _copy.End <> _source.End OrElse _copy.AllDay <> _source.AllDay OrElse
                Not Object.Equals(_copy.ResourceId, _source.ResourceId) OrElse
                Not String.Equals(_copy.Subject, _source.Subject) OrElse Not String.Equals(_copy.Description, _source.Description)
        End Function

        ''' <summary>
        ''' Copies the edited standard values into the source appointment (and through it into its
        ''' bound row), lets ApplyCustomFieldsValues copy the custom ones, and adds a new appointment
        ''' to the control's storage.
        ''' </summary>
        Public Overridable Sub ApplyChanges()
            Dim isNew = IsNewAppointment
            _source.Start = _copy.Start
            _source.End = _copy.End
            _source.AllDay = _copy.AllDay
            _source.ResourceId = _copy.ResourceId
            _source.Subject = _copy.Subject
            _source.Description = _copy.Description
            ApplyCustomFieldsValues()
            If isNew AndAlso _control IsNot Nothing AndAlso _control.Storage IsNot Nothing Then
                _control.Storage.Appointments.Add(_source)
            End If
        End Sub

        ''' <summary>Copies custom field values from the copy to the source; derived classes say which.</summary>
        Protected Overridable Sub ApplyCustomFieldsValues()
        End Sub

    End Class

End Namespace
