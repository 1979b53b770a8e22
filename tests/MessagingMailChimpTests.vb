Imports MailChimp.Net
Imports MailChimp.Net.Models
Imports vellaLix.Data

Public Class MessagingMailChimpTests
    Inherits DatabaseTest

    ''' <summary>
    ''' Each client gets one primary e-mail address: its lower-cased first name at example.com.
    ''' MailingList marks whether the client is subscribed here.
    ''' </summary>
    Private Shared Sub AddClient(uow As UnitOfWork, id As String, name As String, onList As Boolean)
        Dim c As New Client(uow) With {.FriendlyClientID = id, .FirstName = name, .LastName = "Lee", .MailingList = onList, .ClientEntryTypeID = 1}
        Dim mail As New vellaLix.Data.Email(uow) With {.Client = c, .EmailAddress = name.ToLower() & "@example.com", .PrimaryEmail = True}
    End Sub

    ''' <summary>
    ''' Each member carries its client ID in the CLIENTID merge field, as the sync also writes it
    ''' for added members.
    ''' </summary>
    Private Shared Function Member(id As String, name As String, status As Status) As Member
        Dim m As New Member With {.EmailAddress = name.ToLower() & "@example.com", .Status = status}
        m.MergeFields("CLIENTID") = id
        Return m
    End Function

    ''' <summary>
    ''' The API key and list ID are set as properties on the view.
    ''' </summary>
    Private Shared Function View(listId As String) As IOptions_MailChimp
        Dim v = Substitute.For(Of IOptions_MailChimp)()
        v.APIKey = "key-us1"
        v.ListID = listId
        Return v
    End Function

    <Fact>
    Public Sub SyncClientsTakesUnsubscribesBothWaysAndAddsNewClients()
        Using uow = NewUow()
            AddClient(uow, "101", "Ann", True)   ' new to MailChimp
            AddClient(uow, "102", "Bob", True)   ' unsubscribed in MailChimp
            AddClient(uow, "103", "Cat", False)  ' unsubscribed here
            AddClient(uow, "104", "Dan", True)   ' already subscribed
            uow.CommitChanges()
        End Using
        ' A fresh list ID keeps this test's members apart from other tests' lists in the shared
        ' MailChimpManager state.
        Dim listId = Guid.NewGuid().ToString()
        Dim members = MailChimpManager.ListMembers(listId)
        members.AddRange({Member("102", "Bob", Status.Unsubscribed), Member("103", "Cat", Status.Subscribed), Member("104", "Dan", Status.Subscribed)})

        Dim presenter As New Options_MailChimp(View(listId))
        Assert.Equal("2", presenter.TestCredentials().Result)   ' the list's subscribed members

        ' Result blocks until the asynchronous sync finishes.
        Dim summary = presenter.SyncClients().Result

        ' The sync creates the CLIENTID merge field on the list.
        Assert.Contains(MailChimpManager.ListMergeFields(listId), Function(f) f.Tag = "CLIENTID")
        Dim ann = Assert.Single(members, Function(m) m.EmailAddress = "ann@example.com")
        Assert.Equal(Status.Subscribed, ann.Status)
        ' Ann, who is new to the list, is added as subscribed, with her client ID and names in
        ' CLIENTID, FNAME and LNAME.
        Assert.Equal({"101", "Ann", "Lee"}, {ann.MergeFields("CLIENTID"), ann.MergeFields("FNAME"), ann.MergeFields("LNAME")})
        Assert.Equal(Status.Unsubscribed, members.Single(Function(m) m.EmailAddress = "cat@example.com").Status)
        ' Bob's unsubscribe at MailChimp clears his local MailingList flag.
        Assert.False(NewUow().FindObject(Of Client)(CriteriaOperator.Parse("FriendlyClientID = '102'")).MailingList)
        Assert.Equal(Status.Unsubscribed, members.Single(Function(m) m.EmailAddress = "bob@example.com").Status)   ' not put back
        ' Each line counts one client: Bob flagged locally, Cat unsubscribed at MailChimp, and Ann
        ' added. Dan was already subscribed and is not counted.
        Assert.Equal("Clients that Unsubscribed via MailChimp and are now flagged the same in vellaLix : 1" & Environment.NewLine &
                     "Clients that were Unsubscribed via vellaLix and are now flagged the same in MailChimp : 1" & Environment.NewLine &
                     "Clients that are Subscribed via vellaLix and are now added or updated the same in MailChimp : 1", summary)
        ' Ann was added and no member was removed, so the three members become four.
        Assert.Equal(4, members.Count)
    End Sub

    <Fact>
    Public Sub SyncClientsStopsWhenAClientHasNoClientId()
        Using uow = NewUow()
            ' A client ID of Nothing makes the sync stop and report how many such clients exist,
            ' before any member is pushed, so the list stays empty.
            AddClient(uow, Nothing, "Ann", True)
            uow.CommitChanges()
        End Using
        Dim listId = Guid.NewGuid().ToString()
        Dim summary = New Options_MailChimp(View(listId)).SyncClients().Result
        Assert.StartsWith("1 Clients have no Client ID assigned.", summary)
        Assert.Empty(MailChimpManager.ListMembers(listId))
    End Sub

End Class
