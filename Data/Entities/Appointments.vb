Namespace vellaLix.Data

    ''' <summary>
    ''' One booked appointment of a client; its reminder flags are held in a separate
    ''' AppointmentReminder row that uses the same AppointmentGUID as its key.
    ''' </summary>
    Public Class Appointments
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property AppointmentGUID As Guid
        ''' <summary>
        ''' Pairs with Client.Appointments, and the association name must be identical at both ends.
        ''' </summary>
        <Persistent("ClientGUID"), Association("Client-Appointments")> Public Property Client As Client
        ''' <summary>
        ''' The AppointmentStartTime setter also writes this property and sets it to midnight of the
        ''' start's day.
        ''' </summary>
        Public Property AppointmentDate As Date
        Private _appointmentStartTime As Date
        ''' <summary>A start time given sets AppointmentDate to its day, which the book, reminders and reports read.</summary>
        Public Property AppointmentStartTime As Date
            Get
                Return _appointmentStartTime
            End Get
            Set(value As Date)
                _appointmentStartTime = value
                ' Date.MinValue, the default of an unset Date, is skipped so that loading or
                ' clearing the start never moves the date to year one; a start at 14:30 gives
                ' AppointmentDate that same day at 00:00.
                If value <> Date.MinValue Then AppointmentDate = value.Date
            End Set
        End Property
        ''' <summary>
        ''' The end time has no such link, so changing the start does not move it.
        ''' </summary>
        Public Property AppointmentEndTime As Date
        Public Property AllDay As Boolean
        ''' <summary>The consultation item (column AppointmentItemGUID).</summary>
        Public Property AppointmentItemGUID As Items
        ''' <summary>The referral the appointment counts against (column AppointmentReferralGUID).</summary>
        <Association("Referral-Appointments")> Public Property AppointmentReferralGUID As Referral
        Public Property PractitionerID As Integer
        Public Property LabelID As Integer
        Public Property StatusID As Integer
        Public Property TypeID As Integer
        ''' <summary>
        ''' Unlimited size makes XPO create a text column without a length limit.
        ''' </summary>
        <Size(SizeAttribute.Unlimited)> Public Property RecurrenceInfo As String
        Public Property AppointmentTypeID As Integer
        <Size(SizeAttribute.Unlimited)> Public Property AppointmentNotes As String
        Public Property AppointmentCancelled As Boolean
        Public Property CancellationReasonGUID As Guid
        Public Property ClientHasArrived As Boolean
        Public Property ReminderSent As Boolean
        Public Property AppointmentInvoiced As Boolean
        Public Property AppointmentGLGUID As Guid
        Public Property AppointmentCreated As Date
        Public Property AppointmentCreatedBy As Integer
        Public Property AppointmentConfirmationLetter As Boolean
        Public Property AppointmentConfirmationLetterSent As Boolean
        Public Property AppointmentConfirmationLetterDate As Date
        ''' <summary>The EntryID of the appointment's Outlook item (OutlookSynchroniser's foreign id).</summary>
        Public Property OutlookEntryID As String

        ''' <summary>
        ''' Built on the first read and then reused for as long as the object lives.
        ''' </summary>
        Private _reminders As XPCollection(Of AppointmentReminder)
        ''' <summary>The appointment's reminder (AppointmentReminder is keyed by AppointmentGUID, so at most one).</summary>
        <NonPersistent> Public ReadOnly Property AppointmentReminder As XPCollection(Of AppointmentReminder)
            Get
                If _reminders Is Nothing Then
                    ' The criterion takes AppointmentGUID as it is at this first read, so a
                    ' collection built before the key is set keeps filtering by that earlier
                    ' value.
                    _reminders = New XPCollection(Of AppointmentReminder)(Session, New BinaryOperator("AppointmentGUID", AppointmentGUID))
                End If
                Return _reminders
            End Get
        End Property

        ''' <summary>
        ''' A shared instance with no path prefix, so its operands name the properties of
        ''' Appointments itself.
        ''' </summary>
        Public Shared ReadOnly Property Fields As New FieldsClass()

        Public Shadows Class FieldsClass
            Inherits PersistentBase.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            Public ReadOnly Property AppointmentDate As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("AppointmentDate"))
                End Get
            End Property
            ''' <summary>
            ''' Operands on reference properties are compared against the referenced object, and XPO
            ''' uses that object's key in the SQL.
            ''' </summary>
            Public ReadOnly Property AppointmentItemGUID As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("AppointmentItemGUID"))
                End Get
            End Property
            Public ReadOnly Property AppointmentReferralGUID As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("AppointmentReferralGUID"))
                End Get
            End Property
            Public ReadOnly Property CancellationReasonGUID As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("CancellationReasonGUID"))
                End Get
            End Property
            ''' <summary>
            ''' Returns Client's own field set with the prefix "Client", so Fields.Client.ClientGUID
            ''' builds the path "Client.ClientGUID" and a criterion can reach into the client row.
            ''' </summary>
            Public ReadOnly Property Client As Client.FieldsClass
                Get
                    Return New Client.FieldsClass(GetNestedName("Client"))
                End Get
            End Property
            Public ReadOnly Property StatusID As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("StatusID"))
                End Get
            End Property
            Public ReadOnly Property TypeID As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("TypeID"))
                End Get
            End Property
        End Class
    End Class

End Namespace
