' Stand-in for DevExpress.XtraScheduler appointments (Appointment, CustomFieldCollection, TimeInterval and their
' collections): our own plain code, not the library.
Imports DevExpress.StandIn

Namespace DevExpress.XtraScheduler

    Public Enum AppointmentType
        Normal = 0
    End Enum

    ''' <summary>Recurrence pattern of an appointment. Recurrence is not modelled: RecurrenceInfo is Nothing.</summary>
    Public Interface IRecurrenceInfo
    End Interface

    Public Interface IPersistentObject
        ReadOnly Property CustomFields As CustomFieldCollection
    End Interface

    ''' <summary>
    ''' One appointment. An appointment that a storage made from a bound row reads and writes the
    ''' row's members named in the storage's Mappings and CustomFieldMappings; anything unmapped, and
    ''' every value of an unbound appointment (New, Copy), is held by the appointment itself.
    ''' </summary>
    Public Class Appointment
        Implements IPersistentObject

        Private _start As Date
        Private _end As Date
        Private _allDay As Boolean
        Private _resourceId As Object
        Private _description As String
        Private _subject As String
        Private ReadOnly _customFields As CustomFieldCollection

        ''' <summary>The storage holding this appointment, and the row it is bound to (Nothing when unbound).</summary>
        Friend Storage As AppointmentStorage
        Friend Row As Object

        Public Sub New()
            _customFields = New CustomFieldCollection(Me)
        End Sub

        Public Property Start As Date
            Get
                Return AsDate(Read(MappedName(Function(m) m.Start), _start))
            End Get
            Set(value As Date)
                _start = value
                Write(MappedName(Function(m) m.Start), value)
            End Set
        End Property

        Public Property [End] As Date
            Get
                Return AsDate(Read(MappedName(Function(m) m.End), _end))
            End Get
            Set(value As Date)
                _end = value
                Write(MappedName(Function(m) m.End), value)
            End Set
        End Property

        Public Property AllDay As Boolean
            Get
                Dim v = Read(MappedName(Function(m) m.AllDay), _allDay)
                Return v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso CBool(v)
            End Get
            Set(value As Boolean)
                _allDay = value
                Write(MappedName(Function(m) m.AllDay), value)
            End Set
        End Property

        ''' <summary>The resource (practitioner) id, as the bound row holds it (Nothing for DBNull).</summary>
        Public Property ResourceId As Object
            Get
                Dim v = Read(MappedName(Function(m) m.ResourceId), _resourceId)
                If IsDBNull(v) Then Return Nothing
                Return v
            End Get
            Set(value As Object)
                _resourceId = value
                Write(MappedName(Function(m) m.ResourceId), value)
            End Set
        End Property

        Public Property Description As String
            Get
                Return AsText(Read(MappedName(Function(m) m.Description), _description))
            End Get
            Set(value As String)
                _description = value
                Write(MappedName(Function(m) m.Description), value)
            End Set
        End Property

        ''' <summary>The title, written as SUMMARY by the iCalendar exporter.</summary>
        Public Property Subject As String
            Get
                Return AsText(Read(MappedName(Function(m) m.Subject), _subject))
            End Get
            Set(value As String)
                _subject = value
                Write(MappedName(Function(m) m.Subject), value)
            End Set
        End Property

        Public ReadOnly Property CustomFields As CustomFieldCollection Implements IPersistentObject.CustomFields
            Get
                Return _customFields
            End Get
        End Property

        ''' <summary>Always Nothing: recurring appointments are not modelled.</summary>
        Public ReadOnly Property RecurrenceInfo As IRecurrenceInfo
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>An unbound appointment with the same values and custom field values.</summary>
        Public Function Copy() As Appointment
            Dim c As New Appointment()
            c._start = Start
            c._end = [End]
            c._allDay = AllDay
            c._resourceId = ResourceId
            c._description = Description
            c._subject = Subject
            For Each name In _customFields.Names()
                c._customFields(name) = _customFields(name)
            Next
            Return c
        End Function

        ''' <summary>Binds this appointment to a row and writes its own values into the row's mapped members.</summary>
        Friend Sub BindTo(storage As AppointmentStorage, row As Object)
            Me.Storage = storage
            Me.Row = row
            Write(storage.Mappings.Start, _start)
            Write(storage.Mappings.End, _end)
            Write(storage.Mappings.AllDay, _allDay)
            Write(storage.Mappings.ResourceId, _resourceId)
            Write(storage.Mappings.Description, _description)
            Write(storage.Mappings.Subject, _subject)
            For Each name In _customFields.LocalNames()
                Write(CustomFieldMember(name), _customFields.LocalValue(name))
            Next
        End Sub

        ''' <summary>The row member mapped to a custom field; Nothing when unbound or unmapped.</summary>
        Friend Function CustomFieldMember(name As String) As String
            If Row Is Nothing Then Return Nothing
            Return Storage.CustomFieldMappings.MemberOf(name)
        End Function

        Friend Function Read(member As String, local As Object) As Object
            If Row Is Nothing OrElse String.IsNullOrEmpty(member) Then Return local
            Return DataRows.ReadMember(Storage.RowList(), Row, member)
        End Function

        Friend Sub Write(member As String, value As Object)
            If Row Is Nothing OrElse String.IsNullOrEmpty(member) Then Return
            DataRows.WriteMember(Storage.RowList(), Row, member, value)
        End Sub

        Private Function MappedName(pick As Func(Of AppointmentMappingInfo, String)) As String
            If Row Is Nothing Then Return Nothing
            Return pick(Storage.Mappings)
        End Function

        Private Shared Function AsDate(v As Object) As Date
            If v Is Nothing OrElse IsDBNull(v) Then Return Date.MinValue
            Return CDate(v)
        End Function

        Private Shared Function AsText(v As Object) As String
            If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
            Return v.ToString()
        End Function

    End Class

    ''' <summary>
    ''' Extra values of an appointment by name. A name mapped to a member of the bound row reads and
    ''' writes that member (a DBNull comes back as DBNull); other names are held here. An unknown name
    ''' reads as Nothing.
    ''' </summary>
    Public Class CustomFieldCollection

        Private ReadOnly _owner As Appointment
        Private ReadOnly _values As New Dictionary(Of String, Object)()

        Friend Sub New(owner As Appointment)
            _owner = owner
        End Sub

        Default Public Property Item(name As String) As Object
            Get
                Dim member = _owner.CustomFieldMember(name)
                If member IsNot Nothing Then Return _owner.Read(member, Nothing)
                Dim v As Object = Nothing
                _values.TryGetValue(name, v)
                Return v
            End Get
            Set(value As Object)
                _values(name) = value
                Dim member = _owner.CustomFieldMember(name)
                If member IsNot Nothing Then _owner.Write(member, value)
            End Set
        End Property

        ''' <summary>The names held here and, when bound, the mapped names.</summary>
        Friend Function Names() As List(Of String)
            Dim result = _values.Keys.ToList()
            If _owner.Row IsNot Nothing Then
                For Each m In _owner.Storage.CustomFieldMappings
                    If Not result.Contains(m.Name) Then result.Add(m.Name)
                Next
            End If
            Return result
        End Function

        Friend Function LocalNames() As List(Of String)
            Return _values.Keys.ToList()
        End Function

        Friend Function LocalValue(name As String) As Object
            Return _values(name)
        End Function

    End Class

    ''' <summary>A list of appointments (For Each, Count, Item(index)).</summary>
    Public Class AppointmentBaseCollection
        Inherits DevExpress.Utils.NotificationCollection(Of Appointment)
    End Class

    ''' <summary>A span of time from Start to End.</summary>
    Public Class TimeInterval

        Public Sub New(start As Date, [end] As Date)
            Me.Start = start
            Me.End = [end]
        End Sub

        Public Property Start As Date
        Public Property [End] As Date

        ''' <summary>End minus Start; setting it moves End.</summary>
        Public Property Duration As TimeSpan
            Get
                Return [End] - Start
            End Get
            Set(value As TimeSpan)
                [End] = Start + value
            End Set
        End Property

    End Class

    Public Class TimeIntervalCollection
        Inherits DevExpress.Utils.NotificationCollection(Of TimeInterval)
    End Class

End Namespace
