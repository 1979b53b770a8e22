' Stand-in for DevExpress.XtraScheduler storage (SchedulerStorageBase, SchedulerStorage, AppointmentStorage, mappings,
' labels and statuses): our own plain code, not the library.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Drawing
Imports DevExpress.StandIn

Namespace DevExpress.XtraScheduler

    ''' <summary>Holds the appointments of a scheduler.</summary>
    Public Class SchedulerStorageBase
        Inherits Component

        Public Sub New()
            Appointments = New AppointmentStorage()
        End Sub

        Public ReadOnly Property Appointments As AppointmentStorage

        ''' <summary>The data-source row an appointment of this storage is bound to; Nothing otherwise.</summary>
        Public Function GetObjectRow(apt As Appointment) As Object
            If apt Is Nothing OrElse apt.Storage IsNot Appointments Then Return Nothing
            Return apt.Row
        End Function

        ''' <summary>
        ''' The appointments that overlap [start, end): Start before end and End after start (an
        ''' appointment with no length counts when its Start is in the range), in data-source order.
        ''' </summary>
        Public Function GetAppointments(start As Date, [end] As Date) As AppointmentBaseCollection
            Dim result As New AppointmentBaseCollection()
            For Each apt In Appointments.Items
                Dim s = apt.Start
                Dim e = apt.End
                If (s < [end] AndAlso e > start) OrElse (s = e AndAlso s >= start AndAlso s < [end]) Then
                    result.Add(apt)
                End If
            Next
            Return result
        End Function

        Public Function GetAppointments(interval As TimeInterval) As AppointmentBaseCollection
            Return GetAppointments(interval.Start, interval.End)
        End Function

        ''' <summary>
        ''' The three-argument form that src/AppointmentEditPresenter.vb calls (with True). It has no
        ''' documented counterpart; recurrence is not modelled, so the flag changes nothing and the
        ''' result is that of GetAppointments(start, end).
        ''' </summary>
        Public Function GetAppointments(start As Date, [end] As Date, flag As Boolean) As AppointmentBaseCollection
            Return GetAppointments(start, [end])
        End Function

    End Class

    Public Class SchedulerStorage
        Inherits SchedulerStorageBase

        ''' <summary>A synchroniser that exports this storage's appointments to an Outlook calendar folder.</summary>
        Public Function CreateOutlookExportSynchronizer() As AppointmentExportSynchronizer
            Return New AppointmentExportSynchronizer(Me)
        End Function

    End Class

    ''' <summary>
    ''' The appointments of a storage. Set Mappings (and CustomFieldMappings) to the names of the
    ''' row members, then DataSource to a list of rows (an XPCollection, a DataTable, any IList or
    ''' IEnumerable): Items then holds one appointment per row, made when first seen and kept for
    ''' that row, followed by appointments added with Add that have no row.
    ''' </summary>
    Public Class AppointmentStorage

        Private _bound As New Dictionary(Of Object, Appointment)(New ReferenceComparer())
        Private ReadOnly _unbound As New List(Of Appointment)

        Public ReadOnly Property Labels As New AppointmentLabelCollection()
        Public ReadOnly Property Statuses As New AppointmentStatusCollection()
        Public ReadOnly Property Mappings As New AppointmentMappingInfo()
        Public ReadOnly Property CustomFieldMappings As New AppointmentCustomFieldMappingCollection()

        ''' <summary>The rows the appointments are bound to.</summary>
        Public Property DataSource As Object

        ''' <summary>Every appointment, read from the data source now.</summary>
        Public ReadOnly Property Items As AppointmentBaseCollection
            Get
                Dim result As New AppointmentBaseCollection()
                Dim seen As New Dictionary(Of Object, Appointment)(New ReferenceComparer())
                For Each row In RowList()
                    If row Is Nothing Then Continue For
                    Dim key = DataRows.RowKey(row)
                    Dim apt As Appointment = Nothing
                    If Not _bound.TryGetValue(key, apt) Then
                        apt = New Appointment() With {.Storage = Me, .Row = row}
                    End If
                    apt.Row = row
                    seen(key) = apt
                    result.Add(apt)
                Next
                _bound = seen
                For Each apt In _unbound
                    result.Add(apt)
                Next
                Return result
            End Get
        End Property

        ''' <summary>
        ''' Adds an appointment. When the data source can make rows (an IBindingList that allows new
        ''' rows, such as a DataView), a new row gets the appointment's values and the appointment is
        ''' bound to it; otherwise the appointment is held without a row.
        ''' </summary>
        Public Sub Add(apt As Appointment)
            If apt.Storage Is Me Then Return
            Dim rows = TryCast(RowList(), IBindingList)
            If rows IsNot Nothing AndAlso rows.AllowNew Then
                Dim row = rows.AddNew()
                apt.BindTo(Me, row)
                Dim editable = TryCast(row, IEditableObject)
                If editable IsNot Nothing Then editable.EndEdit()
                _bound(DataRows.RowKey(row)) = apt
            Else
                apt.Storage = Me
                _unbound.Add(apt)
            End If
        End Sub

        Friend Function RowList() As IList
            Return DataRows.GetList(DataSource)
        End Function

    End Class

    ''' <summary>Names of the row members that hold the appointment's standard values (empty: not bound).</summary>
    Public Class AppointmentMappingInfo
        Public Property Start As String = ""
        Public Property [End] As String = ""
        Public Property AllDay As String = ""
        Public Property Description As String = ""
        Public Property Subject As String = ""
        Public Property ResourceId As String = ""
    End Class

    ''' <summary>A custom field name and the row member that holds it.</summary>
    Public Class AppointmentCustomFieldMapping

        Public Sub New(name As String, member As String)
            Me.Name = name
            Me.Member = member
        End Sub

        Public Property Name As String
        Public Property Member As String
    End Class

    Public Class AppointmentCustomFieldMappingCollection
        Inherits Collection(Of AppointmentCustomFieldMapping)

        Friend Function MemberOf(name As String) As String
            For Each m In Me
                If String.Equals(m.Name, name, StringComparison.Ordinal) Then Return m.Member
            Next
            Return Nothing
        End Function
    End Class

    Public Enum AppointmentStatusType
        Custom
    End Enum

    Public Class AppointmentLabel
        Public Property Id As Object
        Public Property DisplayName As String
        Public Property MenuCaption As String
        Public Property Color As Color
    End Class

    Public Class AppointmentLabelCollection
        Inherits Collection(Of AppointmentLabel)

        ''' <summary>Adds a label and returns its index.</summary>
        Public Overloads Function Add(id As Object, displayName As String, menuCaption As String, color As Color) As Integer
            Add(New AppointmentLabel() With {.Id = id, .DisplayName = displayName, .MenuCaption = menuCaption, .Color = color})
            Return Count - 1
        End Function
    End Class

    Public Class AppointmentStatusEntry
        Public Property Id As Object
        Public Property Type As AppointmentStatusType
        Public Property DisplayName As String
        Public Property MenuCaption As String
        Public Property Brush As Brush
    End Class

    Public Class AppointmentStatusCollection
        Inherits Collection(Of AppointmentStatusEntry)

        ''' <summary>Adds a status and returns its index.</summary>
        Public Overloads Function Add(id As Object, type As AppointmentStatusType, displayName As String, menuCaption As String, brush As Brush) As Integer
            Add(New AppointmentStatusEntry() With {.Id = id, .Type = type, .DisplayName = displayName, .MenuCaption = menuCaption, .Brush = brush})
            Return Count - 1
        End Function
    End Class

End Namespace
