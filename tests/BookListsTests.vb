Imports System.IO
Imports vellaLix.Data

Public Class BookListsTests
    Inherits DatabaseTest

    ''' <summary>
    ''' Day is a fixed date, and SelectedDate sits at 15:00 on it, so the day filters are tested
    ''' with times other than midnight.
    ''' </summary>
    Private Shared ReadOnly Day As New Date(2026, 3, 2)

    ''' <summary>
    ''' Every presenter here reads user 5, the selected day and the settings from this stub.
    ''' </summary>
    Private Shared Function NewView(Optional mps As MPSettings = Nothing) As IAppointmentBook
        Dim view = Substitute.For(Of IAppointmentBook)()
        view.UserID.Returns(5)
        view.SelectedDate.Returns(Day.AddHours(15))
        view.MPS.Returns(If(mps, New MPSettings()))
        Return view
    End Function

    <Fact>
    Public Sub DayNotesArePublicOrSentToTheUserAndEditsAndDeletionsAreSaved()
        Dim uow = NewUow()
        ' The four notes are: public on the day, sent to user 5 at midnight, sent to user 6, and
        ' public on the next day; only the first two match the day and user filter.
        Dim pub As New Notes(uow) With {.NoteDate = Day.AddHours(9), .IsPublic = True}
        Dim mine As New Notes(uow) With {.NoteDate = Day, .SendToUserID = 5}
        Dim others As New Notes(uow) With {.NoteDate = Day.AddHours(9), .SendToUserID = 6}
        Dim nextDay As New Notes(uow) With {.NoteDate = Day.AddDays(1), .IsPublic = True}
        uow.CommitChanges()
        Dim view = NewView()
        Dim presenter As New AppointmentBookPresenter(view, False)
        presenter.GetNotes()
        ' Both lists are sorted by GUID so the comparison does not depend on the order in which
        ' the presenter loads notes.
        Assert.Equal({pub.NoteGUID, mine.NoteGUID}.OrderBy(Function(g) g), view.NotesList.Select(Function(n) n.NoteGUID).OrderBy(Function(g) g))

        ' Edits are made on the objects in the view's list; UpdateNotes must save those same
        ' objects for the change to reach the database.
        view.NotesList.Single(Function(n) n.IsPublic).SendToUserID = 9
        presenter.UpdateNotes()
        Assert.Equal(9, NewUow().GetObjectByKey(Of Notes)(pub.NoteGUID).SendToUserID)
        presenter.DeleteNote(mine.NoteGUID)
        Assert.Null(NewUow().GetObjectByKey(Of Notes)(mine.NoteGUID))
        ' DeleteNote removes the note both from the database and from the list the view shows.
        Assert.Equal({pub.NoteGUID}, view.NotesList.Select(Function(n) n.NoteGUID))
    End Sub

    <Fact>
    Public Sub OpenTasksAreListedAndCompletingOrDeletingOneIsSaved()
        Dim uow = NewUow()
        ' Three open tasks and one completed task; GetTasks lists only the open ones.
        Dim t1 As New Task(uow), t2 As New Task(uow), t3 As New Task(uow), done As New Task(uow) With {.Completed = True}
        uow.CommitChanges()
        Dim view = NewView()
        Dim presenter As New AppointmentBookPresenter(view, False)
        presenter.GetTasks()
        Assert.Equal(3, view.TaskList.Count)

        view.TaskList.Lookup(t1.TaskGUID).Completed = True
        presenter.UpdateTasks()
        Assert.True(NewUow().GetObjectByKey(Of Task)(t1.TaskGUID).Completed)
        presenter.DeleteTask(t2.TaskGUID)
        Assert.Null(NewUow().GetObjectByKey(Of Task)(t2.TaskGUID))
        ' After the update, the task completed in the list is gone from it too, and the deleted
        ' task is removed, leaving only t3.
        Assert.Equal({t3.TaskGUID}, view.TaskList.Select(Function(t) t.TaskGUID))
    End Sub

    <Fact>
    Public Sub OpenSmsRepliesAreListedAndMarkingOneDoneIsSaved()
        Dim uow = NewUow()
        ' Of the four tasks, only the two open SMS replies qualify; the plain task and the
        ' completed reply are left out.
        Dim reply As New Task(uow) With {.IsSMSReply = True}, other As New Task(uow) With {.IsSMSReply = True}
        Dim plain As New Task(uow), answered As New Task(uow) With {.IsSMSReply = True, .Completed = True}
        uow.CommitChanges()
        Dim view = NewView()
        Dim presenter As New AppointmentBookPresenter(view, False)
        presenter.GetIncomingSMS()
        Assert.Equal({reply.TaskGUID, other.TaskGUID}.OrderBy(Function(g) g), view.IncomingSMSList.Select(Function(t) t.TaskGUID).OrderBy(Function(g) g))

        view.IncomingSMSList.Lookup(reply.TaskGUID).Completed = True
        presenter.UpdateIncomingSMS()
        Assert.True(NewUow().GetObjectByKey(Of Task)(reply.TaskGUID).Completed)
        ' Marking a reply done and saving drops it from the incoming list.
        Assert.Equal({other.TaskGUID}, view.IncomingSMSList.Select(Function(t) t.TaskGUID))
    End Sub

    <Fact>
    Public Sub SecureMessagesAreTheIncomingFolderFilesWhenAServiceIsActive()
        ' A unique temporary folder keeps runs apart, and the Finally block removes it with its
        ' files even if an assertion fails.
        Dim folder = Path.Combine(Path.GetTempPath(), "book2-incoming-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Try
            File.WriteAllText(Path.Combine(folder, "a.hl7"), "x")
            File.WriteAllText(Path.Combine(folder, "b.hl7"), "y")
            Dim mps As New MPSettings With {.SecureMessagesIncomingFolder = folder}
            Dim view = NewView(mps)
            Dim presenter As New AppointmentBookPresenter(view, False)
            presenter.GetIncomingSecureMessages()
            ' With the service flag off, the list is left Null rather than set to an empty list,
            ' even though the folder holds files.
            Assert.Null(view.IncomingSecureMessageList)

            mps.MedicalObjectsActive = True
            presenter.GetIncomingSecureMessages()
            ' Once the flag is on, each file in the folder is listed by name, with FilePath
            ' combining the folder and the name.
            Assert.Equal({"a.hl7", "b.hl7"}, view.IncomingSecureMessageList.Select(Function(m) m.FileName).OrderBy(Function(n) n))
            Assert.Equal(Path.Combine(folder, "a.hl7"), view.IncomingSecureMessageList.Single(Function(m) m.FileName = "a.hl7").FilePath)
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub OnlineBookingsToActOnAreListedAndTheirChangesSaved()
        Dim uow = NewUow()
        Dim done As New OnlineBooking(uow) With {.OnlineBookingStatusID = 1}
        Dim asked As New OnlineBooking(uow) With {.OnlineBookingStatusID = 2}
        Dim moved As New OnlineBooking(uow) With {.OnlineBookingStatusID = 5}
        uow.CommitChanges()
        Dim view = NewView()
        Dim presenter As New AppointmentBookPresenter(view, False)
        presenter.GetOnlineBookings()
        ' Of statuses 1, 2 and 5, only 2 and 5 are listed.
        Assert.Equal({2, 5}, view.OnlineBookingList.Select(Function(b) b.OnlineBookingStatusID).OrderBy(Function(s) s))

        view.OnlineBookingList.Lookup(asked.OnlineBookingGUID).OnlineBookingStatusID = 3
        ' Changing a booking to status 3 and saving both stores the change and removes it from the
        ' list, so status 3 is not listed either.
        presenter.UpdateOnlineBookings()
        Assert.Equal(3, NewUow().GetObjectByKey(Of OnlineBooking)(asked.OnlineBookingGUID).OnlineBookingStatusID)
        Assert.Equal({moved.OnlineBookingGUID}, view.OnlineBookingList.Select(Function(b) b.OnlineBookingGUID))
    End Sub

    <Fact>
    Public Sub WaitingListAdditionsAndRemovalsAreSaved()
        Dim uow = NewUow()
        Dim first As New WaitingList(uow) With {.ClientGUID = Guid.NewGuid()}, second As New WaitingList(uow) With {.ClientGUID = Guid.NewGuid()}
        uow.CommitChanges()
        Dim view = NewView()
        Dim presenter As New AppointmentBookPresenter(view, False)
        ' Init, not a dedicated getter, is what fills WaitingList here.
        presenter.Init()
        Assert.Equal(2, view.WaitingList.Count)

        ' The new entry is created in the list's own session, so SaveWaitList can commit it
        ' together with the removal.
        Dim added As New WaitingList(view.WaitingList.Session) With {.ClientGUID = Guid.NewGuid()}
        view.WaitingList.Add(added)
        view.WaitingList.Remove(view.WaitingList.Lookup(first.WaitingListGUID))
        presenter.SaveWaitList()
        ' The removed entry is gone from the database, not just from the list, while the kept
        ' entry and the added one remain.
        Assert.Equal({second.ClientGUID, added.ClientGUID}.OrderBy(Function(g) g),
                     New XPCollection(Of WaitingList)(NewUow()).Select(Function(w) w.ClientGUID).OrderBy(Function(g) g))
    End Sub

End Class
