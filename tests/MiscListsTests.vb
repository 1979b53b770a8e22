Imports vellaLix.Data

''' <summary>
''' Checks list-editing presenters. Removals and edits reach the database only on their save or
''' update call, through the presenter's own unit of work.
''' </summary>
Public Class MiscListsTests
    Inherits MiscTest

    ''' <summary>
    ''' Counts rows through a new unit of work, so only committed state is seen.
    ''' </summary>
    Private Shared Function Count(Of T)() As Integer
        Return New XPCollection(Of T)(NewUow()).Count
    End Function

    <Fact>
    Public Sub ReportDefinitionsAreListedAndDeletedOnUpdate()
        Dim uow = NewUow()
        Dim r1 As New ReportDefinition(uow), r2 As New ReportDefinition(uow)
        uow.CommitChanges()
        Dim view = Substitute.For(Of IReportDefinition)()
        Dim presenter As New ReportsPresenter(view)

        ' The constructor has already filled the view's ReportList.
        Assert.Equal(2, view.ReportList.Count)
        presenter.Delete(view.ReportList.Single(Function(r) r.ReportDefinitionGUID = r1.ReportDefinitionGUID))
        ' Delete alone saves nothing, so both rows remain until Update.
        Assert.Equal(2, Count(Of ReportDefinition)())
        presenter.Update()
        Assert.Equal({r2.ReportDefinitionGUID}, New XPCollection(Of ReportDefinition)(NewUow()).Select(Function(r) r.ReportDefinitionGUID))
    End Sub

    <Fact>
    Public Sub SchedulesRemovedFromTheListAreDeletedOnUpdateUnlessReloaded()
        Dim uow = NewUow()
        Dim s1 As New PractitionerSchedule(uow), s2 As New PractitionerSchedule(uow)
        uow.CommitChanges()
        Dim view = Substitute.For(Of IPractitionerSchedule)()
        Dim presenter As New PractitionerSchedulePresenter(view)

        view.ScheduleList.Remove(view.ScheduleList(0))
        ' Reloading discards the pending removal, so the update that follows deletes nothing.
        presenter.GetSchedules()
        presenter.UpdateSchedule()
        Assert.Equal(2, Count(Of PractitionerSchedule)())
        view.ScheduleList.Remove(view.ScheduleList(0))
        ' With no reload in between, the removed schedule is deleted.
        presenter.UpdateSchedule()
        Assert.Equal(1, Count(Of PractitionerSchedule)())
    End Sub

    <Fact>
    Public Sub MedicareAuthGroupEditsAreSavedThroughThePresentersUnitOfWork()
        Dim uow = NewUow()
        Dim g As New MedicareAuthGroup(uow) With {.AuthGroupName = "Old", .AuthGroupId = 7}
        uow.CommitChanges()
        Dim view = Substitute.For(Of IMedicareAuthGroup)()
        Dim presenter As New MedicareAuthGroupPresenter(view)

        ' Presenter and view share one collection, so edits made through the view are committed by
        ' presenter.uOW.
        Assert.Same(presenter.MedicareAuthGroupList, view.MedicareAuthGroupList)
        view.MedicareAuthGroupList.Single().AuthGroupName = "New"
        presenter.uOW.CommitChanges()
        Assert.Equal("New", New XPCollection(Of MedicareAuthGroup)(NewUow()).Single().AuthGroupName)
    End Sub

    <Fact>
    Public Sub TestFormSavesNewEvents()
        Dim uow = NewUow()
        Dim e1 As New GEvent(uow)
        uow.CommitChanges()
        Dim view = Substitute.For(Of ITestForm)()
        Dim presenter As New TestFormPresenter(view)

        Assert.Equal(1, view.GEventsList.Count)
        ' The event is created in the list's own session so that the presenter's SaveChanges
        ' commits it.
        view.GEventsList.Add(New GEvent(view.GEventsList.Session))
        presenter.SaveChanges()
        Assert.Equal(2, Count(Of GEvent)())
    End Sub

    <Fact>
    Public Sub ExpensesOfTheRangeGetTheirGSTAndRemovedOnesAreDeletedOnSave()
        Dim uow = NewUow()
        Dim inc As New Expenses(uow) With {.ExpenseDate = #3/10/2024 5:00:00 PM#, .TotalAmount = 110D, .IsGSTIncluded = True, .GSTAmount = 99D}
        Dim exc As New Expenses(uow) With {.ExpenseDate = #3/1/2024#, .TotalAmount = 50D, .GSTAmount = 5D}
        Dim late As New Expenses(uow) With {.ExpenseDate = #3/11/2024#, .TotalAmount = 20D}
        ' Set to noon thirty days ahead, inside the default range, which ends today plus 30 days.
        Dim soon As New Expenses(uow) With {.ExpenseDate = Date.Today.AddDays(30).AddHours(12), .TotalAmount = 30D}
        uow.CommitChanges()
        Dim view = Substitute.For(Of IExpensesMasterReport)()
        view.GSTRate.Returns(10.0)
        Dim list As XPCollection(Of Expenses) = Nothing
        view.ExpensesList = Arg.Do(Of XPCollection(Of Expenses))(Sub(l) list = l)

        Using presenter As New ExpensesMasterReportPresenter(view)
            presenter.GetExpenseList()
            ' With no dates set, only this expense is listed, and the 2024 ones fall outside the
            ' default range.
            Assert.Equal({soon.ExpenseGUID}, list.Select(Function(x) x.ExpenseGUID))
            Assert.Equal(Date.Today.AddDays(30), view.EndDate)

            view.StartDate = #3/1/2024#
            ' An expense at 5 PM on 3/10 is still included, while 3/11 is not.
            view.EndDate = #3/10/2024#
            presenter.GetExpenseList()
            Assert.Equal({exc.ExpenseGUID, inc.ExpenseGUID}, list.OrderBy(Function(x) x.ExpenseDate).Select(Function(x) x.ExpenseGUID))
            ' GST is recalculated. The expense without GST included goes from 5 to 0. The 110 with
            ' GST included at rate 10 gives 110 − 110/1.1 = 10 instead of 99.
            Assert.Equal({0D, 10D}, list.OrderBy(Function(x) x.ExpenseDate).Select(Function(x) x.GSTAmount))
            list.Remove(list.Single(Function(x) x.ExpenseGUID = exc.ExpenseGUID))
            ' Save deletes the removed expense and writes the new GST amount.
            presenter.Save()
        End Using

        Dim saved = New XPCollection(Of Expenses)(NewUow()).ToDictionary(Function(x) x.ExpenseGUID)
        Assert.False(saved.ContainsKey(exc.ExpenseGUID))
        Assert.Equal(10D, saved(inc.ExpenseGUID).GSTAmount)
        ' The included, late and future expenses remain.
        Assert.Equal(3, saved.Count)
    End Sub

End Class
