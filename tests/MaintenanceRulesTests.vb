Imports vellaLix.Data
Imports Tables = vellaLix.ApplicationEnums.MaintenanceTables

''' <summary>The rules the maintenance lists rest on: a row in use can't be deleted, pending changes, segment filters.</summary>
Public Class MaintenanceRulesTests
    Inherits DatabaseTest

    ''' <summary>
    ''' One state region is referenced by a postcode and the other is not. Appointment status 4 is
    ''' used by an appointment and status 5 is not. For StateRegion and AppointmentStatus,
    ''' OKToDelete is expected to refuse only keys that other rows still use.
    ''' </summary>
    <Fact>
    Public Sub RowsInUseByIntegerKeyCannotBeDeleted()
        Dim uow = NewUow()
        Dim used As New StateRegion(uow), free As New StateRegion(uow)
        uow.CommitChanges()
        ' The regions are committed before the postcode refers to one of them, and before their
        ' StateID values are passed to OKToDelete.
        Dim pc As New Postcode(uow) With {.StateRegion = used}, appt As New Appointments(uow) With {.StatusID = 4}
        uow.CommitChanges()
        Dim rule As New MaintenanceReferentialIntegrity()
        Assert.False(rule.OKToDelete(Tables.StateRegion, used.StateID))
        Assert.True(rule.OKToDelete(Tables.StateRegion, free.StateID))
        Assert.False(rule.OKToDelete(Tables.AppointmentStatus, 4))
        Assert.True(rule.OKToDelete(Tables.AppointmentStatus, 5))
        Assert.False(rule.OKToDelete(Tables.Holiday, 5)) ' no integer check for this table
    End Sub

    ''' <summary>
    ''' Each pair is a table and a GUID that some stored row refers to; OKToDelete must refuse it,
    ''' and must allow a fresh GUID. Item is checked through both appointments and invoice items.
    ''' ThirdPartyBiller is checked through a general-ledger row's client. The expense category is a
    ''' bare GUID, so that check only looks at the rows that refer to it.
    ''' </summary>
    <Fact>
    Public Sub RowsInUseByGuidKeyCannotBeDeleted()
        Dim uow = NewUow()
        Dim template As New TaskTemplate(uow), item As New Items(uow), billedItem As New Items(uow), payType As New PaymentTypes(uow)
        Dim referrer As New Referrers(uow), condition As New MedicalConditions(uow), payer As New Client(uow), segment As New Segment(uow)
        uow.CommitChanges()
        Dim category = Guid.NewGuid()
        Dim rows As Object() = {New Task(uow) With {.TaskTemplate = template.TaskTemplateGUID}, New Expenses(uow) With {.CategoryExpenseGUID = category},
            New Appointments(uow) With {.AppointmentItemGUID = item}, New InvoicesItems(uow) With {.ItemGUID = billedItem.ItemGUID},
            New GeneralLedger(uow) With {.GLPaymentTypeGUID = payType.PaymentTypeGUID, .Client = payer}, New Referral(uow) With {.Referrers = referrer},
            New ClientMedicalConditions(uow) With {.MedicalCondition = condition}, New ClientSegment(uow) With {.Segment = segment}}
        uow.CommitChanges()
        Dim inUse As New List(Of KeyValuePair(Of Tables, Guid)) From {
            New KeyValuePair(Of Tables, Guid)(Tables.Task, template.TaskTemplateGUID), New KeyValuePair(Of Tables, Guid)(Tables.CategoryExpense, category),
            New KeyValuePair(Of Tables, Guid)(Tables.Item, item.ItemGUID), New KeyValuePair(Of Tables, Guid)(Tables.Item, billedItem.ItemGUID),
            New KeyValuePair(Of Tables, Guid)(Tables.PaymentType, payType.PaymentTypeGUID), New KeyValuePair(Of Tables, Guid)(Tables.Referrer, referrer.ReferrerGUID),
            New KeyValuePair(Of Tables, Guid)(Tables.MedicalCondition, condition.MedicalConditionGUID), New KeyValuePair(Of Tables, Guid)(Tables.ThirdPartyBiller, payer.ClientGUID),
            New KeyValuePair(Of Tables, Guid)(Tables.Segment, segment.SegmentGUID)}
        Dim rule As New MaintenanceReferentialIntegrity()
        For Each c In inUse
            Assert.False(rule.OKToDelete(c.Key, c.Value), c.Key.ToString() & " in use")
            Assert.True(rule.OKToDelete(c.Key, Guid.NewGuid()), c.Key.ToString() & " unused")
        Next
        ' Holiday with a GUID is allowed, while Resources with a GUID and the string overload are
        ' both expected to refuse.
        Assert.True(rule.OKToDelete(Tables.Holiday, Guid.NewGuid()))
        Assert.False(rule.OKToDelete(Tables.Resources, Guid.NewGuid()))
        Assert.False(rule.OKToDelete("Holiday", "x"))
    End Sub

    ''' <summary>
    ''' HasChanges should be true after an edit to a listed row and false again after Update. On the
    ''' task-template screen, a delete alone should count as a pending change.
    ''' </summary>
    <Fact>
    Public Sub HasChangesFollowsPendingEditsAndDeletes()
        Dim uow = NewUow()
        Dim seg As New Segment(uow), tt As New TaskTemplate(uow)
        uow.CommitChanges()
        Dim segView = Substitute.For(Of ISegment)()
        Dim segments As New SegmentPresenter(segView)
        Assert.False(segments.HasChanges())
        segView.SegmentList(0).SegmentName = "VIP"
        Assert.True(segments.HasChanges())
        segments.Update()
        Assert.False(segments.HasChanges())

        Dim taskView = Substitute.For(Of ITaskTemplate)()
        Dim tasks As New TaskTemplatePresenter(taskView)
        tasks.Load()
        Assert.False(tasks.HasChanges())
        tasks.Delete(tasks.TaskList(0))
        Assert.True(tasks.HasChanges())
    End Sub

    ''' <summary>
    ''' The assignments are stored in the order Cy, Bob, Ann, yet every result is expected in
    ''' first-name order. "all" returns every assignment, and "C , A" is a comma list whose names
    ''' have spaces around them. "None" returns nothing. The unallocated list holds the one client
    ''' with no segment.
    ''' </summary>
    <Fact>
    Public Sub SegmentClientListsFollowTheSelection()
        Dim uow = NewUow()
        Dim ann As New Client(uow) With {.ClientEntryTypeID = 1, .FirstName = "Ann"}, bob As New Client(uow) With {.ClientEntryTypeID = 1, .FirstName = "Bob"}
        Dim cy As New Client(uow) With {.ClientEntryTypeID = 1, .FirstName = "Cy"}, dee As New Client(uow) With {.ClientEntryTypeID = 1, .FirstName = "Dee"}
        Dim a As New Segment(uow) With {.SegmentName = "A"}, b As New Segment(uow) With {.SegmentName = "B"}, c As New Segment(uow) With {.SegmentName = "C"}
        Dim rows = {New ClientSegment(uow) With {.Client = cy, .Segment = c}, New ClientSegment(uow) With {.Client = bob, .Segment = b},
                    New ClientSegment(uow) With {.Client = ann, .Segment = a}}
        uow.CommitChanges()
        Dim presenter As New ClientSegmentPresenter(Substitute.For(Of IClientSegment)())
        ' The helper turns a selection string into the first names of the matching assignments, as
        ' an array.
        Dim names = Function(selection As String) presenter.GetSegmentClientList(selection).Cast(Of ClientSegment).Select(Function(s) s.Client.FirstName).ToArray()
        Assert.Equal({"Ann", "Bob", "Cy"}, names("all"))
        Assert.Equal({"Ann", "Cy"}, names("C , A"))
        Assert.Empty(names("None"))
        Dim unallocated = presenter.GetUnallocatedClientList()
        ' The unallocated list holds ViewRecord rows, read here by the column name
        ' "ClientFirstLastName".
        Assert.Equal({"Dee"}, unallocated.Cast(Of ViewRecord).Select(Function(r) CStr(r("ClientFirstLastName"))))
    End Sub

End Class
