Imports vellaLix.Data

''' <summary>Maintenance presenters whose own code adds a filter, a sort, a load-time fix or a removal rule.</summary>
Public Class MaintenanceJobsTests
    Inherits DatabaseTest

    ''' <summary>
    ''' User 5 owns one visibility row and is the practitioner on another. The presenter, built for
    ''' user 5, should list only the row it owns, save an edit to it, and raise
    ''' CalendarVisibilityChanged with the list it saved.
    ''' </summary>
    <Fact>
    Public Sub CalendarVisibilityListsTheUsersCalendarsAndReportsTheSavedChoice()
        Dim uow = NewUow()
        Dim user As New Users(uow) With {.UserID = 5}, other As New Users(uow) With {.UserID = 6}
        Dim mine As New CalendarVisibility(uow) With {.User = user, .Practitioner = other, .ShowCalendar = True}
        Dim theirs As New CalendarVisibility(uow) With {.User = other, .Practitioner = user, .ShowCalendar = True}
        uow.CommitChanges()
        Dim presenter As New CalendarVisibilityPresenter(Substitute.For(Of ICalendarVisibility)(), 5)
        Dim reported As XPCollection(Of CalendarVisibility) = Nothing
        ' The handler keeps the collection passed with the event, so the test can compare it after
        ' the update.
        AddHandler presenter.CalendarVisibilityChanged, Sub(c) reported = c
        Dim calendars = presenter.GetCalendars()
        Assert.Equal(mine.CalendarVisibilityGUID, calendars.Cast(Of CalendarVisibility).Single().CalendarVisibilityGUID)
        calendars(0).ShowCalendar = False
        presenter.UpdateVisibleCalendars()
        ' Assert.Same requires the event to pass the very collection GetCalendars returned, not a
        ' reloaded copy.
        Assert.Same(calendars, reported)
        Assert.False(NewUow().GetObjectByKey(Of CalendarVisibility)(mine.CalendarVisibilityGUID).ShowCalendar)
    End Sub

    ''' <summary>
    ''' Of the four locations, one is inactive and one is a System row. Only the other two are
    ''' expected, in name order, even though Zeta was created before Alpha.
    ''' </summary>
    <Fact>
    Public Sub LocationsListsActiveUserLocationsByName()
        Dim uow = NewUow()
        Dim zeta As New Locations(uow) With {.Location = "Zeta"}, alpha As New Locations(uow) With {.Location = "Alpha"}
        Dim closed As New Locations(uow) With {.Location = "Closed", .LocationInactive = True}, sys As New Locations(uow) With {.Location = "Base", .System = True}
        uow.CommitChanges()
        Dim view = Substitute.For(Of ILocations)()
        Dim presenter As New LocationsPresenter(view)
        Assert.Equal({"Alpha", "Zeta"}, view.LocationsList.Cast(Of Locations).Select(Function(l) l.Location))
        ' After the sort, index 0 is Alpha, so the rename is checked against Alpha's LocationID.
        view.LocationsList(0).Location = "Aleph"
        presenter.Update()
        Assert.Equal("Aleph", NewUow().GetObjectByKey(Of Locations)(alpha.LocationID).Location)
    End Sub

    ''' <summary>
    ''' The reasons are created as Work then Anxiety, so the expected order only holds if the
    ''' presenter sorts by name.
    ''' </summary>
    <Fact>
    Public Sub ReferralReasonsAreListedByName()
        Dim uow = NewUow()
        Dim work As New ReferralReason(uow) With {.ReferralReason_ = "Work"}, anxiety As New ReferralReason(uow) With {.ReferralReason_ = "Anxiety"}
        uow.CommitChanges()
        Dim view = Substitute.For(Of IReferralReason)()
        Dim presenter As New ReferralReasonPresenter(view)
        Assert.Equal({"Anxiety", "Work"}, view.ReferralReasonList.Cast(Of ReferralReason).Select(Function(r) r.ReferralReason_))
    End Sub

    ''' <summary>
    ''' One snippet has only plain text and one already has rich text. Update runs with no edits, so
    ''' the plain snippet's rich text being "plain" afterwards shows the copy is made while the list
    ''' loads. The other snippet keeps its own rich text.
    ''' </summary>
    <Fact>
    Public Sub SnippetsGainRichTextFromPlainTextOnLoad()
        Dim uow = NewUow()
        Dim plain As New Snippets(uow) With {.SnippetText = "plain"}
        Dim rich As New Snippets(uow) With {.SnippetText = "text", .SnippetRichText = "rich"}
        uow.CommitChanges()
        Dim view = Substitute.For(Of ISnippets)()
        Dim presenter As New SnippetsPresenter(view)
        Assert.Equal(2, view.SnippetsList.Count)
        presenter.Update()
        Dim check = NewUow()
        Assert.Equal("plain", check.GetObjectByKey(Of Snippets)(plain.SnippetGUID).SnippetRichText)
        Assert.Equal("rich", check.GetObjectByKey(Of Snippets)(rich.SnippetGUID).SnippetRichText)
    End Sub

    ''' <summary>
    ''' Taking a row out of the view's list is treated as a delete: after Update, the whole table
    ''' read back from the database holds only VIC.
    ''' </summary>
    <Fact>
    Public Sub StateRegionRemovedFromTheListIsDeletedOnUpdate()
        Dim uow = NewUow()
        Dim nsw As New StateRegion(uow) With {.StateRegion_ = "NSW"}, vic As New StateRegion(uow) With {.StateRegion_ = "VIC"}
        uow.CommitChanges()
        Dim view = Substitute.For(Of IStateRegion)()
        Dim presenter As New StateRegionPresenter(view)
        view.StateRegionList.Remove(view.StateRegionList.Cast(Of StateRegion).First(Function(s) s.StateRegion_ = "NSW"))
        presenter.Update()
        Assert.Equal({"VIC"}, New XPCollection(Of StateRegion)(NewUow()).Cast(Of StateRegion).Select(Function(s) s.StateRegion_))
    End Sub

    ''' <summary>
    ''' Two SMS templates (contact type 3) and one default e-mail template (type 2) are stored. The
    ''' view asks for SMS messages, so only the two type-3 templates should be listed. Marking the
    ''' first one default and running CheckDefaults should clear the flag on the second, and leave
    ''' the e-mail template alone.
    ''' </summary>
    <Fact>
    Public Sub TemplatesOfTheMessageTypeKeepOneDefault()
        Dim uow = NewUow()
        Dim first As New Templates(uow) With {.ContactTypeID = 3, .TemplateText = "a"}
        Dim second As New Templates(uow) With {.ContactTypeID = 3, .DefaultTemplate = True}
        Dim email As New Templates(uow) With {.ContactTypeID = 2, .DefaultTemplate = True}
        uow.CommitChanges()
        Dim view = Substitute.For(Of ITemplates)()
        ' The return value is set before the presenter exists because the constructor uses
        ' MessageType to choose which templates to load.
        view.MessageType.Returns(ApplicationEnums.ReminderType.ReminderSMS)
        Dim presenter As New TemplatePresenter(view)
        Assert.Equal(2, view.TemplateList.Count)
        ' The current template is expected to be the first one created, not the one already
        ' flagged as default.
        Assert.Equal(first.TemplateID, view.Template.TemplateID)
        view.Template.DefaultTemplate = True
        presenter.CheckDefaults()
        presenter.SaveTemplates()
        Dim check = NewUow()
        Assert.True(check.GetObjectByKey(Of Templates)(first.TemplateID).DefaultTemplate)
        Assert.False(check.GetObjectByKey(Of Templates)(second.TemplateID).DefaultTemplate)
        Assert.True(check.GetObjectByKey(Of Templates)(email.TemplateID).DefaultTemplate)
    End Sub

    ''' <summary>
    ''' Referrers, titles and secure-messaging providers each come back sorted, and a title chosen
    ''' on a referrer is saved by Update.
    ''' </summary>
    <Fact>
    Public Sub ReferrersListByLastNameWithSortedLookupsAndProviders()
        Dim uow = NewUow()
        Dim smith As New Referrers(uow) With {.ReferrerLastName = "Smith"}, brown As New Referrers(uow) With {.ReferrerLastName = "Brown"}
        Dim mr As New Titles(uow) With {.Title = "Mr"}, dr As New Titles(uow) With {.Title = "Dr"}
        uow.CommitChanges()
        Dim view = Substitute.For(Of IReferrers)()
        Dim titles As XPCollection(Of Titles) = Nothing, providers As DataTable = Nothing
        view.TitlesList = Arg.Do(Of XPCollection(Of Titles))(Sub(x) titles = x)
        view.SecureMessagingProviderList = Arg.Do(Of DataTable)(Sub(x) providers = x)
        Dim presenter As New ReferrersPresenter(view)
        Assert.Equal({"Brown", "Smith"}, view.ReferrersList.Cast(Of Referrers).Select(Function(r) r.ReferrerLastName))
        Assert.Equal({"Dr", "Mr"}, titles.Cast(Of Titles).Select(Function(t) t.Title))
        ' Column 2 of the provider table holds the provider names. They are sorted here, so the
        ' check covers which four names are present but not the table's row order.
        Assert.Equal({"Argus", "Medical-Objects", "ReferralNet", "Unknown/None"}, providers.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(2))).OrderBy(Function(n) n))
        ' Sorting by last name puts Brown at index 0, so the saved title is checked on Brown.
        view.ReferrersList(0).ReferrerTitleGUID = dr.TitleGUID
        presenter.Update()
        Assert.Equal(dr.TitleGUID, NewUow().GetObjectByKey(Of Referrers)(brown.ReferrerGUID).ReferrerTitleGUID)
    End Sub

End Class
