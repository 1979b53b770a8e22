Imports Microsoft.Office.Interop.Outlook
Imports OutlookStandIn
Imports vellaLix.Data

Public Class SchedulerOutlookTests
    Inherits DatabaseTest

    ''' <summary>
    ''' Builds a calendar item tagged with a practitioner ID in the user property that the
    ''' synchroniser reads.
    ''' </summary>
    Private Shared Function Item(start As Date, practitionerID As Integer) As CalendarItem
        Dim i As New CalendarItem() With {.Start = start}
        i.UserProperties.Add(OutlookSynchroniser.OutlookUserPropertyName, OlUserPropertyType.olInteger).Value = practitionerID
        Return i
    End Function

    <Fact>
    Public Sub ExportUpdateSyncsThePractitionersLiveAppointmentsAndDeletesOnlyTheirOwnItemsInTheWindow()
        Dim nine = Date.Today.AddHours(9)
        Dim uow = NewUow()
        ' practitioner 7's appointment, 7's cancelled one, 8's
        Dim rows = {7, 7, 8}.Select(Function(who, i) New Appointments(uow) With {.AppointmentDate = Date.Today, .AppointmentStartTime = nine,
                                        .AppointmentEndTime = nine.AddHours(1), .PractitionerID = who, .AppointmentCancelled = (i = 1)}).ToList()
        uow.CommitChanges()
        CalendarFolders.Clear()
        Dim folder = CalendarFolders.Items("Calendar\Ann")
        ' Practitioner 7's item at nine, an item tagged 9, and 7's item from ten days back.
        Dim stale = Item(nine, 7), foreign = Item(nine, 9), old = Item(nine.AddDays(-10), 7)
        folder.AddRange({stale, foreign, old})

        Dim session = NewUow()
        Dim storage = SchedulerAppointmentEditTests.BookScheduler(New XPCollection(Of Appointments)(session)).Storage
        Dim sync As New OutlookSynchroniser()
        Assert.Equal(2, sync.ExportUpdate(storage, 7, "Calendar\Ann", 7, 30))
        ' Besides foreign and old, exactly one item is left, at nine and tagged 7, so neither the
        ' cancelled row nor practitioner 8's row was exported.
        Dim exported = folder.Except({foreign, old}).Single()
        Assert.Equal(nine, exported.Start)
        Assert.Equal(7, exported.UserProperties.Find(OutlookSynchroniser.OutlookUserPropertyName).Value)

        ' a second run, in a new session, updates the exported item in place
        session.CommitChanges()
        exported.Start = nine.AddHours(1)
        storage = SchedulerAppointmentEditTests.BookScheduler(New XPCollection(Of Appointments)(NewUow())).Storage
        Assert.Equal(1, sync.ExportUpdate(storage, 7, "Calendar\Ann", 7, 30))
        ' No item is added and the moved start returns to nine, so the exported item was updated
        ' in place.
        Assert.Equal({foreign, old, exported}, folder)
        Assert.Equal(nine, exported.Start)
    End Sub

End Class
