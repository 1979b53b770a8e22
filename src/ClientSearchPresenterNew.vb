Imports DevExpress

''' <summary>
''' Runs client searches for the search view and returns DataTables. Users with permission 4000 see
''' all clients. Other users see only clients where their ClientAccess row, matched on the view's
''' UserID, has Demographics above 0.
''' </summary>
Public Class ClientSearchPresenterNew


#Region " Class level variables and declaration "
    Private _session As Xpo.UnitOfWork
    Private _view As IClientSearchNew
#End Region

#Region " Constructors "

    Public Sub New(ByVal view As IClientSearchNew, ByVal searchOption As SearchByOption, ByVal searchText As String)
        _view = view
        Me.Init(SearchByOption.None, searchText)
    End Sub

    Private Sub Init(ByVal searchOption As SearchByOption, ByVal searchText As String)
        ' Created at construction and exposed through Session.
        _session = New Xpo.UnitOfWork(Xpo.XpoDefault.DataLayer)
    End Sub

#End Region

#Region " Public properties "

    Public Property Session() As Xpo.UnitOfWork
        Get
            Return _session
        End Get
        Set(ByVal value As Xpo.UnitOfWork)
            _session = value
        End Set
    End Property

#End Region

#Region " Public methods"

#Region " Search by name, client id, phone no "

    ''' <summary>
    ''' Hands the whole search to a stored procedure. Users with permission 4000 get
    ''' sp_ClientSearchAll with the text; others get sp_ClientSearchByUser with the text and the
    ''' view's UserID. Quotes are doubled because the text sits inside a quoted argument.
    ''' </summary>
    Public Function GetClientsByAll(ByVal searchText As String, ByVal MPS As MPSettings) As DataTable

        Dim DT As DataTable
        Dim DTB As New DataTableBuilder
        Dim SQL As String

        searchText = Replace(searchText, "'", "''")

        If vellaLix.Data.PermissionsManager.HasPermission4000 Then
            SQL = ("EXEC sp_ClientSearchAll '{0}'")
            SQL = String.Format(SQL, searchText)
        Else
            SQL = ("EXEC sp_ClientSearchByUser '{0}', {1}")
            SQL = String.Format(SQL, searchText, _view.UserID)
        End If

        DT = DTB.GetDataTableReport(SQL)

        Return DT
    End Function

    ''' <summary>
    ''' Left-joins clients to their phone rows, filters by the chosen option, then groups per
    ''' client. A client with several phones collapses to one row carrying the MAX phone number with
    ''' spaces removed. Referral columns are blank so rows match the shape from
    ''' GetClientsByReferral. Options other than ClientID, Name and Phone add no WHERE clause and
    ''' return every client.
    ''' </summary>
    Public Function GetClientsByNameOrPhone(ByVal searchOption As SearchByOption, ByVal searchText As String, ByVal MPS As MPSettings) As DataTable
        Dim DTB As New DataTableBuilder
        Dim SB As New System.Text.StringBuilder
        Dim DT As DataTable
        Dim IsSuperUser As Boolean
        IsSuperUser = vellaLix.Data.PermissionsManager.HasPermission4000()

        searchText = Replace(searchText, "'", "''")

        SB.Length = 0
        SB.Append("SELECT DISTINCT A.ClientGUID, MAX(A.FriendlyClientID) AS FriendlyClientID, A.LastName,A.FirstName, MAX(REPLACE(B.PhoneNo, ' ', '')) AS PhoneNo,'' AS ReferralOrderNo,'' AS ReferralATAPSNo,'' AS EAPReferralNumber FROM Client A LEFT OUTER JOIN Phone B ON A.ClientGUID = B.ClientGUID")

        Select Case searchOption
            Case SearchByOption.ClientID
                If IsSuperUser Then
                    SB.Append(String.Format(" WHERE (A.[ClientEntryTypeID] = 1) AND FriendlyClientID LIKE '%{0}%'", searchText))
                Else
                    SB.Append(String.Format(" WHERE (A.[ClientEntryTypeID] = 1) AND FriendlyClientID LIKE '%{0}%' AND A.ClientGUID IN (SELECT ClientGUID FROM ClientAccess WHERE UserID = {1} AND Demographics > 0)", searchText, _view.UserID))
                End If

            Case SearchByOption.Name
                If IsSuperUser Then
                    ' Matches against "First Last": "Ann Lee" finds FirstName Ann, LastName Lee,
                    ' but "Lee Ann" does not.
                    SB.Append(String.Format(" WHERE (A.[ClientEntryTypeID] = 1) AND A.FirstName + ' ' + A.LastName LIKE '%{0}%'", searchText))
                Else
                    SB.Append(String.Format(" WHERE (A.[ClientEntryTypeID] = 1) AND A.FirstName + ' ' + A.LastName LIKE '%{0}%' AND A.ClientGUID IN (SELECT ClientGUID FROM ClientAccess WHERE UserID = {1} AND Demographics > 0)", searchText, _view.UserID))
                End If
            Case SearchByOption.Phone
                If IsSuperUser Then
                    ' Only the stored number has its spaces stripped, so a stored "12 3456"
                    ' matches a search for "123456" but not one for "12 3456".
                    SB.Append(String.Format(" WHERE (A.[ClientEntryTypeID] = 1) AND REPLACE(ISNULL(B.PhoneNo, ''),' ','') LIKE '%{0}%'", searchText))
                Else
                    SB.Append(String.Format(" WHERE (A.[ClientEntryTypeID] = 1) AND REPLACE(ISNULL(B.PhoneNo, ''),' ','') LIKE '%{0}%' AND A.ClientGUID IN (SELECT ClientGUID FROM ClientAccess WHERE UserID = {1} AND Demographics > 0)", searchText, _view.UserID))
                End If
        End Select

        SB.Append(" GROUP BY A.ClientGUID, A.LastName, A.FirstName")

        DT = DTB.GetDataTableReport(SB.ToString)

        Return DT
    End Function

    ''' <summary>
    ''' One row per matching referral whose order, ATAPS or EAP number contains the text, with
    ''' PhoneNo blank. The WHERE test on A.ClientEntryTypeID drops referrals with no matching
    ''' client, because NULL fails = 1.
    ''' </summary>
    Public Function GetClientsByReferral(ByVal searchOption As SearchByOption, ByVal searchText As String, ByVal MPS As MPSettings) As DataTable

        Dim DTB As New DataTableBuilder
        Dim SB As New System.Text.StringBuilder
        Dim DT As DataTable

        searchText = Replace(searchText, "'", "''")

        SB.Length = 0
        SB.Append("SELECT DISTINCT A.ClientGUID, A.FriendlyClientID, A.LastName, A.FirstName, '' AS PhoneNo, C.ReferralOrderNo, C.ReferralATAPSNo, C.EAPReferralNumber FROM Client A RIGHT OUTER JOIN Referral C ON A.ClientGUID = C.ClientGUID")

        If vellaLix.Data.PermissionsManager.HasPermission4000 Then
            SB.Append(String.Format(" WHERE (A.[ClientEntryTypeID] = 1) AND (ReferralOrderNo LIKE '%{0}%' OR ReferralATAPSNo LIKE '%{0}%' OR EAPReferralNumber LIKE '%{0}%')", searchText))
        Else
            SB.Append(String.Format(" WHERE (A.[ClientEntryTypeID] = 1) AND (ReferralOrderNo LIKE '%{0}%' OR ReferralATAPSNo LIKE '%{0}%' OR EAPReferralNumber LIKE '%{0}%') AND A.ClientGUID IN (SELECT ClientGUID FROM ClientAccess WHERE UserID = {1} AND Demographics > 0)", searchText, _view.UserID))
        End If

        DT = DTB.GetDataTableReport(SB.ToString)

        Return DT
    End Function


#End Region

#End Region

    ''' <summary>
    ''' None is -1 and All is 0; each later member counts up by one. GetClientsByNameOrPhone has no
    ''' case for ReferenceNo or ATAPSNo.
    ''' </summary>
    Public Enum SearchByOption As Integer
        None = -1
        All
        Name
        Phone
        ClientID
        ReferenceNo
        ATAPSNo
    End Enum


End Class
