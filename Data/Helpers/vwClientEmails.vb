Namespace vellaLix.Data

    ''' <summary>The primary e-mail addresses of clients, for the mailing list.</summary>
    Public Class vwClientEmails

        ''' <summary>Clients on the mailing list: ClientID (FriendlyClientID), Email, FirstName, LastName.</summary>
        Public Shared Function GetClientEmails() As XPView
            Return GetList(True)
        End Function

        ''' <summary>Clients taken off the mailing list: ClientID (FriendlyClientID), Email, FirstName, LastName.</summary>
        Public Shared Function GetClientUnSubscribed() As XPView
            Return GetList(False)
        End Function

        Private Shared Function GetList(mailingList As Boolean) As XPView
            Dim view As New XPView(New Session(XpoDefault.DataLayer), GetType(Email))
            view.AddProperty("ClientID", "Client.FriendlyClientID")
            view.AddProperty("Email", "EmailAddress")
            view.AddProperty("FirstName", "Client.FirstName")
            view.AddProperty("LastName", "Client.LastName")
            Dim onList As String = If(mailingList, "Client.MailingList = ?", "(Client.MailingList = ? Or Client.MailingList Is Null)")
            view.Criteria = CriteriaOperator.Parse("PrimaryEmail = ? And Not IsNullOrEmpty(EmailAddress) And Client.ClientEntryTypeID = ? And " & onList,
                                                   True, CInt(ClientEntryType.Client), mailingList)
            view.Sorting.Add(New SortProperty("Client.LastName", DevExpress.Xpo.DB.SortingDirection.Ascending))
            Return view
        End Function

    End Class

End Namespace
