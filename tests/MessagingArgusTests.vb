Imports MPHL7
Imports MPHL7.ArgusResultsFinal
Imports vellaLix.Data

''' <summary>
''' Each test clears and refills HL7_ArgusWeb.Directory, a shared list of Argus service and
''' practitioner entries, so no test sees another test's entries.
''' </summary>
Public Class MessagingArgusTests
    Inherits DatabaseTest

    ''' <summary>
    ''' provider is stored as the referrer's secure-messaging provider ID. The referrers here use
    ''' "2" as their Argus provider; Oli's "1" is not.
    ''' </summary>
    Private Shared Function AddReferrer(uow As UnitOfWork, name As String, provider As String, argus As String) As Referrers
        Return New Referrers(uow) With {.ReferrerFirstName = name, .ReferrerLastName = "Doe", .ReferrerSecureMessagingProvider = provider, .ArgusEmailAddress = argus}
    End Function

    <Fact>
    Public Sub UpdateRewritesArgusAddressesOfReferrersFoundOnce()
        ' Una's address matches one directory entry. Tom's address is listed under two services.
        ' Ned's address is not listed at all.
        HL7_ArgusWeb.Directory.Clear()
        HL7_ArgusWeb.Directory.AddRange({
            New ServicePractitioner With {.recipient_email = "one@argus.example", .service_foreign_key = "12", .prac_foreign_key = "34"},
            New ServicePractitioner With {.recipient_email = "two@argus.example", .service_foreign_key = "1", .prac_foreign_key = "1"},
            New ServicePractitioner With {.recipient_email = "two@argus.example", .service_foreign_key = "2", .prac_foreign_key = "2"}})
        Using uow = NewUow()
            AddReferrer(uow, "Una", "2", "one@argus.example")
            AddReferrer(uow, "Tom", "2", "two@argus.example")
            AddReferrer(uow, "Ned", "2", "none@argus.example")
            AddReferrer(uow, "Eve", "2", "")
            AddReferrer(uow, "Oli", "1", "one@argus.example")   ' not an Argus referrer
            uow.CommitChanges()
        End Using
        Dim updater As New ArgusUpdater()

        ' An empty string is the updater's success result for these localhost settings.
        Assert.Equal("", updater.Update(New MPSettings With {.ArgusServerHostname = "localhost", .ArgusServerPort = "60000"}))

        Dim results = updater.ReferrerResults.ToDictionary(Function(r) r.Key, Function(r) r.Value)
        ' Only the three Argus referrers with an address get a result. Una's address becomes
        ' service "12" joined to practitioner "34" as "12-34". Tom's two matches are reported as
        ' multiple services and left unchanged. Eve (empty address) and Oli (not Argus) get no
        ' result.
        Assert.Equal(3, results.Count)
        Assert.Equal("12-34", results("Una Doe"))
        Assert.StartsWith("Multiple Services", results("Tom Doe"))
        Assert.Equal("No update to this Referrer", results("Ned Doe"))
        Dim stored = New XPCollection(Of Referrers)(NewUow()).ToDictionary(Function(r) r.ReferrerFirstName, Function(r) r.ArgusEmailAddress)
        ' Only Una's stored address changes. Tom, Ned and Oli keep their addresses.
        Assert.Equal({"12-34", "two@argus.example", "none@argus.example", "one@argus.example"}, {stored("Una"), stored("Tom"), stored("Ned"), stored("Oli")})
    End Sub

    ''' <summary>Argus lists one@argus.example as service 12, practitioner 34; referrer Una Doe has that address and the given provider.</summary>
    Private Shared Sub ArrangeUna(provider As String)
        HL7_ArgusWeb.Directory.Clear()
        HL7_ArgusWeb.Directory.Add(New ServicePractitioner With {.recipient_email = "one@argus.example", .service_foreign_key = "12", .prac_foreign_key = "34"})
        Using uow = NewUow()
            AddReferrer(uow, "Una", provider, "one@argus.example")
            uow.CommitChanges()
        End Using
    End Sub

    <Fact>
    Public Sub ReferrerSetToArgusOnTheReferrersScreenIsUpdated()
        ' Una starts with no provider, so she is updated only because the referrers screen sets
        ' her to Argus.
        ArrangeUna(Nothing)
        Dim view = Substitute.For(Of IReferrers)()
        Dim providers As DataTable = Nothing
        view.SecureMessagingProviderList = Arg.Do(Of DataTable)(Sub(t) providers = t)
        Dim screen As New ReferrersPresenter(view)
        ' The Argus row is found by name in the table the presenter gave the view, and its ID
        ' column is stored as the provider.
        view.ReferrersList(0).ReferrerSecureMessagingProvider = CStr(providers.Select("SecureMessagingProviderName = 'Argus'")(0)("ID"))
        screen.Update()

        Assert.Equal("", New ArgusUpdater().Update(New MPSettings With {.ArgusServerHostname = "localhost", .ArgusServerPort = "60000"}))
        ' Una is the only referrer, so FindObject with no criteria returns her.
        Assert.Equal("12-34", NewUow().FindObject(Of Referrers)(Nothing).ArgusEmailAddress)
    End Sub

    <Fact>
    Public Sub UpdateReportsAnUnreachableServerAndChangesNothing()
        ArrangeUna("2")
        Dim updater As New ArgusUpdater()
        Dim result = updater.Update(New MPSettings With {.ArgusServerHostname = "argus.far.example", .ArgusServerPort = "60000"})
        Assert.StartsWith("Error connecting to Argus Database" & vbCrLf & "URL:http://argus.far.example:60000/", result)
        Assert.Empty(updater.ReferrerResults)
        Assert.Equal("one@argus.example", NewUow().FindObject(Of Referrers)(Nothing).ArgusEmailAddress)
    End Sub

End Class
