' Keeps client mailing-list state in step between the local database and a MailChimp list, using
' the API key and list ID from the view and logging each stage through it. TestCredentials returns
' the number of subscribed members. SyncClients first makes sure a CLIENTID merge field exists and
' stops if any client email lacks a client ID. It then runs three passes in order: MailChimp
' unsubscribes are copied to local clients, local unsubscribes are pushed to MailChimp, and local
' client emails missing from MailChimp are added or updated. It returns a summary of the three
' counts.
Imports MailChimp
Imports MailChimp.Net
Imports MailChimp.Net.Core
Imports MailChimp.Net.Interfaces
Imports MailChimp.Net.Models
Imports MPData
Imports DevExpress.Xpo
Imports System.Text

Public Class Options_MailChimp
    Private _view As IOptions_MailChimp

    Public Sub New(view As IOptions_MailChimp)
        _view = view

    End Sub

    Public Async Function TestCredentials() As Task(Of String)
        Dim mcM As New MailChimpManager(_view.APIKey)
        ' The limit of 99999 asks for all subscribed members in a single request.
        Dim allm = Await mcM.Members.GetAllAsync(_view.ListID, New MemberRequest() With {.Status = MailChimp.Net.Models.Status.Subscribed, .Limit = 99999})
        Return allm.Count.ToString
    End Function

    Public Async Function SyncClients() As Task(Of String)
        Dim mcM As New MailChimpManager(_view.APIKey)

        'Check if merge field exists
        Dim mergeFields = Await mcM.MergeFields.GetAllAsync(_view.ListID)
        ' All later passes match members to clients through this tag, so it is created only if no
        ' existing merge field uses it.
        If mergeFields.Any(Function(mf) mf.Tag = "CLIENTID") = False Then
            Dim clientIdField As New MergeField() With {.Tag = "CLIENTID", .Name = "Client ID", .Type = "text"}
            clientIdField = Await mcM.MergeFields.AddAsync(_view.ListID, clientIdField)
        End If

        Dim viewClientemail As DevExpress.Xpo.XPView = Data.vwClientEmails.GetClientEmails
        _view.LogMC("Start Sync Clients: Client EMail count = " & viewClientemail.Count)

        Dim NumberOfClientsNoCLientID As Integer = 0
        For i = 0 To viewClientemail.Count - 1
            If IsNothing(viewClientemail(i)("ClientID")) Then
                NumberOfClientsNoCLientID += 1
            End If
        Next
        _view.LogMC("Missing Client ID's: " & CStr(NumberOfClientsNoCLientID))

        'Checking Client ID's
        If NumberOfClientsNoCLientID > 0 Then
            ' This returns before any data is changed in either system.
            Return String.Format("{0} Clients have no Client ID assigned.  To assign a Client ID to all your Clients please go to Options > Client Details and Click 'Assign Client ID's'", NumberOfClientsNoCLientID)

        End If

        'Process Unsubscribed
        _view.LogMC("Get vellaLix Unsubscribes")
        Dim viewUnsubEmail As DevExpress.Xpo.XPView = Data.vwClientEmails.GetClientUnSubscribed
        _view.LogMC("vellaLix Unsubscribes Count: " & CStr(viewUnsubEmail.Count))
        Dim unsubClientID As New List(Of String)
        For i = 0 To viewUnsubEmail.Count - 1
            Dim CID As String = CStr(viewUnsubEmail(i)("ClientID"))
            ' Several email rows can share one client, so the IDs are kept once each.
            If unsubClientID.Contains(CID) = False Then
                unsubClientID.Add(CID)
            End If
        Next

        _view.LogMC("Get all unsubscribed people in Mailchimp")
        Dim allPPL = Await mcM.Members.GetAllAsync(_view.ListID, New MemberRequest() With {.Status = MailChimp.Net.Models.Status.Unsubscribed, .Limit = 99999})
        _view.LogMC("Number of unsubscribed people in Mailchimp : " & CStr(allPPL.Count))

        _view.LogMC("Start Process MC Unsubscribes")
        Dim Unsubscribed_MC As Integer = 0
        For Each mcm1 In allPPL
            Dim cid As String = mcm1.MergeFields("CLIENTID").ToString

            ' Only members whose client ID is not already unsubscribed locally are changed here.
            If unsubClientID.Contains(cid) = False Then
                _view.LogMC("Unsubscribe in vellaLix : " & mcm1.EmailAddress)
                ' Each member gets its own unit of work, committed at once, so a later failure
                ' does not undo earlier updates.
                Using UOW As New UnitOfWork(XpoDefault.DataLayer)
                    ' Every client with this friendly ID has its MailingList flag cleared, not
                    ' just the first.
                    Dim allCL = New XPCollection(Of Data.Client)(UOW, Data.Client.Fields.FriendlyClientID = cid)
                    For Each c In allCL
                        c.MailingList = False
                    Next
                    UOW.CommitChanges()
                End Using
                _view.LogMC("Unsubscribed: " & mcm1.EmailAddress)
                Unsubscribed_MC += 1
            End If
        Next
        _view.LogMC("End Process MC Unsubscribes")

        'Process Re-Subscribes
        _view.LogMC("Get all subscribed people in Mailchimp")
        Dim allSubscribedPPL = Await mcM.Members.GetAllAsync(_view.ListID, New MemberRequest() With {.Status = MailChimp.Net.Models.Status.Subscribed, .Limit = 99999})
        _view.LogMC("Number of subscribed people in Mailchimp : " & CStr(allSubscribedPPL.Count))

        _view.LogMC("Start Process vellaLix Unsubscribes")
        Dim Unsubscribed_myP As Integer = 0
        For Each M In allSubscribedPPL
            Dim cid As String = M.MergeFields("CLIENTID").ToString
            If unsubClientID.Contains(cid) Then
                _view.LogMC("Unsubscribe from Mailchimp : " & M.EmailAddress)
                ' This sets the status on the member object held in allSubscribedPPL. The third
                ' pass therefore no longer counts that member as a subscribed match.
                M.Status = MailChimp.Net.Models.Status.Unsubscribed
                M = Await mcM.Members.AddOrUpdateAsync(_view.ListID, M)
                _view.LogMC("Unsubscribed: " & M.EmailAddress)
                Unsubscribed_myP += 1
            End If
        Next
        _view.LogMC("End Process vellaLix Unsubscribes")

        'Process Add/Change Subscribes
        _view.LogMC("Start Process Add/Update Subscribe to Mailchimp")
        ' The view is reloaded so it reflects the MailingList changes committed in the first pass.
        viewClientemail.Reload()
        Dim SubscribeAddOrUpdate As Integer = 0
        For xx = 0 To viewClientemail.Count - 1
            Dim CliEmail As DevExpress.Xpo.ViewRecord = viewClientemail(xx)
            Dim Found As Boolean = False

            For Each M In allSubscribedPPL
                ' A client counts as present only when both client ID and email match a subscribed
                ' member. If client 42 is subscribed under an old address, the new address is not
                ' found and is sent to AddOrUpdateAsync.
                If (M.MergeFields("CLIENTID").ToString = CStr(CliEmail("ClientID"))) AndAlso (M.EmailAddress = CStr(CliEmail("Email"))) Then
                    If M.Status = MailChimp.Net.Models.Status.Subscribed Then Found = True
                End If
            Next

            If Not Found Then
                'Update
                _view.LogMC("Add/Update : " & CStr(CliEmail("ClientID")) & " : " & CStr(CliEmail("Email")))
                Dim m1 As New MailChimp.Net.Models.Member()
                m1.EmailAddress = CStr(CliEmail("Email"))
                m1.MergeFields.Add("CLIENTID", CStr(CliEmail("ClientID")))
                m1.MergeFields.Add("FNAME", CStr(CliEmail("FirstName")))
                m1.MergeFields.Add("LNAME", CStr(CliEmail("LastName")))
                m1.Status = MailChimp.Net.Models.Status.Subscribed
                ' StatusIfNew makes addresses that MailChimp does not yet know start out as
                ' subscribed.
                m1.StatusIfNew = MailChimp.Net.Models.Status.Subscribed
                m1 = Await mcM.Members.AddOrUpdateAsync(_view.ListID, m1)
                SubscribeAddOrUpdate += 1
            End If
        Next
        _view.LogMC("End Process Add/Update Subscribe to Mailchimp")

        ' Each count line is separated by AppendLine, giving one line per pass.
        Dim sb As New StringBuilder
        sb.Append("Clients that Unsubscribed via MailChimp and are now flagged the same in vellaLix : " & Unsubscribed_MC)
        sb.AppendLine()
        sb.Append("Clients that were Unsubscribed via vellaLix and are now flagged the same in MailChimp : " & Unsubscribed_myP)
        sb.AppendLine()
        sb.Append("Clients that are Subscribed via vellaLix and are now added or updated the same in MailChimp : " & SubscribeAddOrUpdate)
        Return sb.ToString
    End Function
End Class
