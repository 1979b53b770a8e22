' Exports scheduler appointments for one practitioner to an iCalendar file. Export first clears
' any calendars left from an earlier run. During the base export, AppointmentExporting cancels
' each appointment whose resource is not PractitionerID and counts the rest in thecount, while
' PrepareEvent replaces each event's UID with the appointment's stored GUID.
' GetPractitionerFileName gives a user a persistent GUID-based name and creates one on first use.
Imports System.Net.Sockets
Imports ICSharpCode.SharpZipLib.Zip
Imports DevExpress
Imports DevExpress.XtraScheduler
Imports System.IO
Imports DevExpress.XtraScheduler.iCalendar
Imports DevExpress.XtraScheduler.iCalendar.Components

Public Class iCalExporter
    Inherits iCalendarExporter

    Public _webUserID As Integer
    Public PractitionerID As Integer
    Public thecount As Integer

    Public Sub New()
        MyBase.New(New SchedulerStorage())

    End Sub

    Public Sub New(ByVal storage As SchedulerStorageBase, ByVal appointments As AppointmentBaseCollection)
        MyBase.New(storage, appointments)

    End Sub

    Public Overrides Sub Export(ByVal path As String)

        Me.Calendars.Clear()


        MyBase.Export(path)
    End Sub

    Protected Overrides Function PrepareEvent(ByVal apt As Appointment) As VEvent
        Dim ev = MyBase.PrepareEvent(apt)
        With ev
            ' The stored GUID keeps the UID the same across exports, so a calendar client updates
            ' an existing event instead of adding a duplicate.
            .UniqueIdentifier.Value = GetAppointmentGUID(apt)
        End With
        Return ev
    End Function

    Private Function GetAppointmentGUID(apt As Appointment) As String
        Dim objAppointment As Data.Appointments = CType(Storage.GetObjectRow(apt), Data.Appointments)
        If Not objAppointment Is Nothing Then
            Return objAppointment.AppointmentGUID.ToString
        End If
        Return Nothing
    End Function

    Private Sub iCalExporter_AppointmentExporting(ByVal sender As Object, ByVal e As DevExpress.XtraScheduler.AppointmentExportingEventArgs) Handles MyBase.AppointmentExporting
        ' Equals on the boxed ResourceId matches only an Integer equal to PractitionerID.
        If Not e.Appointment.ResourceId.Equals(PractitionerID) Then
            e.Cancel = True
        Else
            thecount += 1
        End If
    End Sub

    Public Function GetPractitionerFileName(ByVal intUserID As Integer) As String

        Using uow As New Xpo.UnitOfWork(Xpo.XpoDefault.DataLayer)
            Dim objUser As Data.Users = uow.GetObjectByKey(Of Data.Users)(intUserID)

            If IsDBNull(objUser.iCalID) OrElse objUser.iCalID.Equals(Guid.Empty) Then
                objUser.SetMemberValue("iCalID", Guid.NewGuid)
                uow.CommitChanges()
            End If

            Return objUser.iCalID.ToString
        End Using

    End Function

End Class
