Imports System.IO
Imports vellaLix.Data

Public Class LettersTests
    Inherits DatabaseTest
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets a fresh temp folder, and Dispose deletes it with its contents.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "letters_" & Guid.NewGuid().ToString("N"))
    Private _client As Client
    Private _appointment As Appointments
    Private _referral As Referral

    ''' <summary>A client of practitioner 5 (logged in, primary practitioner) with an e-mail, a current and an old referral, and an appointment at a location.</summary>
    Private Sub ArrangeClient()
        Dim uow = NewUow()
        Dim user = LogIn(uow, 5)
        user.UserFirstName = "Pat"
        user.UserLastName = "Doe"
        _client = New Client(uow) With {.FirstName = "Ann", .LastName = "Lee", .ClientEntryTypeID = 1}
        Dim access As New ClientAccess(uow) With {.Client = _client, .User = user, .PrimaryPractitioner = True, .Demographics = 1}
        Dim mail As New Data.Email(uow) With {.Client = _client, .EmailAddress = "ann@example.test"}
        Dim referrer As New Referrers(uow) With {.ReferrerFirstName = "Rob", .ReferrerLastName = "Ray"}
        _referral = New Referral(uow) With {.Client = _client, .Referrers = referrer, .IsCurrentReferral = True}
        Dim old As New Referral(uow) With {.Client = _client, .Referrers = referrer, .IsCurrentReferral = False}
        Dim location As New Locations(uow) With {.Location = "North", .LocationPhone = "0299990000"}
        uow.CommitChanges()
        ' LabelID holds the stored location's ID, from which the merge data reads "North". The
        ' 14:05 to 14:50 slot gives a 45-minute duration.
        _appointment = New Appointments(uow) With {.Client = _client, .PractitionerID = 5, .LabelID = location.LocationID,
            .AppointmentDate = #2030-03-04#, .AppointmentStartTime = #2030-03-04 14:05#, .AppointmentEndTime = #2030-03-04 14:50#}
        uow.CommitChanges()
    End Sub

    ''' <summary>
    ''' xUnit builds a new class instance per test and disposes it afterwards, so each test's folder
    ''' is removed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(_folder) Then Directory.Delete(_folder, True)
    End Sub

    Private Function NewView() As ITemplateEditorTX
        ' Only the .docx file counts as a letter template; notes.txt is there to show that other
        ' files are skipped.
        Directory.CreateDirectory(_folder)
        File.WriteAllText(Path.Combine(_folder, "Referral Letter.docx"), "x")
        File.WriteAllText(Path.Combine(_folder, "notes.txt"), "x")
        Dim layout = Path.Combine(_folder, "layout.xml")
        ' The layout lists three items, each as a name and a caption. The tests expect the client
        ' item among the client fields, and the CN item, as "Pain Score", among the consultation
        ' items.
        File.WriteAllText(layout, "<XtraSerializer><property name=""Items"">" &
            Item("ClientCustomShoeSize", "ShoeSize") & Item("CNPainScore", "PainScore") & Item("HTNotes", "HTNotes") & "</property></XtraSerializer>")
        Dim view = Substitute.For(Of ITemplateEditorTX)()
        view.LayoutFilePath.Returns(layout)
        view.TemplateLocation = _folder
        view.UserID = 5
        Return view
    End Function

    ''' <summary>
    ''' Builds one serialized layout item with its type, name and caption.
    ''' </summary>
    Private Shared Function Item(name As String, text As String) As String
        Return "<property><property name=""TypeName"">LayoutControlItem</property><property name=""Name"">" & name &
               "</property><property name=""Text"">" & text & "</property></property>"
    End Function

    <Fact>
    Public Sub OpeningTheEditorAndChoosingAClientAndAppointmentFillsTheMergeData()
        ArrangeClient()
        Dim view = NewView()
        Dim presenter As New TemplateEditorDXPresenter(view)

        ' The template list shows file names without their extension.
        Assert.Equal({"Referral Letter"}, view.LetterTemplateList.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Report"))))
        ' The caption "PainScore" is listed as "Pain Score", split at its capital.
        Assert.Equal({"Pain Score"}, view.ConsultationItems.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Field"))))
        Dim clientFields = view.ClientItems.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("FieldName"))).ToList()
        Assert.Contains("ClientCustomShoeSize", clientFields)
        Assert.Contains("LastName", clientFields)
        Assert.Contains("PractitionerFullName", view.AppointmentItems.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("FieldName"))))
        ' The only client of user 5 is shown as first name then last name.
        Assert.Equal({"Ann Lee"}, view.ClientList.Select(Function(c) c.ClientFirstLastName))
        ' Client tables map a spaced display name to its field name.
        Assert.Equal("MedicationsCurrent", view.ClientTables.Select("Field = 'Medications Current'").Single()("FieldName"))

        ' Loads the client's appointments; only the one made in ArrangeClient exists.
        presenter.GetClientAppointmentList(_client.ClientGUID)
        Assert.Equal(1, view.ClientAppointmentList.Count)
        view.ClientGUID = _client.ClientGUID
        view.AppointmentGUID = _appointment.AppointmentGUID
        ' Uses the client and appointment GUIDs set on the view just above.
        presenter.GetLetterData()

        Dim appt = view.AppointmentData.Rows(0)
        Assert.Equal({"North", "Pat Doe", "45"}, {appt("Location"), appt("PractitionerFullName"), appt("AppointmentDuration")}.Select(Function(v) CStr(v)))
        ' Only the current referral is returned, not the older one.
        Assert.Equal({_referral.ReferralGUID}, view.ReferrerData.Rows.Cast(Of DataRow).Select(Function(r) CType(r("ReferralGUID"), Guid)))
        Assert.Equal("Rob Ray", view.ReferrerData.Rows(0)("ReferrerFullName"))
        Assert.Equal("ann@example.test", view.ClientEmailData.Rows(0)("EmailAddress"))
        Assert.Equal("Lee", view.ClientData(0).LastName)
    End Sub

    <Fact>
    Public Sub LetterDataLoadsWithNoClientChosen()
        ArrangeClient()
        Dim view = NewView()
        Dim presenter As New TemplateEditorDXPresenter(view)
        ' With no client or appointment set on the view, the data loads without error and comes
        ' back empty.
        presenter.GetLetterData()
        Assert.Equal(0, view.ReferrerData.Rows.Count)
        Assert.Empty(view.ClientData)
    End Sub

    <Fact>
    Public Sub AddingASnippetStoresItAndReloadsTheCategories()
        ArrangeClient()
        Dim uow = NewUow()
        Dim category As New SnippetCategory(uow) With {.SnippetCategoryDescription = "Closings"}
        uow.CommitChanges()
        Dim view = NewView()
        Dim presenter As New TemplateEditorDXPresenter(view)
        ' The arguments are the description, the category GUID, the plain text and the rich text,
        ' as the assertions below show.
        presenter.AddSnippet("Thanks", category.SnippetCategoryGUID, "Kind regards", "{\rtf1 Kind regards}")

        Dim snippet = Assert.Single(New XPCollection(Of Snippets)(NewUow()))
        Assert.Equal({"Thanks", "Kind regards", "{\rtf1 Kind regards}", "Closings"},
                     {snippet.SnippetDescription, snippet.SnippetText, snippet.SnippetRichText, snippet.SnippetCategory.SnippetCategoryDescription})
        ' Categories are pushed twice: once when the presenter is built and again after the
        ' snippet is added.
        view.Received(2).SnippetItems = Arg.Any(Of XPCollection(Of SnippetCategory))()
        Assert.Equal("Closings", view.SnippetItems(0).SnippetCategoryDescription)
    End Sub

    <Fact>
    Public Sub ReminderTextTakesTheAppointmentsClientLocationAndPractitioner()
        ArrangeClient()
        ' Each bracketed tag is filled from the appointment, its client, its location and its
        ' practitioner, or from the user name passed in. 4 March 2030 is a Monday, and 14:05
        ' becomes 02:05 PM.
        Dim text = New MessageTransformer().ProcessReminderMessage(
            "[ClientFirstName] ([ClientFullName]): [DayOfWeek] [Date] [Time] at [Location] ([LocationPhone]) with [PractitionerFullName]. [UserFullName][LocationSuburb][Unknown]",
            _appointment.AppointmentGUID, "Desk", "dd/MM/yyyy")
        ' [LocationSuburb] becomes empty because no suburb was set, while the unrecognised tag
        ' [Unknown] is left as it is.
        Assert.Equal("Ann (Ann Lee): Monday 04/03/2030 02:05 PM at North (0299990000) with Pat Doe. Desk[Unknown]", text)
        ' When no appointment matches, every appointment-based tag becomes empty and only the user
        ' name passed in is filled.
        text = New MessageTransformer().ProcessReminderMessage("[ClientFirstName], [Date] [Time] with [PractitionerFullName]. [UserFullName]", Guid.Empty, "Desk", "dd/MM/yyyy")
        Assert.Equal(",   with . Desk", text)   ' no appointment
    End Sub

    <Fact>
    Public Sub RecipientListsAreOfferedEditsSavedAndAReferrerInUseIsKeptFromDeletion()
        ArrangeClient()
        Dim view = Substitute.For(Of ISelectRecipient)()
        Dim providers As DataTable = Nothing
        view.SecureMessagingProviderList = Arg.Do(Of DataTable)(Sub(t) providers = t)
        Dim presenter As New SelectRecipientPresenter(view)
        ' The third column of the provider table holds these four names in this order.
        Assert.Equal({"Argus", "Medical-Objects", "ReferralNet", "Unknown/None"}, providers.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(2))))

        ' The only referrer is Rob, from ArrangeClient.
        Dim referrer = view.ReferrerList.Single()
        referrer.ReferrerEmail = "rob@example.test"
        presenter.Save()
        Assert.Equal("rob@example.test", NewUow().GetObjectByKey(Of Referrers)(referrer.ReferrerGUID).ReferrerEmail)

        view.RecipientGUID.Returns(referrer.ReferrerGUID)
        ' Returns False for a referrer that referrals still point to, and True for a GUID nothing
        ' refers to.
        Assert.False(presenter.CheckReferentialIntegrity())
        view.RecipientGUID.Returns(Guid.NewGuid())
        Assert.True(presenter.CheckReferentialIntegrity())
    End Sub

End Class
