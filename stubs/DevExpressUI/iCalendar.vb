' Stand-in for DevExpress.XtraScheduler.iCalendar (iCalendarExporter) and .iCalendar.Components (VCalendar, VEvent):
' our own plain code writing RFC 5545 text, not the library.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.IO
Imports System.Text

Namespace DevExpress.XtraScheduler

    Public Class AppointmentExportingEventArgs
        Inherits EventArgs

        Public Sub New(apt As Appointment)
            Appointment = apt
        End Sub

        Public ReadOnly Property Appointment As Appointment

        ''' <summary>Set to True to leave the appointment out of the export.</summary>
        Public Property Cancel As Boolean
    End Class

    Public Delegate Sub AppointmentExportingEventHandler(sender As Object, e As AppointmentExportingEventArgs)

End Namespace

Namespace DevExpress.XtraScheduler.iCalendar

    ''' <summary>
    ''' Writes appointments to an iCalendar (.ics) file. Export builds one VCALENDAR holding a VEVENT
    ''' per appointment that AppointmentExporting does not cancel (the appointments given to the
    ''' constructor, otherwise all of the storage's), adds it to Calendars, and writes every calendar
    ''' in Calendars to the file, so a calendar from an earlier Export on the same exporter is written
    ''' again unless Calendars is cleared.
    ''' </summary>
    Public Class iCalendarExporter

        Private ReadOnly _appointments As AppointmentBaseCollection

        Public Sub New(storage As SchedulerStorageBase)
            Me.Storage = storage
        End Sub

        Public Sub New(storage As SchedulerStorageBase, appointments As AppointmentBaseCollection)
            Me.Storage = storage
            _appointments = appointments
        End Sub

        Public ReadOnly Property Storage As SchedulerStorageBase
        Public ReadOnly Property Calendars As New Components.VCalendarCollection()

        Public Event AppointmentExporting As AppointmentExportingEventHandler

        Public Overridable Sub Export(path As String)
            Dim calendar As New Components.VCalendar()
            For Each apt In If(_appointments, Storage.Appointments.Items)
                Dim e As New AppointmentExportingEventArgs(apt)
                RaiseEvent AppointmentExporting(Me, e)
                If Not e.Cancel Then calendar.Events.Add(PrepareEvent(apt))
            Next
            Calendars.Add(calendar)
            Dim stamp = Date.UtcNow
            Using writer As New StreamWriter(path, False, New UTF8Encoding(False))
                For Each c In Calendars
                    c.WriteTo(writer, stamp)
                Next
            End Using
        End Sub

        ''' <summary>The event for one appointment: a new UID, its times, Subject and Description.</summary>
        Protected Overridable Function PrepareEvent(apt As Appointment) As Components.VEvent
            Dim ev As New Components.VEvent()
            ev.UniqueIdentifier.Value = Guid.NewGuid().ToString()
            ev.Start = apt.Start
            ev.End = apt.End
            ev.AllDay = apt.AllDay
            ev.Summary = apt.Subject
            ev.Description = apt.Description
            Return ev
        End Function

    End Class

End Namespace

Namespace DevExpress.XtraScheduler.iCalendar.Components

    Public Class StringPropertyBase
        Public Property Value As String
    End Class

    ''' <summary>One VEVENT.</summary>
    Public Class VEvent

        Public ReadOnly Property UniqueIdentifier As New StringPropertyBase()

        Friend Start As Date
        Friend [End] As Date
        Friend AllDay As Boolean
        Friend Summary As String
        Friend Description As String

        ''' <summary>
        ''' Times are taken as local time and written in UTC; an all-day event is written as dates,
        ''' ending on the day after its last day.
        ''' </summary>
        Friend Sub WriteTo(w As TextWriter, stamp As Date)
            ICalText.Line(w, "BEGIN:VEVENT")
            If Not String.IsNullOrEmpty(UniqueIdentifier.Value) Then ICalText.Line(w, "UID:" & ICalText.Escape(UniqueIdentifier.Value))
            ICalText.Line(w, "DTSTAMP:" & ICalText.UtcTime(stamp))
            If AllDay Then
                Dim lastDay = If([End] > Start, [End].AddTicks(-1).Date, Start.Date)
                ICalText.Line(w, "DTSTART;VALUE=DATE:" & Start.ToString("yyyyMMdd", CultureInfo.InvariantCulture))
                ICalText.Line(w, "DTEND;VALUE=DATE:" & lastDay.AddDays(1).ToString("yyyyMMdd", CultureInfo.InvariantCulture))
            Else
                ICalText.Line(w, "DTSTART:" & ICalText.UtcTime(Start))
                ICalText.Line(w, "DTEND:" & ICalText.UtcTime([End]))
            End If
            If Not String.IsNullOrEmpty(Summary) Then ICalText.Line(w, "SUMMARY:" & ICalText.Escape(Summary))
            If Not String.IsNullOrEmpty(Description) Then ICalText.Line(w, "DESCRIPTION:" & ICalText.Escape(Description))
            ICalText.Line(w, "END:VEVENT")
        End Sub

    End Class

    ''' <summary>One VCALENDAR and its events.</summary>
    Public Class VCalendar

        Public ReadOnly Property Events As New List(Of VEvent)()

        Friend Sub WriteTo(w As TextWriter, stamp As Date)
            ICalText.Line(w, "BEGIN:VCALENDAR")
            ICalText.Line(w, "VERSION:2.0")
            ICalText.Line(w, "PRODID:-//vellaLix//Scheduler stand-in//EN")
            ICalText.Line(w, "CALSCALE:GREGORIAN")
            For Each ev In Events
                ev.WriteTo(w, stamp)
            Next
            ICalText.Line(w, "END:VCALENDAR")
        End Sub

    End Class

    Public Class VCalendarCollection
        Inherits Collection(Of VCalendar)
    End Class

    ''' <summary>RFC 5545 text: escaped values, UTC times, CRLF lines folded at 75 octets.</summary>
    Friend Module ICalText

        Function Escape(value As String) As String
            Return value.Replace("\", "\\").Replace(";", "\;").Replace(",", "\,").Replace(vbCrLf, "\n").Replace(vbLf, "\n").Replace(vbCr, "\n")
        End Function

        Function UtcTime(value As Date) As String
            Dim utc = If(value.Kind = DateTimeKind.Utc, value, DateTime.SpecifyKind(value, DateTimeKind.Local).ToUniversalTime())
            Return utc.ToString("yyyyMMdd'T'HHmmss'Z'", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Writes a content line, folding it so no line exceeds 75 octets of UTF-8.</summary>
        Sub Line(w As TextWriter, text As String)
            Dim octets = 0
            Dim i = 0
            While i < text.Length
                Dim width = If(Char.IsHighSurrogate(text(i)) AndAlso i + 1 < text.Length, 2, 1)
                Dim piece = text.Substring(i, width)
                Dim size = Encoding.UTF8.GetByteCount(piece)
                If octets + size > 75 Then
                    w.Write(vbCrLf & " ")
                    octets = 1
                End If
                w.Write(piece)
                octets += size
                i += width
            End While
            w.Write(vbCrLf)
        End Sub

    End Module

End Namespace
