' Stand-in for the DevExpress.XtraScheduler Outlook export synchroniser and its event arguments (with .Outlook):
' our own plain code; it writes to the in-memory Outlook calendar folders of OutlookStandIn, as Outlook is not here.
Imports OutlookStandIn

Namespace DevExpress.XtraScheduler

    Public Enum SynchronizeOperation
        Create
        Replace
        Delete
    End Enum

    Public Interface ISupportCalendarFolders
        Property CalendarFolderName As String
    End Interface

    Public Class AppointmentSynchronizingEventArgs
        Inherits EventArgs

        Public Sub New(apt As Appointment, operation As SynchronizeOperation)
            Appointment = apt
            Me.Operation = operation
        End Sub

        ''' <summary>The scheduler appointment; Nothing when an Outlook item with no appointment is to be deleted.</summary>
        Public ReadOnly Property Appointment As Appointment
        Public ReadOnly Property Operation As SynchronizeOperation

        ''' <summary>Set to True to skip this item.</summary>
        Public Property Cancel As Boolean
    End Class

    Public Delegate Sub AppointmentSynchronizingEventHandler(sender As Object, e As AppointmentSynchronizingEventArgs)

    Public Class AppointmentSynchronizedEventArgs
        Inherits EventArgs
    End Class

    Public Delegate Sub AppointmentSynchronizedEventHandler(sender As Object, e As AppointmentSynchronizedEventArgs)

    ''' <summary>
    ''' Exports a storage's appointments to the Outlook calendar folder CalendarFolderName. For each
    ''' appointment: when its custom field ForeignIdFieldName holds the EntryID of an item in the
    ''' folder, that item is updated (Replace); otherwise a new item is made with the appointment's
    ''' values (Create) and, unless cancelled, put in the folder, with its EntryID written to the
    ''' appointment's foreign-id field. Then every folder item that no appointment matched is offered
    ''' for Delete. Each operation raises AppointmentSynchronizing (with OutlookAppointment set to the
    ''' item, which a handler may change or cancel) and, when done, AppointmentSynchronized.
    ''' </summary>
    Public Class AppointmentExportSynchronizer
        Implements ISupportCalendarFolders

        Private ReadOnly _storage As SchedulerStorageBase

        Public Sub New(storage As SchedulerStorageBase)
            _storage = storage
        End Sub

        Public Property CalendarFolderName As String Implements ISupportCalendarFolders.CalendarFolderName

        ''' <summary>The appointment custom field that holds the EntryID of the matching Outlook item.</summary>
        Public Property ForeignIdFieldName As String

        Public Event AppointmentSynchronizing As AppointmentSynchronizingEventHandler
        Public Event AppointmentSynchronized As AppointmentSynchronizedEventHandler

        Public Sub Synchronize()
            Dim folder = CalendarFolders.Items(CalendarFolderName)
            Dim matched As New HashSet(Of CalendarItem)()
            For Each apt In _storage.Appointments.Items
                Dim foreignId = If(String.IsNullOrEmpty(ForeignIdFieldName), Nothing, apt.CustomFields(ForeignIdFieldName))
                Dim item As CalendarItem = Nothing
                If foreignId IsNot Nothing AndAlso Not IsDBNull(foreignId) Then
                    item = folder.FirstOrDefault(Function(i) i.EntryID = foreignId.ToString())
                End If
                If item Is Nothing Then
                    item = New CalendarItem()
                    CopyValues(apt, item)
                    If Offer(apt, item, SynchronizeOperation.Create) Then
                        folder.Add(item)
                        matched.Add(item)
                        If Not String.IsNullOrEmpty(ForeignIdFieldName) Then apt.CustomFields(ForeignIdFieldName) = item.EntryID
                        RaiseEvent AppointmentSynchronized(Me, New AppointmentSynchronizedEventArgs())
                    End If
                Else
                    matched.Add(item)
                    If Offer(apt, item, SynchronizeOperation.Replace) Then
                        CopyValues(apt, item)
                        RaiseEvent AppointmentSynchronized(Me, New AppointmentSynchronizedEventArgs())
                    End If
                End If
            Next
            For Each item In folder.Where(Function(i) Not matched.Contains(i)).ToList()
                If Offer(Nothing, item, SynchronizeOperation.Delete) Then
                    folder.Remove(item)
                    RaiseEvent AppointmentSynchronized(Me, New AppointmentSynchronizedEventArgs())
                End If
            Next
        End Sub

        ''' <summary>Raises AppointmentSynchronizing; True when no handler cancelled.</summary>
        Private Function Offer(apt As Appointment, item As CalendarItem, operation As SynchronizeOperation) As Boolean
            Dim e As New Outlook.OutlookAppointmentSynchronizingEventArgs(apt, item, operation)
            RaiseEvent AppointmentSynchronizing(Me, e)
            Return Not e.Cancel
        End Function

        Private Shared Sub CopyValues(apt As Appointment, item As CalendarItem)
            item.Start = apt.Start
            item.End = apt.End
            item.AllDayEvent = apt.AllDay
            item.Subject = apt.Subject
            item.Body = apt.Description
        End Sub

    End Class

End Namespace

Namespace DevExpress.XtraScheduler.Outlook

    Public Class OutlookAppointmentSynchronizingEventArgs
        Inherits AppointmentSynchronizingEventArgs

        Public Sub New(apt As Appointment, outlookAppointment As Global.Microsoft.Office.Interop.Outlook.AppointmentItem, operation As SynchronizeOperation)
            MyBase.New(apt, operation)
            Me.OutlookAppointment = outlookAppointment
        End Sub

        ''' <summary>The Outlook item: the new one for Create, the matched one for Replace, the orphan for Delete.</summary>
        Public ReadOnly Property OutlookAppointment As Global.Microsoft.Office.Interop.Outlook.AppointmentItem
    End Class

End Namespace
