' Prepares a recipient-selection view. Init loads referrers, titles, postcodes and referral
' sources into XPO collections on one shared unit of work, and builds a small lookup table of
' secure messaging providers from an enum. Because the collections share that unit of work, Save
' commits edits made through any of them in one call. CheckReferentialIntegrity asks whether the
' view's current recipient may be deleted as a referrer.
Imports vellaLix.Data
Imports MPLicense
Imports DevExpress.Xpo
Public Class SelectRecipientPresenter
#Region "Private Vars"
    Private _view As ISelectRecipient
    Private _referrersList As XPCollection(Of Referrers)
    Private _uOW As UnitOfWork
#End Region

#Region "Construction"
    Public Sub New(view As ISelectRecipient)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        _uOW = New UnitOfWork(XpoDefault.DataLayer)
        _referrersList = New XPCollection(Of Referrers)(_uOW)
        _view.ReferrerList = _referrersList
        Dim TitlesList As New XPCollection(Of Titles)(_uOW)
        _view.Titles = TitlesList
        Dim postcodeList As New XPCollection(Of Postcode)(_uOW)
        _view.Postcodes = postcodeList
        Dim ReferralSourceList As New XPCollection(Of ReferralSource)(_uOW)
        _view.ReferralSources = ReferralSourceList

        Dim SecureMessagingProviderList As New DataTable
        SecureMessagingProviderList.Columns.Add("ID", Type.GetType("System.Int32"))
        SecureMessagingProviderList.Columns.Add("SecureMessagingProvider", Type.GetType("System.String"))
        SecureMessagingProviderList.Columns.Add("SecureMessagingProviderName", Type.GetType("System.String"))
        ' Adds one row per enum member. ID and SecureMessagingProvider both hold the member
        ' itself. The display-name column is filled only for the four members matched below and
        ' stays null for any other.
        For Each aType As ApplicationEnums.SecureMessagingProvider In [Enum].GetValues(GetType(ApplicationEnums.SecureMessagingProvider))
            Dim _dr As DataRow = SecureMessagingProviderList.NewRow
            _dr(0) = aType
            _dr(1) = aType
            Select Case aType
                Case ApplicationEnums.SecureMessagingProvider.A
                    _dr(2) = "Argus"
                Case ApplicationEnums.SecureMessagingProvider.M
                    _dr(2) = "Medical-Objects"
                Case ApplicationEnums.SecureMessagingProvider.R
                    _dr(2) = "ReferralNet"
                Case ApplicationEnums.SecureMessagingProvider.U
                    _dr(2) = "Unknown/None"
            End Select
            SecureMessagingProviderList.Rows.Add(_dr)
        Next
        _view.SecureMessagingProviderList = SecureMessagingProviderList
    End Sub
#End Region

#Region "Public Methods"
    Public Sub Save()
        _uOW.CommitChanges()
    End Sub

    Public Function CheckReferentialIntegrity() As Boolean
        Dim referentialIntegrity As New MaintenanceReferentialIntegrity
        ' Returns the OKToDelete answer for the Referrer maintenance table and the view's
        ' RecipientGUID.
        Return referentialIntegrity.OKToDelete(ApplicationEnums.MaintenanceTables.Referrer, _view.RecipientGUID)
    End Function

#End Region
End Class
