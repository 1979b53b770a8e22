Imports DevExpress
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpo
Imports DevExpress.Xpo.DB
Imports MPLicense
Imports vellaLix.Data

''' <summary>
''' Presenter for the new-client view. It fills the view's lookup lists from one UnitOfWork made in
''' the constructor, lists existing clients whose last name contains given text, hands out unused
''' client IDs and removes a new client's rows.
''' </summary>
Public Class ClientNewPresenter
#Region "Private Fields"
    Private _view As IClientNew
    Private dt As DataTableBuilder

    ''' <summary>
    ''' Every list loader binds to this session, so the collections given to the view live in it.
    ''' Assigning a new Uow does not reload lists already handed over.
    ''' </summary>
    Private _uow As Xpo.UnitOfWork
#End Region

#Region "Constructors"

    Public Sub New(ByVal view As IClientNew)
        Me._view = view
        Me._uow = New Xpo.UnitOfWork(Xpo.XpoDefault.DataLayer)

        Me.Init()
    End Sub

    Private Sub Init()
        Me.LoadMaritalStatusList()
        Me.LoadClientTitleList()
        Me.LoadOccupationList()
        Me.LoadEthnicityList()
        Me.LoadHealthFundList()
        Me.LoadPreferredPaymentTypeList()
        Me.LoadPhoneTypes()
        Me.LoadThirdPartyList()
    End Sub

#End Region

#Region "Public Properties"

    Public Property Uow As Xpo.UnitOfWork
        Get
            Return _uow
        End Get
        Set(ByVal value As Xpo.UnitOfWork)
            _uow = value
        End Set
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Empty text clears the list. Otherwise single quotes are doubled for the SQL literal, so
    ''' O'Brien becomes O''Brien inside the LIKE pattern, and clients of entry type 1 are listed
    ''' sorted by last name. dt is created on first use and reused.
    ''' </summary>
    Public Sub GetMatches(ByVal LastName As String)
        If IsNothing(dt) Then
            dt = New DataTableBuilder
        End If
        If LastName.Equals(String.Empty) Then
            _view.PossibleMatchesList = Nothing
            Exit Sub
        End If
        LastName = LastName.Replace("'", "''")
        Dim sql As String = String.Format("SELECT ClientGUID, LastName + ', ' + FirstName AS ClientName FROM Client WHERE ClientEntryTypeID = 1 AND LastName LIKE '%{0}%' ORDER BY LastName", LastName)
        _view.PossibleMatchesList = dt.GetDataTableReport(sql)
    End Sub

    ''' <summary>
    ''' Keeps drawing the next formatted ID from Config until one is not used as any client's
    ''' FriendlyClientID. There is no upper bound on attempts.
    ''' </summary>
    Public Function GetNewClientID() As String
        Dim id As String
        Do
            id = Config.GetNextFormattedClientID()
        Loop While ValidateClientID(id) = False
        Return id
    End Function

    Public Sub ResetNextClientID()
        Config.ResetNextClientID()
    End Sub

    ''' <summary>
    ''' Queries stored data through its own UnitOfWork, which is disposed on return. Returns True
    ''' when no Client has this FriendlyClientID.
    ''' </summary>
    Public Function ValidateClientID(ID As String) As Boolean
        Dim crit As CriteriaOperator
        Using uow As New Xpo.UnitOfWork(Xpo.XpoDefault.DataLayer)
            crit = CriteriaOperator.Parse("FriendlyClientID = ?", ID)
            If New XPCollection(Of Client)(uow, crit).Count > 0 Then
                Return False
            Else
                Return True
            End If
        End Using
    End Function

    ''' <summary>
    ''' Not called from Init, so postcodes load only when asked. All rows, sorted by suburb.
    ''' </summary>
    Public Sub LoadPostalCodeList()
        Dim sortpostcode As New SortProperty("Suburb", SortingDirection.Ascending)

        _view.PostalCodeList = New XPCollection(Of Postcode)(_uow, Nothing, sortpostcode)
    End Sub

#End Region


#Region "Private Methods"

    Private Sub LoadMaritalStatusList()
        _view.MaritalStatusList = New XPCollection(Of MaritalStatus)(_uow)
    End Sub

    Private Sub LoadClientTitleList()
        _view.ClientTitleList = New XPCollection(Of Titles)(_uow)
    End Sub

    Private Sub LoadOccupationList()
        _view.OccupationList = New XPCollection(Of Occupations)(_uow)
    End Sub

    Private Sub LoadEthnicityList()
        _view.EthnicityList = New XPCollection(Of Ethnicity)(_uow)
    End Sub

    ''' <summary>
    ''' Only funds not flagged System and flagged Enabled, sorted by fund name.
    ''' </summary>
    Private Sub LoadHealthFundList()
        Dim Crit As CriteriaOperator
        Crit = CriteriaOperator.Parse("System = False AND Enabled = True")

        Dim sortHealthFund As New SortProperty(HealthFund.Fields.HealthFund_.PropertyName, SortingDirection.Ascending)
        _view.HealthFundList = New XPCollection(Of HealthFund)(_uow, Crit, sortHealthFund)
    End Sub

    Private Sub LoadPreferredPaymentTypeList()
        Dim Crit As CriteriaOperator
        Crit = CriteriaOperator.Parse("Enabled = True")
        Dim sortpayment As New SortProperty(PaymentTypes.Fields.PaymentType.PropertyName, SortingDirection.Ascending)
        _view.PreferredPaymentTypeList = New XPCollection(Of PaymentTypes)(_uow, Crit, sortpayment)
    End Sub

    Private Sub LoadPhoneTypes()
        _view.PhoneTypes = New XPCollection(Of PhoneType)(_uow)
    End Sub

    ''' <summary>
    ''' Third parties are Client records whose entry type is ThirdParty, sorted by
    ''' ClientFirstLastName.
    ''' </summary>
    Private Sub LoadThirdPartyList()
        Dim crit As CriteriaOperator = Client.Fields.ClientEntryTypeID = ClientEntryType.ThirdParty
        Dim sortTP As New SortProperty(Client.Fields.ClientFirstLastName.PropertyName, SortingDirection.Ascending)
        _view.ThirdPartyList = New XPCollection(Of Client)(_uow, crit, sortTP)
    End Sub

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Removes the client's rows children first: ModificationInfo rows of its Audit records, then
    ''' those Audit records, then ClientAccess, and the Client row last, so no remaining row still
    ''' points at a deleted one.
    ''' </summary>
    Public Sub DeleteNewClientRecord()
        'delete all related data tables to client guid first

        ' first delete any audit modification entries for this client and its modules
        Uow.ExecuteNonQuery(String.Format("DELETE FROM ModificationInfo WHERE [Audit] IN (SELECT AuditID FROM [Audit] WHERE [Audit].[Client] = '{0}')", _view.ClientGUID))

        ' now delete the actual audit records
        Uow.ExecuteNonQuery(String.Format("DELETE FROM [Audit] WHERE [Audit].[Client] = '{0}'", _view.ClientGUID))

        ' delete client access
        Uow.ExecuteNonQuery(String.Format("DELETE FROM ClientAccess WHERE ClientGUID = '{0}'", _view.ClientGUID))

        ' finally, delete the actual client record.
        Uow.ExecuteNonQuery(String.Format("DELETE FROM Client WHERE ClientGUID = '{0}'", _view.ClientGUID))

    End Sub

#End Region


End Class
