' Presents a user-maintenance view. Init opens one UnitOfWork, loads all users into the view and
' fills every dropdown list from that same session, so Init must run before the other members.
' Edits the view makes to these objects stay in the session until Save commits them, optionally
' after sending Medicare provider details to the online claiming service. SelectUser sets the user
' that ResetPermissions later works on.
Imports vellaLix.Data
Imports devexpress.xpo
Imports DevExpress.Data.Filtering

<Serializable()> _
Public Class UsersPresenter

Private _sMSConfirmationTemplates As XPCollection(Of Templates)
Private _sMSTemplates As XPCollection(Of Templates)
Private _eMailTemplates As XPCollection(Of Templates)
Private _view As IUsers
Private _model As XPCollection(Of Users)
''' <summary>
''' Every collection this presenter creates shares this session, so Save commits all of their
''' pending changes at once.
''' </summary>
Private _uowModel As UnitOfWork

Private _titles As XPCollection(Of Titles)
Private _userRoles As XPCollection(Of Role)

Public Sub New(ByVal view As IUsers)
    _view = view
End Sub

Private Sub LoadDropdowns()
    _view.RoleList = RoleList()
    _view.TitleList = TitleList()
    _view.SMSTemplateList = SMSTemplateList()
    _view.SMSConfirmationTemplateList = SMSConfirmationTemplateList()
    _view.EmailTemplateList = EmailTemplateList()
    _view.LocationsList = LocationsList()
    _view.HealthFundList = HealthFundList()
    _view.MedicareAuthGroupList = MedicareAuthGroupList()

End Sub

''' <summary>
''' A fresh UnitOfWork here drops any uncommitted edits left from an earlier Init.
''' </summary>
Public Sub Init()
    _uowModel = New UnitOfWork(XpoDefault.DataLayer)
    _model = New XPCollection(Of Users)(_uowModel)
    ' View properties
    _view.UserList = _model
    LoadDropdowns()
End Sub

Public Sub SelectUser(ByVal UserID As Integer)
    _view.User = _model.Lookup(UserID)
End Sub

''' <summary>
''' Returns one more than the highest UserID in the loaded collection: IDs 3, 7 and 5 give 8, and an
''' empty collection gives 1.
''' </summary>
Public Function GetNextUserID() As Integer
    Dim NextUserID As Integer = 0
    For Each user As Users In _model
        If user.UserID > NextUserID Then NextUserID = user.UserID
    Next
    Return NextUserID + 1
End Function
Public ReadOnly Property Model() As XPCollection(Of Users)
    Get
        Return _model
    End Get
End Property
''' <summary>
''' Each provider linked to a Medicare auth group is sent as an add while it is still new in this
''' session, or as an update when it has changes. Any reply other than SUCCESS throws before
''' CommitChanges, so nothing is saved locally. Providers already sent earlier in the loop stay
''' sent.
''' </summary>
Public Overloads Sub Save(CheckProviderInfo As Boolean)
    Try


        If CheckProviderInfo Then
            If MPClaiming.Main.MedicareCertificateFound Then
                For Each u As Users In _view.UserList
                    For Each provider As ProviderDetails In u.ProviderDetails
                        ' sends updates for practices with medicare setup
                        If Not IsNothing(provider.MedicareAuthGroup) Then
                            If _uowModel.IsNewObject(provider) Then
                                Dim result As String = MPClaiming.Main.ProviderAdd(provider)
                                If result <> "SUCCESS" Then
                                    Throw New OnlineClaimingProviderException(result)
                                End If
                            Else
                                If provider.HasChanges Then
                                    Dim result As String = MPClaiming.Main.ProviderUpdate(provider)
                                    If result <> "SUCCESS" Then
                                        Throw New OnlineClaimingProviderException(result)
                                    End If
                                End If
                            End If
                        End If

                    Next
                Next
            End If

        End If
        _uowModel.CommitChanges()
    Catch ex As Exception
        Throw
    End Try
End Sub

Public Function LocationsList() As XPCollection(Of Locations)
    Dim Criteria As DevExpress.Data.Filtering.CriteriaOperator

    ' Only active locations are listed, sorted by location name.
    Criteria = Locations.Fields.LocationInactive = False
    Return New XPCollection(Of Locations)(_uowModel, Criteria, New SortProperty(Locations.Fields.Location, DevExpress.Xpo.DB.SortingDirection.Ascending))

End Function
Public Function HealthFundList() As XPCollection(Of HealthFund)
    Return New XPCollection(Of HealthFund)(_uowModel, Nothing, New SortProperty(HealthFund.Fields.HealthFund_, DevExpress.Xpo.DB.SortingDirection.Ascending))

End Function
Public Function MedicareAuthGroupList() As XPCollection(Of MedicareAuthGroup)
    Return New XPCollection(Of MedicareAuthGroup)(_uowModel, Nothing, New SortProperty(MedicareAuthGroup.Fields.AuthGroupName, DevExpress.Xpo.DB.SortingDirection.Ascending))

End Function
Public Function RoleList() As XPCollection(Of Role)
    _userRoles = New XPCollection(Of Role)(_uowModel)
    Return _userRoles

End Function
Public Function TitleList() As XPCollection(Of Titles)
    _titles = New XPCollection(Of Titles)(_uowModel)
    Return _titles

End Function
Public Function SMSTemplateList() As XPCollection(Of Templates)
    ' The three template lists differ only in the ContactTypeID value they filter on.
    _sMSTemplates = New XPCollection(Of Templates)(_uowModel, CriteriaOperator.Parse("ContactTypeID = 3"))
    Return _sMSTemplates
End Function
Public Function EmailTemplateList() As XPCollection(Of Templates)
    _eMailTemplates = New XPCollection(Of Templates)(_uowModel, CriteriaOperator.Parse("ContactTypeID = 2"))
    Return _eMailTemplates
End Function
Public Function SMSConfirmationTemplateList() As XPCollection(Of Templates)
    _sMSConfirmationTemplates = New XPCollection(Of Templates)(_uowModel, CriteriaOperator.Parse("ContactTypeID = 6"))
    Return _sMSConfirmationTemplates
End Function


''' <summary>
''' Works on the user currently set in the view, so SelectUser must come first. It creates missing
''' client access records, then applies the role's default permissions. The result is a text table:
''' a header line, then one line per returned result, each ended by vbNewLine.
''' </summary>
Public Function ResetPermissions(ByVal excludeManualUpdates As Boolean) As String
    Dim rtn As String

    Dim accessHelper As New ClientAccessHelper
    accessHelper.LoadMissingClientAccessRecordsForUser(_view.User)
    Dim addedClientAccessList As List(Of ClientAccessHelper.ClientAccessDetailedResults)

    addedClientAccessList = accessHelper.SetDefaultClientAccessPermissions(_view.User.RoleID, False, excludeManualUpdates, _view.User, Nothing)
    rtn = String.Format("User ID - User Name - Demographics - History - Consultations - Documents{0}", vbNewLine)
    For Each updatelist As ClientAccessHelper.ClientAccessDetailedResults In addedClientAccessList
        rtn = rtn & String.Format("{0} - {1} - {2} - {3} - {4} - {5}{6}", updatelist.UserID, updatelist.UserName,
            updatelist.Demographics, updatelist.History, updatelist.Consultations, updatelist.Documents, vbNewLine)
    Next
    Return rtn
End Function

End Class
