''' <summary>The maintenance presenters that bind one whole table to their view and commit it through one unit of work.</summary>
Public Class MaintenanceListsTests
    Inherits DatabaseTest

    ''' <summary>
    ''' Each presenter type is mapped to the name of its view's list property. For each one, the
    ''' test stores a row and expects the list to grow by one. Where an Update method exists, it
    ''' then adds a row and, when a Delete method exists, deletes the first row, and reads both
    ''' results back through a fresh unit of work.
    ''' </summary>
    <Fact>
    Public Sub EachListPresenterListsTheTableAndCommitsAddsAndDeletes()
        Dim cases As New Dictionary(Of Type, String) From {
            {GetType(AppointmentStatusPresenter), "AppointmentStatusList"}, {GetType(BenefitTypesPresenter), "BenefitTypesList"},
            {GetType(CancellationReasonPresenter), "CancelReasonList"}, {GetType(CategoryExpensesPresenter), "CategoryExpensesList"},
            {GetType(EthnicityPresenter), "EthnicityList"}, {GetType(MaritalStatusPresenter), "MaritalStatusList"},
            {GetType(MedicationsPresenter), "MedicationsList"}, {GetType(TitlesPresenter), "TitlesList"},
            {GetType(ReminderTemplatePresenter), "ReminderTemplateList"}, {GetType(SnippetCategoryPresenter), "SnippetCategoryList"},
            {GetType(OccupationsPresenter), "OccupationsList"}, {GetType(PaymentTypesPresenter), "PaymentTypesList"},
            {GetType(PhoneTypesPresenter), "PhoneTypesList"}, {GetType(HealthFundPresenter), "HealthFundList"},
            {GetType(ReferralSourcePresenter), "ReferralSourceList"}, {GetType(SupplementsPresenter), "SupplementsList"},
            {GetType(MedicalConditionsPresenter), "MedicalConditionsList"}, {GetType(PostcodesPresenter), "PostcodeList"},
            {GetType(ItemsPresenter), "ItemsList"}, {GetType(ReferralReasonPresenter), "ReferralReasonList"}, {GetType(MBSPresenter), "MBSList"}, {GetType(DVAPresenter), "DVAList"},
            {GetType(CustomListPresenter), "CustomListList"}, {GetType(CustomListFieldPresenter), "CustomListFieldList"},
            {GetType(CustomListItemPresenter), "CustomListItemList"}, {GetType(GSTCodePresenter), "GSTCodeList"},
            {GetType(HolidayPresenter), "HolidayList"}, {GetType(SegmentPresenter), "SegmentList"},
            {GetType(StateRegionPresenter), "StateRegionList"}, {GetType(TaskTemplatePresenter), "TaskTemplateList"}}
        For Each c In cases
            ' The view interface is the type of the first constructor's first parameter. For
            ' example, TitlesPresenter's view exposes TitlesList, and that list's generic
            ' argument, Titles, is the row type.
            Dim viewType = c.Key.GetConstructors()(0).GetParameters()(0).ParameterType
            Dim listProperty = viewType.GetProperty(c.Value)
            Dim itemType = listProperty.PropertyType.GetGenericArguments()(0)
            ' Rows already in the table are counted first, so the "one more" check holds even when
            ' the table starts with rows.
            Dim seeded = New XPCollection(NewUow(), itemType).Count
            Dim arrange = NewUow()
            ' The row is created through its session constructor and committed with default
            ' values.
            Activator.CreateInstance(itemType, arrange)
            arrange.CommitChanges()

            ' This overload of Substitute.For takes the interface as a runtime Type, because the
            ' view type is only known through reflection.
            Dim view = Substitute.For({viewType}, {})
            Dim presenter As Object = Activator.CreateInstance(c.Key, view)
            ' presenter is typed As Object, so Load, Delete and Update are late-bound calls. Load
            ' is called only where the presenter defines it.
            If c.Key.GetMethod("Load") IsNot Nothing Then presenter.Load()
            Dim list As Object = listProperty.GetValue(view)
            Assert.True(list.Count = seeded + 1, c.Key.Name & " lists the stored row")
            If c.Key.GetMethod("Update") Is Nothing Then Continue For ' MBS and DVA only show their list
            ' The key property is the one marked with KeyAttribute. Its value is used to look up
            ' both rows after the commit.
            Dim key = itemType.GetProperties().First(Function(p) p.IsDefined(GetType(KeyAttribute), True))
            ' The added row is built in the list's own session, so the presenter's Update commits
            ' it.
            Dim existing = list(0), added = Activator.CreateInstance(itemType, list.Session)
            list.Add(added)
            Dim deletes = c.Key.GetMethod("Delete") IsNot Nothing
            If deletes Then presenter.Delete(existing)
            presenter.Update()
            Dim check = NewUow()
            Assert.True(check.GetObjectByKey(itemType, key.GetValue(added)) IsNot Nothing, c.Key.Name & " saves the added row")
            ' The existing row must be gone exactly when the presenter has a Delete method, and
            ' still present otherwise.
            Assert.True((check.GetObjectByKey(itemType, key.GetValue(existing)) Is Nothing) = deletes, c.Key.Name & " deletes")
        Next
    End Sub

End Class
