' Builds and edits the per-user ClientAccess records for one client, split into two lists.
' Permitted holds records with any of Consultations, History, Demographics or Documents above
' zero, and NotPermitted holds records with all four at zero. The constructor reads the client
' GUID from the view and calls LoadData. LoadData opens a unit of work and loads both lists; for a
' new client it also seeds access levels from role permissions and picks a primary practitioner.
' Both collections are handed to the view and edited through the shared unit of work, and
' SaveChanges persists them and disposes it.
Imports DevExpress

Public Class ClientAccessPresenter
    Sub New(ByVal view As IClientAccess, ByVal NewClient As Boolean)
        _view = view
        _newClient = NewClient
        _clientGUID = _view.ClientGUID
        LoadData(_newClient)
        ' This runs after LoadData, so any default chosen during a new-client load is cleared
        ' here; a PrimaryPractitioner flag already set stays committed.
        DefaultPractitionerID = -1
    End Sub

#Region " Private Functions and Methods "
    Private _newClient As Boolean
    Private _view As IClientAccess
#End Region

#Region " Public Methods "
    Private _clientGUID As Guid
    ''' <summary>
    ''' Returns the UserIDs of users whose role has permission {0} granted; each Add*Permission
    ''' method fills {0} with a numeric permission ID.
    ''' </summary>
    Private Const STR_StandardPermissionQuery As String = "SELECT UserID FROM Users WHERE RoleID IN (SELECT RoleID FROM RolePermissions WHERE (PermissionID = {0} AND Permitted = 1))"
    ''' <summary>
    ''' -1 means not yet fetched; the CurrentUserID getter reads it from config on first use.
    ''' </summary>
    Private _currentUserID As Integer = -1
    Private _users As ICollection(Of UserTemp)

    Private _NotPermitted As DevExpress.Xpo.XPCollection(Of Data.ClientAccess)
    Private _Permitted As DevExpress.Xpo.XPCollection(Of Data.ClientAccess)
    Private _UOW As DevExpress.Xpo.UnitOfWork
    Private _isPractitioner As Boolean

    ''' <summary>
    ''' Non-persistent, so GetObjectsFromQuery can map the query's UserID column into it without a
    ''' backing table.
    ''' </summary>
    <DevExpress.Xpo.NonPersistent()>
    Private Class UserTemp
        Property UserID() As Integer
    End Class

    Sub LoadData(ByVal NewClient As Boolean)
        UOW = New DevExpress.Xpo.UnitOfWork(DevExpress.Xpo.XpoDefault.DataLayer)
        ' True when the current user's ID is found in the view's practitioner list;
        ' AddDefaultPractitioner uses this.
        IsPractitioner = Not (IsNothing(_view.PractitionerList.Lookup(CurrentUserID)))
        ' Permitted must be loaded first, because the NotPermitted loader's AddMissingRecords
        ' scans Permitted to avoid creating duplicates.
        LoadPermittedUsers()
        LoadNotPermittedUsers()

        If NewClient Then
            ProcessNewClient()
        End If
        ' Persists records that the loaders created or deleted.
        UOW.CommitChanges()

        _view.NotPermittedUsers = NotPermitted
        _view.PermittedUsers = Permitted
    End Sub

    Sub SaveChanges()
        UOW.CommitChanges()
        UOW.Dispose()
    End Sub

    Private Sub LoadPermittedUsers()
        Permitted = New Xpo.XPCollection(Of Data.ClientAccess)(UOW, Data.ClientAccess.Fields.Client.ClientGUID = _clientGUID And
                            (Data.ClientAccess.Fields.Consultations > 0 Or Data.ClientAccess.Fields.History > 0 Or Data.ClientAccess.Fields.Demographics > 0 Or Data.ClientAccess.Fields.Documents > 0))
        ' Removing an item from this collection deletes the record in the unit of work instead of
        ' only dropping it from the list.
        Permitted.DeleteObjectOnRemove = True
    End Sub

    Dim _defaultPractitionerID As Integer

    Private Sub LoadNotPermittedUsers()
        NotPermitted = New Xpo.XPCollection(Of Data.ClientAccess)(UOW, Data.ClientAccess.Fields.Client.ClientGUID = _clientGUID And
                            (Data.ClientAccess.Fields.Consultations = 0 And
                            Data.ClientAccess.Fields.History = 0 And
                            Data.ClientAccess.Fields.Demographics = 0 And Data.ClientAccess.Fields.Documents = 0))
        NotPermitted.DeleteObjectOnRemove = True
        ' First add all-zero records for active users that have none, then delete records
        ' belonging to disabled users.
        AddMissingRecords(NotPermitted)
        RemoveInvalidRecords(NotPermitted)
    End Sub

    ''' <summary>
    ''' View permissions run before edit permissions, so a user granted both ends with the edit
    ''' value; for example, Demographics goes 1 then 2. After the commit, both lists are reloaded
    ''' because records that now have positive levels match the Permitted criteria. The default
    ''' practitioner is then chosen from the fresh Permitted list.
    ''' </summary>
    Private Sub ProcessNewClient()
        AddViewDemographicsPermission()
        AddEditDemoGraphicsPermission()
        AddViewHistoryPermission()
        AddEditHistoryPermission()
        AddViewConsultationPermission()
        AddEditConsultationPermission()
        AddViewDocumentsPermission()
        AddEditDocumentsPermission()
        UOW.CommitChanges()
        LoadPermittedUsers()
        LoadNotPermittedUsers()
        GetDefaultPractitioner()
        AddDefaultPractitioner()
    End Sub

    Private Sub GetDefaultPractitioner()
        DefaultPractitionerID = -1
        ' A default exists only when the list has exactly one practitioner; otherwise it stays -1.
        If _view.PractitionerList.Count = 1 Then
            DefaultPractitionerID = _view.PractitionerList(0).UserID
        End If
    End Sub

    Private Sub AddDefaultPractitioner()
        ' The loop walks Permitted in order and stops at the first record that is either the
        ' default practitioner or the current user (when that user is a practitioner). So at most
        ' one record is flagged. With order [5, 7], default 7 and current practitioner 5, user 5
        ' is flagged and 7 is not.
        For Each x In Permitted
            If DefaultPractitionerID <> -1 Then
                If x.User.UserID = DefaultPractitionerID Then
                    x.PrimaryPractitioner = True
                    Exit For
                End If
            End If
            If x.User.UserID = CurrentUserID Then
                If IsPractitioner Then
                    x.PrimaryPractitioner = True
                    Exit For
                End If
            End If
        Next
        UOW.CommitChanges()
    End Sub

    Private Sub AddViewDemographicsPermission()
        Dim strSQL As String = String.Format(STR_StandardPermissionQuery, 4000)
        AddRecords(strSQL, "Demographics", 1)
    End Sub

    Private Sub AddEditDemoGraphicsPermission()
        Dim strSQL As String = String.Format(STR_StandardPermissionQuery, 4001)
        AddRecords(strSQL, "Demographics", 2)
    End Sub

    Private Sub AddViewHistoryPermission()
        Dim strSQL As String = String.Format(STR_StandardPermissionQuery, 4002)
        AddRecords(strSQL, "History", 1)
    End Sub

    Private Sub AddEditHistoryPermission()
        Dim strSQL As String = String.Format(STR_StandardPermissionQuery, 4003)
        AddRecords(strSQL, "History", 2)
    End Sub

    Private Sub AddViewConsultationPermission()
        Dim strSQL As String = String.Format(STR_StandardPermissionQuery, 4002)
        AddRecords(strSQL, "Consultations", 2)
    End Sub

    Private Sub AddEditConsultationPermission()
        Dim strSQL As String = String.Format(STR_StandardPermissionQuery, 4003)
        AddRecords(strSQL, "Consultations", 4)
    End Sub


    Private Sub AddViewDocumentsPermission()
        Dim strSQL As String = String.Format(STR_StandardPermissionQuery, 4020)
        AddRecords(strSQL, "Documents", 1)
    End Sub

    Private Sub AddEditDocumentsPermission()
        Dim strSQL As String = String.Format(STR_StandardPermissionQuery, 4021)
        AddRecords(strSQL, "Documents", 3)
    End Sub

    ''' <summary>
    ''' Runs the query and, for each returned user, sets the named section to the given level on
    ''' that user's NotPermitted record. Users without such a record are skipped, and an unknown
    ''' section name changes nothing. Changed records stay in NotPermitted until the lists are
    ''' reloaded.
    ''' </summary>
    Private Sub AddRecords(ByVal SQL As String, ByVal _permissionSection As String, ByVal _permissionValue As Integer)
        _users = UOW.GetObjectsFromQuery(Of UserTemp)(SQL)

        For Each _user In _users
            Dim _userID As Integer = _user.UserID
            For Each x In NotPermitted
                If x.User.UserID = _userID Then
                    Select Case _permissionSection
                        Case "Demographics"
                            x.Demographics = _permissionValue
                        Case "History"
                            x.History = _permissionValue
                        Case "Consultations"
                            x.Consultations = _permissionValue
                        Case "Documents"
                            x.Documents = _permissionValue
                    End Select
                    Exit For
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' GUIDs are gathered first and deleted in a second pass, so neither collection is changed
    ''' while it is being enumerated. Permitted is scanned as well, not only the passed list.
    ''' </summary>
    Private Sub RemoveInvalidRecords(NotPermitted As Xpo.XPCollection(Of Data.ClientAccess))
        Dim RemoveList As New List(Of Guid)

        For Each x In NotPermitted
            For Each user In _view.DisabledUserList
                If x.User.UserID = user.UserID Then
                    RemoveList.Add(x.ClientAccessGUID)
                    Exit For
                End If
            Next
        Next
        For Each accessGUID In RemoveList
            NotPermitted.Lookup(accessGUID).Delete()
        Next

        RemoveList = New List(Of Guid)


        For Each x In Permitted
            For Each user In _view.DisabledUserList
                If x.User.UserID = user.UserID Then
                    RemoveList.Add(x.ClientAccessGUID)
                    Exit For
                End If
            Next
        Next

        For Each accessGUID In RemoveList
            Permitted.Lookup(accessGUID).Delete()
        Next

    End Sub

    ''' <summary>
    ''' Each active user found in neither list gets a new all-zero record in NotPermitted. The
    ''' additions are committed at once.
    ''' </summary>
    Private Sub AddMissingRecords(NotPermitted As Xpo.XPCollection(Of Data.ClientAccess))
        For Each user In _view.ActiveUserList
            Dim found As Boolean = False
            'check if in NotPermitted
            For Each ca In NotPermitted
                If user.UserID = ca.User.UserID Then
                    found = True
                    Exit For
                End If
            Next
            'check if in Permitted
            For Each ca In Permitted
                If user.UserID = ca.User.UserID Then
                    found = True
                    Exit For
                End If
            Next

            'add record if necesarry
            If Not found Then
                Dim addRecord As Data.ClientAccess = CreateClientAccessRecord(user.UserID)
                NotPermitted.Add(addRecord)
            End If
        Next
        UOW.CommitChanges()

    End Sub

    ''' <summary>
    ''' All levels are zero and the record is not primary, so it matches the NotPermitted criteria.
    ''' User and Client are loaded by key into the same unit of work.
    ''' </summary>
    Private Function CreateClientAccessRecord(UserID As Integer) As Data.ClientAccess
        Dim addRecord As New Data.ClientAccess(UOW)
        addRecord.User = UOW.GetObjectByKey(Of Data.Users)(UserID)
        addRecord.Client = UOW.GetObjectByKey(Of Data.Client)(_clientGUID)
        addRecord.PrimaryPractitioner = False
        addRecord.History = 0
        addRecord.Consultations = 0
        addRecord.Demographics = 0
        addRecord.Documents = 0
        addRecord.ManualUpdate = False
        Return addRecord
    End Function

    Property NotPermitted() As Xpo.XPCollection(Of Data.ClientAccess)
        Set(value As Xpo.XPCollection(Of Data.ClientAccess))
            _NotPermitted = value
        End Set
        Get
            Return _NotPermitted
        End Get
    End Property

    Property Permitted() As Xpo.XPCollection(Of Data.ClientAccess)
        Get
            Return _Permitted
        End Get
        Set(value As Xpo.XPCollection(Of Data.ClientAccess))
            _Permitted = value
        End Set
    End Property

    Property UOW() As Xpo.UnitOfWork
        Get
            Return _UOW
        End Get
        Set(value As Xpo.UnitOfWork)
            _UOW = value
        End Set
    End Property
    ''' <summary>
    ''' Setting -1 makes the next read fetch the ID from config again.
    ''' </summary>
    Property CurrentUserID() As Integer
        Get
            If _currentUserID = -1 Then
                _currentUserID = MPLicense.Config.GetUserID()
            End If
            Return _currentUserID
        End Get
        Set(value As Integer)
            _currentUserID = value
        End Set
    End Property

    Private Property IsPractitioner() As Boolean
        Get
            Return _isPractitioner
        End Get
        Set(value As Boolean)
            _isPractitioner = value
        End Set
    End Property

    ''' <summary>
    ''' -1 means no default practitioner.
    ''' </summary>
    Property DefaultPractitionerID() As Integer
        Get
            Return _defaultPractitionerID
        End Get
        Set(value As Integer)
            _defaultPractitionerID = value
        End Set
    End Property

#End Region

End Class
