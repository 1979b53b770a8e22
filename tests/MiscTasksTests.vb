Imports vellaLix.Data

Public Class MiscTasksTests
    Inherits MiscTest

    <Fact>
    Public Sub TaskListHoldsTheRangeAndUndatedTasksOfVisibleClients()
        LogIn(5, 1016)
        Dim uow = NewUow()
        Dim ann = Person(uow, "Ann"), bob = Person(uow, "Bob")
        Dim task = Function(c As Client, due As Date?, reply As Boolean) New Task(uow) With {.Client = c, .DateDue = due, .IsSMSReply = reply}
        ' Only t4 falls after the end date, and t5 is an SMS reply. t1 is due late on the end day,
        ' so the range must cover that whole day. t3 has no due date.
        Dim t1 = task(ann, #3/10/2024 11:00:00 PM#, False), t2 = task(bob, #3/1/2024#, False), t3 = task(ann, Nothing, False), t4 = task(ann, #3/11/2024#, False), t5 = task(ann, #3/5/2024#, True)
        Dim b As New TaskTemplate(uow) With {.Name = "B"}, a As New TaskTemplate(uow) With {.Name = "A"}
        uow.CommitChanges()
        Dim view = Substitute.For(Of ITasksMasterReport)()
        view.StartDate.Returns(#3/1/2024#)
        view.EndDate.Returns(#3/10/2024#)
        Dim list As XPCollection(Of Task) = Nothing
        view.TaskList = Arg.Do(Of XPCollection(Of Task))(Sub(l) list = l)
        Dim templates As XPCollection(Of TaskTemplate) = Nothing
        view.TaskTemplateList = Arg.Do(Of XPCollection(Of TaskTemplate))(Sub(l) templates = l)
        Dim presenter As New TasksMasterReportPresenter(view)

        presenter.GetTaskList()
        presenter.GetTaskTemplateList()
        ' The undated task comes first, then the dated ones by due date: t3, then t2 on the 1st,
        ' then t1 on the 10th. Templates come back sorted by name although B was created first.
        Assert.Equal({t3.TaskGUID, t2.TaskGUID, t1.TaskGUID}, list.Select(Function(t) t.TaskGUID))
        Assert.Equal({"A", "B"}, templates.Select(Function(t) t.Name))

        ' User 6 logs in with no permissions, so which clients' tasks show depends only on the
        ' access row added below.
        LogIn(6)
        Access(uow, ann, 6, 0, demographics:=1)
        ' Access only adds the row to the session, so this commit is what lets the presenter's
        ' query see it.
        uow.CommitChanges()
        ' A new presenter is built so the list is queried again under the new login.
        presenter = New TasksMasterReportPresenter(view)
        presenter.GetTaskList()
        ' With demographics access to one client only, that client's tasks remain and the other
        ' client's task drops out.
        Assert.Equal({t3.TaskGUID, t1.TaskGUID}, list.Select(Function(t) t.TaskGUID))
    End Sub

    <Fact>
    Public Sub TasksEditedOrDeletedFromTheReportAreSaved()
        LogIn(5, 1016)
        Dim uow = NewUow()
        Dim t1 As New Task(uow) With {.Client = Person(uow, "Ann"), .DateDue = #3/2/2024#}, t2 As New Task(uow) With {.DateDue = #3/3/2024#}
        uow.CommitChanges()
        Dim view = Substitute.For(Of ITasksMasterReport)()
        view.StartDate.Returns(#3/1/2024#)
        view.EndDate.Returns(#3/10/2024#)
        Dim list As XPCollection(Of Task) = Nothing
        view.TaskList = Arg.Do(Of XPCollection(Of Task))(Sub(l) list = l)
        Dim presenter As New TasksMasterReportPresenter(view)
        ' The list holds t1, due on the 2nd, and then t2, due on the 3rd and with no client.
        presenter.GetTaskList()

        ' HasChanges reports unsaved edits to the listed tasks. It is false straight after loading
        ' and true once a task is marked completed.
        Assert.False(presenter.HasChanges())
        list(0).Completed = True
        Assert.True(presenter.HasChanges())
        ' Deleting removes the task from the very list object handed to the view.
        presenter.DeleteTask(list(1))
        Assert.Equal({t1.TaskGUID}, list.Select(Function(t) t.TaskGUID))
        ' A fresh unit of work finds only the kept task, already completed, so the delete also
        ' saved the pending completion edit.
        Assert.True(New XPCollection(Of Task)(NewUow()).Single().Completed)
    End Sub

End Class
