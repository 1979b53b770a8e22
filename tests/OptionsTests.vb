Imports vellaLix.Data
Imports MPClaiming.ClaimingComAu

Public Class OptionsTests
    Inherits DatabaseTest

    <Fact>
    Public Sub InvoiceOptionsAreShownSavedAndReachTheNumbering()
        Dim uow = NewUow()
        ' Four locations are created: two active, one inactive and one system entry.
        Dim locations = {New Locations(uow) With {.Location = "South"}, New Locations(uow) With {.Location = "North"},
                         New Locations(uow) With {.Location = "Old", .LocationInactive = True}, New Locations(uow) With {.Location = "<All>", .System = True}}
        uow.CommitChanges()
        Dim view = Substitute.For(Of IOptions_Invoices)()
        Dim shown As XPCollection(Of Locations) = Nothing
        view.Locations = Arg.Do(Of XPCollection(Of Locations))(Sub(l) shown = l)
        Dim presenter As New Options_InvoicesPresenter(view)
        ' Only active, non-system locations are shown, sorted by name, so North comes before South
        ' even though it was created second.
        Assert.Equal({"North", "South"}, shown.Select(Function(l) l.Location))

        ' Each setter stores its option at once; there is no separate save call.
        presenter.SetInvoiceNumberingPerLocation(True)
        presenter.SetAllowInvoicePriceEditing(True)
        presenter.SetConfirmInvoicePrintedOK(True)
        presenter.SetMultipleClientsPerThirdPartyInvoice(False)
        ' A second presenter on a fresh view loads the stored values into the view's properties,
        ' which shows they were persisted.
        Dim reopened = Substitute.For(Of IOptions_Invoices)()
        Dim unused As New Options_InvoicesPresenter(reopened)
        Assert.Equal({True, True, True, False}, {reopened.InvoiceNumberingPerLocation, reopened.AllowInvoicePriceEditing,
                                                 reopened.ConfirmInvoicePrintedOK, reopened.AllowMultipleClientsPerInvoice})
        ' The per-location numbering flag is also read back as True through the configuration
        ' helper.
        Assert.True(MPLicense.Config.GetInvoiceNumberingPerLocation())
    End Sub

    <Fact>
    Public Sub FinanceExportSettingsAreSavedAndShownAgain()
        ' Values are set through one presenter and read back through a new one on a fresh view, so
        ' they must have been stored in between.
        Dim presenter As New Options_FinExportsPresenter(Substitute.For(Of IOptions_FinExports)())
        presenter.SetMYOBDepositAccNo("1-1110")
        presenter.SetXeroAPIKey("KEY9")
        presenter.SetXeroDepositAccNo("090")
        Dim view = Substitute.For(Of IOptions_FinExports)()
        Dim unused As New Options_FinExportsPresenter(view)
        Assert.Equal({"1-1110", "KEY9", "090"}, {view.MYOBDepositAccNo, view.XeroAPIKey, view.XeroDepositAccNo})
    End Sub

    <Fact>
    Public Sub ClaimingSettingsAreSavedAndLicencedAuthGroupsAddedOrUpdated()
        ' Same round trip: set through one presenter, then read back by a new presenter on a fresh
        ' view.
        Dim presenter As New Options_CertificatesPresenter(Substitute.For(Of IOptions_Certificates)())
        presenter.SetClaimingComAccessMethod("Cloud")
        presenter.SetMedicareLicense("LIC-1")
        Dim view = Substitute.For(Of IOptions_Certificates)()
        presenter = New Options_CertificatesPresenter(view)
        ' The new presenter's constructor fills the view with the saved access method and licence
        ' text.
        Assert.Equal({"Cloud", "LIC-1"}, {view.ClaimingComAccessMethod, view.MedicareLicenseText})

        Dim uow = NewUow()
        ' Group 7 already exists with name Old name, active and minor ID 1.
        Dim existing As New MedicareAuthGroup(uow) With {.AuthGroupId = 7, .AuthGroupName = "Old name", .AuthGroupActive = True, .MinorId = 1}
        uow.CommitChanges()
        Dim licence As New MedicareLicense()
        licence.authGroupLicenses.Add(New AuthGroupLicense With {.id = 7, .name = "New name", .active = False, .minorID = 2})
        licence.authGroupLicenses.Add(New AuthGroupLicense With {.id = 8, .name = "Group 8", .active = True, .minorID = 3})
        ' The licence lists group 7 with different values and a new group 8.
        presenter.UpdateAuthGroupData(licence)

        Dim groups = New XPCollection(Of MedicareAuthGroup)(NewUow()).OrderBy(Function(g) g.AuthGroupId).
            Select(Function(g) $"{g.AuthGroupId}:{g.AuthGroupName}:{g.AuthGroupActive}:{g.MinorId}")
        ' For the existing group 7 only the active flag is taken from the licence, so True becomes
        ' False while the name and minor ID keep their stored values. Group 8 is added with every
        ' value from the licence.
        Assert.Equal({"7:Old name:False:1", "8:Group 8:True:3"}, groups)
    End Sub

    ''' <summary>Users 1 (Ann), 2 (Bob) and 3 (disabled); calendar rows user 1 sees practitioner 2 and 3, user 2 sees practitioner 1.</summary>
    Private Shared Sub ArrangeCalendars()
        Dim uow = NewUow()
        Dim ann As New Users(uow) With {.UserID = 1, .UserFirstName = "Ann", .UserLastName = "Lee", .UserEnabled = True}
        Dim bob As New Users(uow) With {.UserID = 2, .UserFirstName = "Bob", .UserLastName = "Ray", .UserEnabled = True}
        Dim off As New Users(uow) With {.UserID = 3, .UserFirstName = "Cy", .UserLastName = "Off", .UserEnabled = False}
        ' Only the first row sets ShowCalendar. User 1's rows order practitioner 3 at 1 and
        ' practitioner 2 at 2.
        Dim rows = {New CalendarVisibility(uow) With {.User = ann, .Practitioner = bob, .CalendarOrder = 2, .ShowCalendar = True},
                    New CalendarVisibility(uow) With {.User = ann, .Practitioner = off, .CalendarOrder = 1},
                    New CalendarVisibility(uow) With {.User = bob, .Practitioner = ann, .CalendarOrder = 1}}
        uow.CommitChanges()
    End Sub

    <Fact>
    Public Sub AdminSeesEnabledUsersTheirCalendarsAndAddsAndEditsRows()
        ArrangeCalendars()
        Dim view = Substitute.For(Of IOptions_CalendarManagement)()
        Dim presenter As New Options_CalendarManagementPresenter(view)
        ' The user list holds enabled users only, shown as first and last name, so the disabled
        ' user 3 is left out.
        Assert.Equal({"Ann Lee", "Bob Ray"}, view.UserList.Select(Function(u) u.UserFirstLastName))

        presenter.GetCalendars(1)
        ' For user 1 only the row for practitioner 2 comes back, and the row for user 3 is left
        ' out.
        Assert.Equal({2}, view.CalendarList.Select(Function(c) c.Practitioner.UserID))
        ' The edit is made on the view's list, and SaveChanges stores it.
        view.CalendarList(0).CalendarReadOnly = True
        presenter.SaveChanges()
        ' Adds a row letting user 2 see their own calendar, so user 2 now has rows for
        ' practitioners 1 and 2.
        presenter.AddCV(2, 2)

        presenter.GetCalendars(2)
        ' Sorted here because the order of the returned rows is not what is being checked.
        Assert.Equal({1, 2}, view.CalendarList.Select(Function(c) c.Practitioner.UserID).OrderBy(Function(i) i))
        ' A fresh unit of work confirms that the read-only flag on user 1's row for practitioner 2
        ' was saved.
        Dim stored = New XPCollection(Of CalendarVisibility)(NewUow()).Single(Function(c) c.User.UserID = 1 AndAlso c.Practitioner.UserID = 2)
        Assert.True(stored.CalendarReadOnly)
    End Sub

    <Fact>
    Public Sub MyCalendarsComeInOrderAndEditsAndViewerDeletionsAreSaved()
        ArrangeCalendars()
        Dim view = Substitute.For(Of IOptions_Calendar)()
        ' The presenter loads the calendars of the user the view names, here user 1.
        view.UserID.Returns(1)
        Dim presenter As New Options_CalendarsPresenter(view)
        ' Calendars come in CalendarOrder, practitioner 3 at 1 before practitioner 2 at 2. This
        ' view includes the row the admin view left out.
        Assert.Equal({3, 2}, presenter.ModelCalendars.Select(Function(c) c.Practitioner.UserID))
        ' Viewers are the rows where user 1 is the practitioner, which is only user 2's row.
        Assert.Equal({2}, presenter.ModelMycalendarViewers.Select(Function(c) c.User.UserID))

        ' Moving practitioner 3 to order 5 puts it after practitioner 2 at order 2.
        presenter.ModelCalendars(0).CalendarOrder = 5
        ' The calendar edit is saved along with the viewers, and RefreshCalendarList then
        ' requeries in order, giving 2 then 3.
        presenter.Update_MyCalendarViewers()
        presenter.RefreshCalendarList()
        Assert.Equal({2, 3}, presenter.ModelCalendars.Select(Function(c) c.Practitioner.UserID))

        ' The view's current calendar and viewer select what the delete acts on.
        view.Calendar = presenter.ModelCalendars(0)
        view.MyCalendarViewer = presenter.ModelMycalendarViewers(0)
        ' The deletion is followed by a save. Afterwards user 2's row is gone and only user 1's
        ' two rows remain.
        presenter.Delete_MyCalendarViewer()
        presenter.Update_MyCalendarViewers()
        Assert.Empty(presenter.ModelMycalendarViewers)
        Assert.Equal({"1>2", "1>3"}, New XPCollection(Of CalendarVisibility)(NewUow()).Select(Function(c) $"{c.User.UserID}>{c.Practitioner.UserID}").OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub CancelRejectsEditsToTheLoggedInUsersCalendars()
        ArrangeCalendars()
        ' The options presenter loads the calendars of the user ID stored in the configuration,
        ' here user 1.
        MPLicense.Config.SetRegistryValue("UserID", "1")
        Dim presenter As New OptionsPresenter(Substitute.For(Of IOptions)())
        ' Neither edit is saved, so CancelCalendarUpdates must roll both back.
        presenter.ModelCalendars(0).CalendarOrder = 9
        presenter.ModelMycalendarViewers(0).CalendarReadOnly = True
        presenter.CancelCalendarUpdates()
        ' After the cancel the orders are back to 1 and 2, and the viewer's read-only flag is
        ' False again.
        Assert.Equal({"3:1", "2:2"}, presenter.ModelCalendars.Select(Function(c) $"{c.Practitioner.UserID}:{c.CalendarOrder}"))
        Assert.Equal({"2:False"}, presenter.ModelMycalendarViewers.Select(Function(c) $"{c.User.UserID}:{c.CalendarReadOnly}"))
    End Sub

    <Fact>
    Public Sub PracticeLocationsAndDivisionOfGeneralPracticeAreSaved()
        Dim uow = NewUow()
        Dim pc As New Postcode(uow) With {.Postcode_ = "2000", .Suburb = "Sydney"}
        Dim locations = {New Locations(uow) With {.Location = "North"}, New Locations(uow) With {.Location = "Old", .LocationInactive = True},
                         New Locations(uow) With {.Location = "<All>", .System = True}}
        uow.CommitChanges()
        Dim view = Substitute.For(Of IOptions_PracticeInformation)()
        Dim presenter As New Options_PracticeInformationPresenter(view)
        ' Practice information also lists inactive locations and leaves out only the system entry.
        Assert.Equal({"North", "Old"}, presenter.ModelLocations.Select(Function(l) l.Location))

        ' The only postcode and a phone number are put on the first location, and ApplyChanges
        ' then saves both.
        presenter.ModelLocations(0).Postcode = presenter.ModelPostcodes.Single()
        presenter.ModelLocations(0).LocationPhone = "0299990000"
        presenter.ApplyChanges()
        ' Update_DivisionOfGP reads the value from the view, so the view must return it first.
        view.DivisionOfGeneralPractice.Returns("Inner West")
        presenter.Update_DivisionOfGP()

        Dim north = New XPCollection(Of Locations)(NewUow()).Single(Function(l) l.Location = "North")
        Assert.Equal({"Sydney", "0299990000"}, {north.Postcode.Suburb, north.LocationPhone})
        ' A new presenter reads the saved division back.
        Assert.Equal("Inner West", New Options_PracticeInformationPresenter(view).GetDivisionOfGeneralPractice())
    End Sub

    <Fact>
    Public Sub DatabaseBackupLeavesAZipOfTheDumpInANewFolder()
        ' The folder does not exist yet, which is what triggers the create-folder question.
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "opt-backup-" & Guid.NewGuid().ToString("N"))
        Dim view = Substitute.For(Of IOptions_DatabaseBackup)()
        Try
            ' Answering Yes lets the backup create the missing folder.
            Using boxes As New MessageBoxes(Windows.Forms.DialogResult.Yes)
                Assert.True(New Options_DatabaseBackupPresenter(view).DatabaseBackup(folder, False))
                ' The create-folder question is the only message shown.
                Assert.Equal({"Directory not found: Backup Location Directory not found. Do you wish to create it?"}, boxes.Texts)
            End Using
            Dim zip = Assert.Single(IO.Directory.GetFiles(folder))
            ' The zip name has a fixed prefix followed by eight digits, an underscore and six
            ' digits.
            Assert.Matches("mpDB_network_\d{8}_\d{6}\.zip$", zip)
            Using archive As New ICSharpCode.SharpZipLib.Zip.ZipFile(zip)
                Dim entry = Assert.Single(archive.Cast(Of ICSharpCode.SharpZipLib.Zip.ZipEntry)())
                Assert.Equal("vellaLix.bak", entry.Name)
                Using reader As New IO.StreamReader(archive.GetInputStream(entry))
                    ' The entry's first five characters must be PGDMP, so the entry holds the dump
                    ' itself.
                    Assert.Equal("PGDMP", New String(Enumerable.Range(0, 5).Select(Function(i) ChrW(reader.Read())).ToArray()))
                End Using
            End Using
            ' The presenter reports progress through the view's status bar text.
            view.Received().StatusBarText = "Backing up database"
        Finally
            If IO.Directory.Exists(folder) Then IO.Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub SettingsAndDocumentBackupsRestoreDeletedAndChangedFilesInPlaceAndOnlyDocumentsKeepSdfFiles()
        Dim root = IO.Path.Combine(IO.Path.GetTempPath(), "opt-files-" & Guid.NewGuid().ToString("N"))
        Dim source = IO.Path.Combine(root, "source")
        IO.Directory.CreateDirectory(IO.Path.Combine(source, "sub"))
        ' A .sdf file sits in the source folder for both runs. Settings backups leave it out and
        ' document backups keep it.
        IO.File.WriteAllText(IO.Path.Combine(source, "Settings.sdf"), "x")
        MPLicense.Config.SetRegistryValue("DatabaseBackupLocation", IO.Path.Combine(root, "backups"))
        Dim view = Substitute.For(Of IOptions_DatabaseBackup)()
        ' Settings and document backups both point at the same source folder, so one folder serves
        ' both runs.
        view.SettingsAndTemplatesLocation.Returns(source)
        view.DocumentStorageLocal.Returns(source)
        Try
            Dim presenter As New Options_DatabaseBackupPresenter(view)
            For Each kind In {"Settings", "Documents"}
                ' The files are rewritten at the start of each run, so both backups zip the same
                ' original content.
                IO.File.WriteAllText(IO.Path.Combine(source, "a.txt"), "a")
                IO.File.WriteAllText(IO.Path.Combine(source, "sub", "letter.rtf"), "b")
                ' Any Yes/No question asked during the backup is answered Yes.
                Using boxes As New MessageBoxes(Windows.Forms.DialogResult.Yes)
                    If kind = "Settings" Then presenter.SettingsBackup(source) Else presenter.DocumentBackup(source, "Local")
                End Using
                ' Each kind writes one zip with its own name prefix in the backup location, so
                ' Single fails if a run writes none or several.
                Dim zip = IO.Directory.GetFiles(IO.Path.Combine(root, "backups"), If(kind = "Settings", "mpSettings_*.zip", "mpDocs_local_*.zip")).Single()
                Using archive As New ICSharpCode.SharpZipLib.Zip.ZipFile(zip)
                    ' Entries keep the source folder's name as a prefix. With ordinal sorting the
                    ' capital S of Settings.sdf sorts before a, so that entry comes first.
                    Assert.Equal(If(kind = "Settings", {"source/a.txt", "source/sub/letter.rtf"}, {"source/Settings.sdf", "source/a.txt", "source/sub/letter.rtf"}),
                                 archive.Cast(Of ICSharpCode.SharpZipLib.Zip.ZipEntry)().Select(Function(e) e.Name).OrderBy(Function(n) n, StringComparer.Ordinal))
                End Using
                ' Deleting one file and changing another sets up both cases the restore has to
                ' undo.
                IO.File.Delete(IO.Path.Combine(source, "a.txt"))
                IO.File.WriteAllText(IO.Path.Combine(source, "sub", "letter.rtf"), "changed")

                ' RestoreFile puts the deleted file back and overwrites the changed one with the
                ' zipped content.
                Assert.True(presenter.RestoreFile(zip, kind))
                Assert.Equal({"a", "b"}, {IO.File.ReadAllText(IO.Path.Combine(source, "a.txt")), IO.File.ReadAllText(IO.Path.Combine(source, "sub", "letter.rtf"))})
                ' The restore writes into the original folder and leaves no extra folder beside
                ' it.
                Assert.Equal({"backups", "source"}, IO.Directory.GetDirectories(root).Select(AddressOf IO.Path.GetFileName).OrderBy(Function(n) n))
            Next
        Finally
            MPLicense.Config.SetRegistryValue("DatabaseBackupLocation", "")
            IO.Directory.Delete(root, True)
        End Try
    End Sub

    <Fact>
    Public Sub SettingsAreSavedAndLoadedBackWithCredentialsEncrypted()
        Dim settings As New MPSettings()
        ' LoadSettings returns True when the settings load.
        Assert.True(settings.LoadSettings())
        Try
            settings.SMTPServer = "mail.clinic.test"
            settings.SMTPPassword = "s3cret"
            settings.AppointmentDefaultDuration = 45
            ' SaveSettings returns 0 on success.
            Assert.Equal(0, settings.SaveSettings())
            ' The stored password differs from the plain text, so it is not kept as entered.
            Assert.NotEqual("s3cret", MPLicense.Config.GetRegistryValue("SMTPPassword"))

            Dim loaded As New MPSettings()
            Assert.True(loaded.LoadSettings())
            ' A fresh object loads the password back as plain text and the duration as 45.
            Assert.Equal({"mail.clinic.test", "s3cret", "45"}, {loaded.SMTPServer, loaded.SMTPPassword, CStr(loaded.AppointmentDefaultDuration)})
        Finally
            ' Each key is cleared afterwards so the values do not reach later tests.
            For Each key In {"SMTPServer", "SMTPPassword", "AppointmentDefaultDuration"}
                MPLicense.Config.SetRegistryValue(key, "")
            Next
        End Try
    End Sub

    <Fact>
    Public Sub OnlineBookingAndTyroSettingsAreSavedAndLoadedBack()
        ' The keys are listed up front so the Finally block can clear each stored value.
        Dim keys = {"OnlineBookingServer", "OnlineBookingDatabase", "OnlineBookingUserName", "OnlineBookingPassword",
                    "OnlineAppointmentSyncPeriod", "OnlinePractitionerScheduleUpdate", "TyroSiteReference"}
        Dim settings As New MPSettings()
        Assert.True(settings.LoadSettings())
        Try
            settings.OnlineBookingServer = "book.clinic.test"
            settings.OnlineBookingDatabase = "bookings"
            settings.OnlineBookingUserName = "web"
            settings.OnlineBookingPassword = "pw"
            settings.OnlineAppointmentSyncPeriod = 15
            settings.OnlinePractitionerScheduleUpdate = 3
            settings.TyroSiteReference = "SITE-42"
            Assert.Equal(0, settings.SaveSettings())

            Dim loaded As New MPSettings()
            Assert.True(loaded.LoadSettings())
            ' All seven values survive a save and a load into a fresh object, with the integers
            ' compared as text.
            Assert.Equal({"book.clinic.test", "bookings", "web", "pw", "15", "3", "SITE-42"},
                         {loaded.OnlineBookingServer, loaded.OnlineBookingDatabase, loaded.OnlineBookingUserName, loaded.OnlineBookingPassword,
                          CStr(loaded.OnlineAppointmentSyncPeriod), CStr(loaded.OnlinePractitionerScheduleUpdate), loaded.TyroSiteReference})
        Finally
            For Each key In keys
                MPLicense.Config.SetRegistryValue(key, "")
            Next
        End Try
    End Sub

    <Fact>
    Public Sub DatabaseChosenInTheSettingsIsTheOneConnectedToAlsoAfterALoadAndSave()
        Dim uow = NewUow()
        LogIn(uow, 5, 4000)
        Dim ada As New Client(uow) With {.FirstName = "Ada", .LastName = "Lovelace", .ClientEntryTypeID = 1}
        uow.CommitChanges()
        ' Counts the clients found by last name through a new search presenter, so each call runs
        ' against whatever database the current settings connect to.
        Dim found = Function() New ClientSearchPresenterNew(Substitute.For(Of IClientSearchNew)(), ClientSearchPresenterNew.SearchByOption.All, "").GetClientsByAll("Lovelace", Nothing).Rows.Count
        Dim settings As New MPSettings()
        settings.LoadSettings()
        ' The database currently chosen is kept so it can be put back.
        Dim chosen = settings.LocalDBName
        settings.LocalSQLServer = ".\MP"
        settings.LocalDBPassword = "postgres"
        ' Pointing the settings at the template database, which lacks the client created above,
        ' makes the search find 0.
        settings.LocalDBName = TemplateName
        settings.SaveSettings()
        Assert.Equal(0, found())

        settings.LocalDBName = chosen
        settings.SaveSettings()
        ' Loading and saving again in a new object must keep the chosen database, so the client is
        ' found once more.
        Dim reloaded As New MPSettings()
        reloaded.LoadSettings()
        reloaded.SaveSettings()
        Assert.Equal(1, found())
    End Sub

    <Fact>
    Public Sub OptionsSavedUnchangedWithNoDatabaseAccountStoredKeepTheConnection()
        ' Both stored account values are emptied, so the save runs with no database account
        ' stored.
        MPLicense.Config.SetRegistryValue("LocalDBUsername", "")
        MPLicense.Config.SetRegistryValue("LocalDBPassword", "")
        MPLicense.Config.setDBOptionValue("Country", "NZ")
        Dim settings As New MPSettings()
        settings.LoadSettings()
        settings.SaveSettings()
        ' The option set before the load and save is still read back, with AU used only if nothing
        ' were found, so the connection to the same database was kept.
        Assert.Equal("NZ", MPLicense.Config.getDBOptionValue("Country", "AU"))
    End Sub

    <Fact>
    Public Sub PersonalClientLayoutComesBackFromTheSerialiser()
        Dim file = IO.Path.GetTempFileName()
        Dim settings As New MPSettings()
        settings.LoadSettings()
        ' Set to 1 so the round trip shows the value is written and read back, not defaulted.
        settings.UsePersonalClientLayout = 1
        Dim serialiser As New Serialiser()
        serialiser.SerializeObject(file, settings)
        ' Deserialising the written file gives back the value 1.
        Assert.Equal(1, serialiser.DeSerializeObject(file).UsePersonalClientLayout)
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub DatabaseRestoreBringsBackADeletedClient()
        ' The folder name contains a space, so the paths passed on the command line below must be
        ' quoted.
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "opt-dbrestore " & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folder)
        Dim uow = NewUow()
        Dim ada As New Client(uow) With {.FirstName = "Ada", .LastName = "Lovelace", .ClientEntryTypeID = 1}
        uow.CommitChanges()
        Try
            ' The backup is taken while the client exists, and the client is then deleted so only
            ' a restore can bring it back.
            Assert.True(New Options_DatabaseBackupPresenter(Substitute.For(Of IOptions_DatabaseBackup)()).DatabaseBackup(folder, False))
            uow.Delete(ada)
            uow.CommitChanges()
            Assert.Empty(New XPCollection(Of Client)(NewUow()))

            ' The program's part runs as a program (RestoreProgram), so that the updater it starts is in its folder.
            Dim info As New ProcessStartInfo(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "vellaLix.Tests.exe"),
                                             $"""{IO.Directory.GetFiles(folder, "*.zip").Single()}"" ""{folder}""") With {.UseShellExecute = False}
            ' Runs the test assembly as a program, which enters RestoreProgram.Main with the zip
            ' path and the folder.
            Using restore = Process.Start(info)
                restore.WaitForExit()
                ' Exit code 0 means RestoreFile returned True.
                Assert.Equal(0, restore.ExitCode)
            End Using
            ' The deleted client is back after the restore.
            Assert.Equal({"Ada Lovelace"}, New XPCollection(Of Client)(NewUow()).Select(Function(c) c.FirstName & " " & c.LastName))
        Finally
            IO.Directory.Delete(folder, True)
        End Try
    End Sub

End Class

''' <summary>
''' The program's part in a database restore, as a program of its own (vellaLix.Tests.exe zip folder): the restore starts
''' mpnetworkdbupdater.exe from the program's folder, which for a test run is the test host's, not the tests'.
''' </summary>
Public NotInheritable Class RestoreProgram

    ''' <summary>
    ''' Takes the zip path as the first argument and the backup folder as the second, and needs
    ''' both.
    ''' </summary>
    Shared Function Main(args As String()) As Integer
        Dim view = Substitute.For(Of IOptions_DatabaseBackup)()
        ' The backup location comes from the second argument.
        view.BackupLocation.Returns(args(1))
        ' Maps RestoreFile's result to an exit code: 0 on success, 1 otherwise.
        Return If(New Options_DatabaseBackupPresenter(view).RestoreFile(args(0), "Databases"), 0, 1)
    End Function

End Class
