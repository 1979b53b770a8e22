Namespace vellaLix.Data

    ''' <summary>
    ''' Client access rows (ClientAccess) for a user: the missing ones, and the defaults of a role. A role's
    ''' permissions give, as on the client access screen: 4000 view / 4001 edit demographics; 4002 view
    ''' history and all consultations, 4003 edit them; 4020 list and add documents, 4021 open and edit all.
    ''' </summary>
    Public Class ClientAccessHelper

        ''' <summary>One user's access as set: the user and the level of each section by name.</summary>
        Public Class ClientAccessDetailedResults
            Public Property UserID As Integer
            Public Property UserName As String
            Public Property Demographics As String
            Public Property History As String
            Public Property Consultations As String
            Public Property Documents As String
        End Class

        Private Shared ReadOnly DemographicNames As String() = {"None", "View", "Edit"}
        Private Shared ReadOnly HistoryNames As String() = {"None", "View", "Edit"}
        Private Shared ReadOnly ConsultationNames As String() = {"None", "ViewOwn", "ViewAll", "ViewEditOwn", "ViewEditAll", "ViewAllEditOwn"}
        Private Shared ReadOnly DocumentNames As String() = {"None", "ViewListAdd", "ViewListOpenEditOwn", "ViewListOpenEditAll"}

        ''' <summary>
        ''' Adds a row with no access (and ManualUpdate off) for every client and third party that has no
        ''' row for the user.
        ''' </summary>
        Public Sub LoadMissingClientAccessRecordsForUser(user As Users)
            If user Is Nothing Then Return
            Using uow As New UnitOfWork(XpoDefault.DataLayer)
                Dim owner As Users = uow.GetObjectByKey(Of Users)(user.UserID)
                If owner Is Nothing Then Return
                Dim missing = Query.Rows("SELECT ClientGUID FROM Client WHERE ClientEntryTypeID IN (1, 3) " &
                                         "AND ClientGUID NOT IN (SELECT ClientGUID FROM ClientAccess WHERE UserID = @p0 AND ClientGUID IS NOT NULL)", user.UserID)
                For Each row In missing
                    Dim access As New ClientAccess(uow)
                    access.Client = uow.GetObjectByKey(Of Client)(row.Values(0))
                    access.User = owner
                    access.PrimaryPractitioner = False
                    access.ManualUpdate = False
                    access.Demographics = 0
                    access.History = 0
                    access.Consultations = 0
                    access.Documents = 0
                Next
                uow.CommitChanges()
            End Using
        End Sub

        ''' <summary>
        ''' Sets the client access rows of the user (or, with allUsersInRole, of every user whose role is
        ''' roleID) to the defaults of role roleID, for one client or, with client Nothing, for every client.
        ''' Rows changed by hand (ManualUpdate) keep their values when excludeManualUpdates is set. Returns
        ''' one result per user, with the levels set.
        ''' </summary>
        Public Function SetDefaultClientAccessPermissions(roleID As Integer, allUsersInRole As Boolean, excludeManualUpdates As Boolean,
                                                          user As Users, client As Client) As List(Of ClientAccessDetailedResults)
            Dim permitted As New HashSet(Of Integer)
            For Each row In Query.Rows("SELECT PermissionID FROM RolePermissions WHERE RoleID = @p0 AND Permitted = 1", roleID)
                permitted.Add(Convert.ToInt32(row.Values(0)))
            Next
            Dim demographics As Integer = If(permitted.Contains(4001), 2, If(permitted.Contains(4000), 1, 0))
            Dim history As Integer = If(permitted.Contains(4003), 2, If(permitted.Contains(4002), 1, 0))
            Dim consultations As Integer = If(permitted.Contains(4003), 4, If(permitted.Contains(4002), 2, 0))
            Dim documents As Integer = If(permitted.Contains(4021), 3, If(permitted.Contains(4020), 1, 0))

            Dim results As New List(Of ClientAccessDetailedResults)
            Using uow As New UnitOfWork(XpoDefault.DataLayer)
                Dim users As New List(Of Users)
                If allUsersInRole Then
                    users.AddRange(New XPCollection(Of Users)(uow, CriteriaOperator.Parse("RoleID = ?", roleID)))
                ElseIf user IsNot Nothing Then
                    Dim found As Users = uow.GetObjectByKey(Of Users)(user.UserID)
                    If found IsNot Nothing Then users.Add(found)
                End If
                For Each u In users
                    Dim criteria As CriteriaOperator = CriteriaOperator.Parse("User.UserID = ?", u.UserID)
                    If client IsNot Nothing Then criteria = CriteriaOperator.And(criteria, CriteriaOperator.Parse("Client.ClientGUID = ?", client.ClientGUID))
                    If excludeManualUpdates Then criteria = CriteriaOperator.And(criteria, CriteriaOperator.Parse("ManualUpdate Is Null Or ManualUpdate = ?", False))
                    For Each access In New XPCollection(Of ClientAccess)(uow, criteria)
                        access.Demographics = demographics
                        access.History = history
                        access.Consultations = consultations
                        access.Documents = documents
                    Next
                    results.Add(New ClientAccessDetailedResults With {
                        .UserID = u.UserID,
                        .UserName = u.UserFirstLastName,
                        .Demographics = DemographicNames(demographics),
                        .History = HistoryNames(history),
                        .Consultations = ConsultationNames(consultations),
                        .Documents = DocumentNames(documents)})
                Next
                uow.CommitChanges()
            End Using
            Return results
        End Function

    End Class

End Namespace
