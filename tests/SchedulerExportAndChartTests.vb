Imports System.IO
Imports System.Windows.Forms
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraScheduler
Imports vellaLix.Data

Public Class SchedulerExportAndChartTests
    Inherits DatabaseTest

    Private Shared ReadOnly Day As New Date(2026, 3, 2)

    Private Shared Function Appt(uow As UnitOfWork, start As Date, practitionerID As Integer, Optional client As Client = Nothing) As Appointments
        Return New Appointments(uow) With {.AppointmentDate = start.Date, .AppointmentStartTime = start, .AppointmentEndTime = start.AddHours(1),
                                           .PractitionerID = practitionerID, .Client = client}
    End Function

    <Fact>
    Public Sub ExportWritesOneEventPerAppointmentOfThePractitionerToTheUsersFile()
        Dim uow = NewUow()
        ' The user row on which the exporter saves practitioner 7's iCalID.
        Dim user As New Users(uow) With {.UserID = 7, .UserEnabled = True}
        Dim mine = Appt(uow, Day.AddHours(9), 7)
        Appt(uow, Day.AddHours(10), 8)
        Appt(uow, Day.AddDays(30), 7)
        uow.CommitChanges()

        Dim storage = SchedulerAppointmentEditTests.BookScheduler(New XPCollection(Of Appointments)(NewUow())).Storage
        ' The exporter gets only the week's appointments and practitioner 7. Practitioner 8's row
        ' and the row 30 days out should therefore not be exported.
        Dim exporter As New iCalExporter(storage, storage.GetAppointments(Day, Day.AddDays(7))) With {.PractitionerID = 7}
        Dim name = exporter.GetPractitionerFileName(7)
        Assert.Equal(name, exporter.GetPractitionerFileName(7))
        ' The name is stable across calls and equals the iCalID saved on user 7, so the first call
        ' stores it.
        Assert.Equal(name, NewUow().GetObjectByKey(Of Users)(7).iCalID.ToString())
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), name & ".ics")
        exporter.Export(path)
        ' A second export to the same path replaces the file rather than adding to it, so one
        ' event is expected.
        exporter.Export(path)

        Dim text = File.ReadAllText(path)
        File.Delete(path)
        ' Counts events as the pieces left after splitting on BEGIN:VEVENT, minus one.
        Assert.Equal(1, text.Split({"BEGIN:VEVENT"}, StringSplitOptions.None).Length - 1)
        Assert.Contains("UID:" & mine.AppointmentGUID.ToString() & vbCrLf, text)
        ' Start times are written in UTC in the basic form with a trailing Z.
        Assert.Contains("DTSTART:" & Day.AddHours(9).ToUniversalTime().ToString("yyyyMMdd'T'HHmmss'Z'"), text)
    End Sub

    <Fact>
    Public Sub ChartDataKeepsTheClientsVisitsWithACheckedFieldAboveZeroInTimeOrder()
        Dim uow = NewUow()
        Dim client As New Client(uow) With {.FirstName = "Ivy"}
        Dim late = Appt(uow, Day.AddDays(7), 7, client)
        Dim early = Appt(uow, Day, 7, client)
        Dim unchecked = Appt(uow, Day.AddDays(14), 7, client)
        Dim other = Appt(uow, Day, 7, New Client(uow))
        ' Late and early have CNumeric1 above zero. Unchecked has only CNumeric2, whose box is not
        ' ticked. Other belongs to another client.
        Dim consultations = {New Consultation(uow) With {.AppointmentGUID = late.AppointmentGUID, .CNumeric1 = 3},
                       New Consultation(uow) With {.AppointmentGUID = early.AppointmentGUID, .CNumeric1 = 4, .CNumeric3 = 0},
                       New Consultation(uow) With {.AppointmentGUID = unchecked.AppointmentGUID, .CNumeric2 = 9},
                       New Consultation(uow) With {.AppointmentGUID = other.AppointmentGUID, .CNumeric1 = 5}}
        uow.CommitChanges()

        Dim list As New CheckedListBoxControl()
        ' The lower-case name still matches CNumeric1, so field matching ignores case.
        list.Items.Add(New CheckedListBoxItem("cnumeric1", CheckState.Checked))
        list.Items.Add(New CheckedListBoxItem("CNumeric2", CheckState.Unchecked))
        Dim view = Substitute.For(Of IClientCharts)()
        view.ChartListBox.Returns(list)
        Dim data = New ClientChartsPresenter(view).GetChartData(client.ClientGUID)

        ' Rows come back earliest first, with the 14-day visit and the other client's visit left
        ' out.
        Assert.Equal({early.AppointmentGUID, late.AppointmentGUID}, data.Rows.Cast(Of DataRow)().Select(Function(r) CType(r("AppointmentGUID"), Guid)))
        Assert.Equal(4D, data.Rows(0)("CNumeric1"))
        ' CNumeric3, stored as 0 and not in the list, comes back as DBNull.
        Assert.True(IsDBNull(data.Rows(0)("CNumeric3")))
    End Sub

End Class
