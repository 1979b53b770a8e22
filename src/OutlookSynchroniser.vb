' Pushes one practitioner's scheduler appointments to an Outlook calendar folder and returns how
' many were synchronized. ExportUpdate records the user and a date window around today in fields,
' then creates an export synchronizer keyed by the OutlookEntryID field, hooks its events and runs
' it. The synchronizing handler cancels work that breaks its rules, and the synchronized handler
' counts what went through.
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraScheduler.Outlook
Imports DevExpress.XtraScheduler.Exchange

Partial Public Class OutlookSynchroniser

    Private _appointmentDaysBack As Double = 0
    Private _appointmentDaysForward As Double = 0
    Private _lDateForward As Date
    Private _lDateBack As Date
    Private Const OutlookEntryIDFieldName As String = "OutlookEntryID"

    Private _userID As Integer
    Public Const OutlookUserPropertyName As String = "PractitionerID"


    Private count As Integer = 0

    Public Function ExportUpdate(ByRef SchedulerStorage1 As DevExpress.XtraScheduler.SchedulerStorage, ByVal UserID As Integer, ByVal CalendarPath As String, ByVal AppointmentDaysBack As Integer, ByVal AppointmentDaysForward As Integer) As Integer
        count = 0
        _userID = UserID
        _appointmentDaysBack = AppointmentDaysBack
        _appointmentDaysForward = AppointmentDaysForward
        ' Today is midnight, so the window runs from midnight DaysBack days ago to midnight
        ' DaysForward days ahead. With 7 days forward, an item starting at 10:00 on the seventh
        ' day is already past _lDateForward and is skipped.
        _lDateBack = DateAdd(DateInterval.Day, -_appointmentDaysBack, Today)
        _lDateForward = DateAdd(DateInterval.Day, _appointmentDaysForward, Today)

        Dim synchronizer As AppointmentExportSynchronizer = SchedulerStorage1.CreateOutlookExportSynchronizer()

        AddHandler synchronizer.AppointmentSynchronizing, AddressOf synchronizer_AppointmentExportSynchronizing
        AddHandler synchronizer.AppointmentSynchronized, AddressOf synchronizer_AppointmentExportSynchronized

        Dim folder As ISupportCalendarFolders = synchronizer
        folder.CalendarFolderName = CalendarPath

        ' The foreign id field holds each Outlook item's entry id on the appointment, which lets
        ' later runs pair appointments with existing Outlook items.
        synchronizer.ForeignIdFieldName = OutlookEntryIDFieldName

        synchronizer.Synchronize()

        Return count

    End Function


    Private Sub synchronizer_AppointmentExportSynchronizing(ByVal sender As Object, ByVal e As AppointmentSynchronizingEventArgs)
        If Not IsNothing(e.Appointment) Then
            ' Cancelled appointments are never exported. CBool of a missing field value (Nothing)
            ' is False, so appointments without the flag go ahead.
            If CBool(e.Appointment.CustomFields("AppointmentCancelled")) = True Then
                e.Cancel = True
                Return
            End If
        End If

        ' The checks below run in order, and the first one that fails cancels the operation and
        ' returns.
        Dim outlookArgs As Outlook.OutlookAppointmentSynchronizingEventArgs = CType(e, Outlook.OutlookAppointmentSynchronizingEventArgs)

        '//  Check the Outlook appointment.
        If Not IsNothing(outlookArgs.OutlookAppointment) Then
            ' The Outlook item's date is checked here; an item still to be created is checked
            ' by its scheduler appointment's start as well, below.
            If outlookArgs.OutlookAppointment.Start < _lDateBack OrElse outlookArgs.OutlookAppointment.Start > _lDateForward Then
                e.Cancel = True
                Return
            End If
        End If
        '//  Block the removeing of the foreign appointments.
        If e.Operation = SynchronizeOperation.Delete AndAlso GetOutlookAppointmentUserId(outlookArgs.OutlookAppointment) <> _userID Then
            e.Cancel = True
            Return
        End If

        '//  Block the synchronizing of the foreign appointments and of those outside the window.
        If e.Operation = SynchronizeOperation.Create Then
            ' A new Outlook item is made only for this user's own resource within the window, and
            ' it is stamped through SetOutlookAppointmentUserId before it is created.
            If CInt(outlookArgs.Appointment.ResourceId) <> _userID OrElse outlookArgs.Appointment.Start < _lDateBack OrElse outlookArgs.Appointment.Start > _lDateForward Then
                e.Cancel = True
                Return
            Else
                SetOutlookAppointmentUserId(outlookArgs.OutlookAppointment)
            End If
        End If
    End Sub

    Private Sub synchronizer_AppointmentExportSynchronized(ByVal sender As Object, ByVal e As AppointmentSynchronizedEventArgs)
        count += 1
    End Sub


    Private Sub synchronizer_AppointmentImportSynchronizing(ByVal sender As Object, ByVal e As AppointmentSynchronizingEventArgs)
        ' Deletes pass through unchecked. Every other import operation is cancelled unless the
        ' Outlook item's user id equals _userID.
        If e.Operation = SynchronizeOperation.Delete Then
            Return
        End If

        Dim outlookArgs As Outlook.OutlookAppointmentSynchronizingEventArgs = CType(e, Outlook.OutlookAppointmentSynchronizingEventArgs)
        '//  Block the synchronizing of the foreign appointments.
        e.Cancel = Not GetOutlookAppointmentUserId(outlookArgs.OutlookAppointment) = _userID
    End Sub

End Class
