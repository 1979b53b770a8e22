Imports MPLicense

Namespace vellaLix.Data

    ''' <summary>
    ''' The logged-in user (MPLicense.Config.GetUserID, which the login writes) and what that user may do
    ''' and see: role permissions (RolePermissions of the user's role, Permitted = 1) and client access
    ''' (ClientAccess rows of the user with Demographics &gt; 0).
    ''' </summary>
    Public Class PermissionsManager

        ''' <summary>Sees every client whatever the user's client access.</summary>
        Private Const AllClientsPermission As Integer = 4000

        Private Shared _session As Session
        Private Shared _currentUser As Users

        ''' <summary>The logged-in user, or Nothing when nobody is logged in.</summary>
        Public Shared ReadOnly Property CurrentUser As Users
            Get
                Dim userID As Integer = Config.GetUserID()
                If _session Is Nothing OrElse _session.DataLayer IsNot XpoDefault.DataLayer Then
                    _session = New Session(XpoDefault.DataLayer)
                    _currentUser = Nothing
                End If
                If _currentUser Is Nothing OrElse _currentUser.UserID <> userID Then
                    _session.DropIdentityMap()
                    _currentUser = _session.GetObjectByKey(Of Users)(userID)
                End If
                Return _currentUser
            End Get
        End Property

        ''' <summary>Whether the logged-in user's role has the permission.</summary>
        Public Shared Function HasPermission(permissionID As Integer) As Boolean
            Dim count = Query.Scalar("SELECT COUNT(*) FROM RolePermissions rp INNER JOIN Users u ON u.RoleID = rp.RoleID " &
                                     "WHERE u.UserID = @p0 AND rp.PermissionID = @p1 AND rp.Permitted = 1", Config.GetUserID(), permissionID)
            Return Convert.ToInt64(count) > 0
        End Function

        ''' <summary>Whether the logged-in user sees every client (permission 4000).</summary>
        Public Shared Function HasPermission4000() As Boolean
            Return HasPermission(AllClientsPermission)
        End Function

        ''' <summary>Whether the user's role has the permission.</summary>
        Public Shared Function UserHasPermission(user As Users, permissionID As Integer) As Boolean
            If user Is Nothing Then Return False
            Dim count = Query.Scalar("SELECT COUNT(*) FROM RolePermissions WHERE RoleID = @p0 AND PermissionID = @p1 AND Permitted = 1", user.RoleID, permissionID)
            Return Convert.ToInt64(count) > 0
        End Function

        ''' <summary>Whether the logged-in user is the practitioner of the appointment.</summary>
        Public Shared Function IsPractitionerForAppointment(appointmentGUID As Guid) As Boolean
            Dim count = Query.Scalar("SELECT COUNT(*) FROM Appointments WHERE AppointmentGUID = @p0 AND PractitionerID = @p1", appointmentGUID, Config.GetUserID())
            Return Convert.ToInt64(count) > 0
        End Function

        ''' <summary>
        ''' Completes the logged-in user's client access list: every client without a row for the user
        ''' gets one with no access (as the client access screen adds them).
        ''' </summary>
        Public Shared Sub LoadClientAccessListForUser()
            Dim user As Users = CurrentUser
            If user Is Nothing Then Return
            Dim helper As New ClientAccessHelper()
            helper.LoadMissingClientAccessRecordsForUser(user)
        End Sub

        ''' <summary>
        ''' The clients the logged-in user may see, by name: clients (ClientEntryTypeID 1) the user has
        ''' client access to (Demographics &gt; 0), all of them with permission 4000 or allClients; deceased
        ''' clients only with includeDeceased or the option IncludeInactiveClientsInClientList.
        ''' </summary>
        ''' <param name="includeDeleted">Also deleted clients (ClientEntryTypeID 5).</param>
        ''' <param name="includeMeetingTypes">Also meeting types (ClientEntryTypeID 2).</param>
        ''' <param name="includeThirdParties">Also third parties (ClientEntryTypeID 3).</param>
        ''' <param name="includeDeceased">Also deceased clients.</param>
        ''' <param name="allClients">Every client, whatever the user's client access.</param>
        Public Shared Function ClientList(includeDeleted As Boolean, includeMeetingTypes As Boolean, includeThirdParties As Boolean,
                                          includeDeceased As Boolean, allClients As Boolean) As ICollection(Of UserVisibleClientList)
            Dim seeAll As Boolean = allClients OrElse HasPermission4000()
            Dim withDeceased As Boolean = includeDeceased OrElse Config.IncludeInactiveClientsInClientList()
            Dim sql As String =
                "SELECT ClientGUID, FirstName, LastName FROM Client " &
                "WHERE (ClientEntryTypeID = 1 OR (ClientEntryTypeID = 2 AND @p0 = 1) OR (ClientEntryTypeID = 3 AND @p1 = 1) OR (ClientEntryTypeID = 5 AND @p2 = 1)) " &
                "AND (Deceased = 0 OR Deceased IS NULL OR @p3 = 1) " &
                "AND (@p4 = 1 OR ClientGUID IN (SELECT ClientGUID FROM ClientAccess WHERE UserID = @p5 AND Demographics > 0))"
            Dim rows = Query.Rows(sql, Flag(includeMeetingTypes), Flag(includeThirdParties), Flag(includeDeleted), Flag(withDeceased), Flag(seeAll), Config.GetUserID())
            Dim session As New Session(XpoDefault.DataLayer)
            Dim list As New List(Of UserVisibleClientList)
            For Each row In rows
                Dim item As New UserVisibleClientList(session)
                item.ClientGUID = CType(row.Values(0), Guid)
                item.ClientFirstLastName = Trim(CStr(row.Values(1)) & " " & CStr(row.Values(2)))
                list.Add(item)
            Next
            Return list.OrderBy(Function(c) c.ClientFirstLastName, StringComparer.CurrentCultureIgnoreCase).ToList()
        End Function

        ''' <summary>The meeting types (clients with ClientEntryTypeID 2) by name: ClientGUID, ClientFirstLastName.</summary>
        Public Shared Function MeetingList() As XPView
            Dim view As New XPView(New Session(XpoDefault.DataLayer), GetType(Client))
            view.AddProperty("ClientGUID", "ClientGUID")
            view.AddProperty("ClientFirstLastName", "ClientFirstLastName")
            view.Criteria = CriteriaOperator.Parse("ClientEntryTypeID = ?", CInt(ClientEntryType.MeetingType))
            view.Sorting.Add(New SortProperty("ClientFirstLastName", DevExpress.Xpo.DB.SortingDirection.Ascending))
            Return view
        End Function

        Private Shared Function Flag(value As Boolean) As Integer
            Return If(value, 1, 0)
        End Function

    End Class

End Namespace
