' Holds several presenters for lookup-table maintenance screens that all follow one pattern. The
' constructor stores the view and calls Init, which opens an XPO UnitOfWork on the default data
' layer, loads XPCollections in it and hands them to the view. Update commits that unit of work.
' Since the view edits the collection objects the presenter owns, Update persists whatever the
' user changed since loading. LocationsPresenter creates its unit of work lazily and can reload,
' and ItemsPresenter also loads lookup lists for items.
Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering

''' <summary>
''' Presents postcodes and state regions from one unit of work, so a single Update saves changes to
''' both lists.
''' </summary>
Public Class PostcodesPresenter
    Dim _view As IPostcodePresenter

    Private _uOW As UnitOfWork
    Public Property uOW() As UnitOfWork
        Get
            Return _uOW
        End Get
        Set(ByVal value As UnitOfWork)
            _uOW = value
        End Set
    End Property

    Public Sub New(ByVal view As IPostcodePresenter)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        ' This must run before the collections are built, since each XPCollection is tied to the
        ' unit of work passed to it.
        uOW = New UnitOfWork(XpoDefault.DataLayer)

        _PostcodeList = New XPCollection(Of Data.Postcode)(uOW)
        _view.PostcodeList = _PostcodeList

        _StateList = New XPCollection(Of Data.StateRegion)(uOW)
        _view.StateList = _StateList

    End Sub

    Private _PostcodeList As XPCollection(Of Data.Postcode)
    Public Property PostcodeList() As XPCollection(Of Data.Postcode)
        Get
            Return _PostcodeList
        End Get
        Set(ByVal value As XPCollection(Of Data.Postcode))
            _PostcodeList = value
        End Set
    End Property

    Private _StateList As XPCollection(Of Data.StateRegion)
    Public Property StateList() As XPCollection(Of Data.StateRegion)
        Get
            Return _StateList
        End Get
        Set(ByVal value As XPCollection(Of Data.StateRegion))
            _StateList = value
        End Set
    End Property


    Public Sub Update()
        ' Commits pending changes from both PostcodeList and StateList in one call.
        uOW.CommitChanges()
    End Sub
End Class

''' <summary>
''' Edits the whole occupations table through one unfiltered, unsorted collection.
''' </summary>
Public Class OccupationsPresenter
    Dim _view As IOccupationsPresenter

    Private _uOW As UnitOfWork
    Public Property uOW() As UnitOfWork
        Get
            Return _uOW
        End Get
        Set(ByVal value As UnitOfWork)
            _uOW = value
        End Set
    End Property

    Public Sub New(ByVal view As IOccupationsPresenter)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        uOW = New UnitOfWork(XpoDefault.DataLayer)

        _OccupationsList = New XPCollection(Of Data.Occupations)(uOW)
        _view.OccupationsList = _OccupationsList
    End Sub

    Private _OccupationsList As XPCollection(Of Data.Occupations)
    Public Property OccupationsList() As XPCollection(Of Data.Occupations)
        Get
            Return _OccupationsList
        End Get
        Set(ByVal value As XPCollection(Of Data.Occupations))
            _OccupationsList = value
        End Set
    End Property

    Public Sub Update()
        ' Saves every change the view made to OccupationsList; nothing is written before this
        ' call.
        uOW.CommitChanges()
    End Sub
End Class

''' <summary>
''' Runs the same load-and-commit cycle for payment types. Assigning uOW after construction does not
''' rebind PaymentTypesList, which stays in the unit of work it was loaded with.
''' </summary>
Public Class PaymentTypesPresenter
    Private _uOW As UnitOfWork
    Public Property uOW() As UnitOfWork
        Get
            Return _uOW
        End Get
        Set(ByVal value As UnitOfWork)
            _uOW = value
        End Set
    End Property

    Dim _view As IPaymentTypes

    Public Sub New(ByVal view As IPaymentTypes)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        uOW = New UnitOfWork(XpoDefault.DataLayer)

        _PaymentTypesList = New XPCollection(Of Data.PaymentTypes)(uOW)
        _view.PaymentTypesList = _PaymentTypesList
    End Sub

    Private _PaymentTypesList As XPCollection(Of Data.PaymentTypes)
    Public Property PaymentTypesList() As XPCollection(Of Data.PaymentTypes)
        Get
            Return _PaymentTypesList
        End Get
        Set(ByVal value As XPCollection(Of Data.PaymentTypes))
            _PaymentTypesList = value
        End Set
    End Property

    Public Sub Update()
        uOW.CommitChanges()
    End Sub

End Class

''' <summary>
''' Loads every phone type into one collection, which the view receives through its PhoneTypesList
''' property.
''' </summary>
Public Class PhoneTypesPresenter
    Dim _view As IPhoneTypes

    Private _uOW As UnitOfWork
    Public Property uOW() As UnitOfWork
        Get
            Return _uOW
        End Get
        Set(ByVal value As UnitOfWork)
            _uOW = value
        End Set
    End Property

    Public Sub New(ByVal view As IPhoneTypes)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        uOW = New UnitOfWork(XpoDefault.DataLayer)
        _PhoneTypeList = New XPCollection(Of Data.PhoneType)(uOW)
        _view.PhoneTypesList = _PhoneTypeList
    End Sub

    Private _PhoneTypeList As XPCollection(Of Data.PhoneType)
    Public Property PhoneTypeList() As XPCollection(Of Data.PhoneType)
        Get
            Return _PhoneTypeList
        End Get
        Set(ByVal value As XPCollection(Of Data.PhoneType))
            _PhoneTypeList = value
        End Set
    End Property

    Public Sub Update()
        uOW.CommitChanges()
    End Sub
End Class

''' <summary>
''' Presents active, non-system locations sorted by name together with all postcodes, and can reload
''' both on demand.
''' </summary>
Public Class LocationsPresenter
    Private _uOW As UnitOfWork
    Public Property UOW() As UnitOfWork
        Get
            ' The unit of work is created on first access, so Init can use UOW directly. Repeated
            ' reloads keep the same unit of work unless a caller assigns another.
            If IsNothing(_uOW) Then
                _uOW = New UnitOfWork(XpoDefault.DataLayer)
            End If

            Return _uOW
        End Get
        Set(ByVal value As UnitOfWork)
            _uOW = value
        End Set
    End Property
    Dim _view As ILocations

    Public Sub New(ByVal view As ILocations)
        _view = view
        Init()
    End Sub

    ''' <summary>
    ''' Reloads by running Init again, which builds new collections on the current UOW and pushes
    ''' them to the view, replacing the ones it held.
    ''' </summary>
    Public Sub LoadData()
        Init()
    End Sub

    Private Sub Init()
        ' A location is kept only when both LocationInactive and System are False. For example, an
        ' active location flagged System is left out. Rows are sorted ascending by the Location
        ' field.
        _LocationsList = New XPCollection(Of Data.Locations)(UOW, CriteriaOperator.And(Data.Locations.Fields.LocationInactive = False, Data.Locations.Fields.System = False), New SortProperty() {(New SortProperty(Data.Locations.Fields.Location, DevExpress.Xpo.DB.SortingDirection.Ascending))})
        _view.LocationsList = _LocationsList

        PostcodeList = New XPCollection(Of Data.Postcode)(UOW)
        _view.PostcodeList = PostcodeList

    End Sub

    Private _locationsList As XPCollection(Of Data.Locations)
    Public Property LocationsList() As XPCollection(Of Data.Locations)
        Get
            Return _locationsList
        End Get
        Set(ByVal value As XPCollection(Of Data.Locations))
            _locationsList = value
        End Set
    End Property

    Private _postcodeList As XPCollection(Of Data.Postcode)
    Public Property PostcodeList() As XPCollection(Of Data.Postcode)
        Get
            Return _postcodeList
        End Get
        Set(ByVal value As XPCollection(Of Data.Postcode))
            _postcodeList = value
        End Set
    End Property

    Public Sub Update()
        Try
            ' Any exception from the commit is rethrown unchanged, so the caller gets the original
            ' error and stack trace.
            UOW.CommitChanges()
        Catch ex As Exception
            Throw
        End Try

    End Sub
End Class

''' <summary>
''' Loads every health fund into one collection. The public UOW property exposes the session that
''' collection lives in.
''' </summary>
Public Class HealthFundPresenter
    Private _view As IHealthFund
    Private _uOW As UnitOfWork
    Public Property UOW() As UnitOfWork
        Get
            Return _uOW
        End Get
        Set(ByVal value As UnitOfWork)
            _uOW = value
        End Set
    End Property

    Public Sub New(ByVal view As IHealthFund)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        ' The unit of work has to exist before the collection below is created in it.
        UOW = New UnitOfWork(XpoDefault.DataLayer)

        _HealthFundList = New XPCollection(Of Data.HealthFund)(UOW)
        _view.HealthFundList = _HealthFundList

    End Sub

    Private _HealthFundList As XPCollection(Of Data.HealthFund)
    Public Property HealthFundList() As XPCollection(Of Data.HealthFund)
        Get
            Return _HealthFundList
        End Get
        Set(ByVal value As XPCollection(Of Data.HealthFund))
            _HealthFundList = value
        End Set
    End Property

    Public Sub Update()
        UOW.CommitChanges()
    End Sub
End Class

''' <summary>
''' Loads all referral sources into a new unit of work and commits the view's edits on Update.
''' </summary>
Public Class ReferralSourcePresenter
    Dim _view As IReferralSource

    Private _uOW As UnitOfWork
    Public Property uOW() As UnitOfWork
        Get
            Return _uOW
        End Get
        Set(ByVal value As UnitOfWork)
            _uOW = value
        End Set
    End Property

    Public Sub New(ByVal view As IReferralSource)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        uOW = New UnitOfWork(XpoDefault.DataLayer)

        _ReferralSourceList = New XPCollection(Of Data.ReferralSource)(uOW)
        _view.ReferralSourceList = _ReferralSourceList

    End Sub

    Private _ReferralSourceList As XPCollection(Of Data.ReferralSource)
    Public Property ReferralSourceList() As XPCollection(Of Data.ReferralSource)
        Get
            Return _ReferralSourceList
        End Get
        Set(ByVal value As XPCollection(Of Data.ReferralSource))
            _ReferralSourceList = value
        End Set
    End Property

    Public Sub Update()
        uOW.CommitChanges()
    End Sub
End Class

''' <summary>
''' Loads all supplements into a new unit of work and commits the view's edits on Update.
''' </summary>
Public Class SupplementsPresenter
    Dim _view As ISupplements

    Private _uOW As UnitOfWork
    Public Property uOW() As UnitOfWork
        Get
            Return _uOW
        End Get
        Set(ByVal value As UnitOfWork)
            _uOW = value
        End Set
    End Property

    Public Sub New(ByVal view As ISupplements)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        uOW = New UnitOfWork(XpoDefault.DataLayer)
        _SupplementsList = New XPCollection(Of Data.Supplements)(uOW)
        _view.SupplementsList = _SupplementsList
    End Sub

    Private _SupplementsList As XPCollection(Of Data.Supplements)
    Public Property SupplementsList() As XPCollection(Of Data.Supplements)
        Get
            Return _SupplementsList
        End Get
        Set(ByVal value As XPCollection(Of Data.Supplements))
            _SupplementsList = value
        End Set
    End Property

    Public Sub Update()
        uOW.CommitChanges()
    End Sub
End Class

Public Class MedicalConditionsPresenter
    Private _view As IMedicalConditions
    Private _uOW As UnitOfWork
    Public Property uOW() As UnitOfWork
        Get
            Return _uOW
        End Get
        Set(ByVal value As UnitOfWork)
            _uOW = value
        End Set
    End Property

    Public Sub New(ByVal view As IMedicalConditions)
        ' Here the unit of work is opened in the constructor rather than in Init. Init reads uOW,
        ' so this assignment must come before the Init call.
        uOW = New UnitOfWork(XpoDefault.DataLayer)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        _MedicalConditionsList = New XPCollection(Of Data.MedicalConditions)(uOW)
        _view.MedicalConditionsList = _MedicalConditionsList
    End Sub

    Private _MedicalConditionsList As XPCollection(Of Data.MedicalConditions)
    Public Property MedicalConditionsList() As XPCollection(Of Data.MedicalConditions)
        Get
            Return _MedicalConditionsList
        End Get
        Set(ByVal value As XPCollection(Of Data.MedicalConditions))
            _MedicalConditionsList = value
        End Set
    End Property

    Public Sub Update()
        uOW.CommitChanges()
    End Sub
End Class

''' <summary>
''' Loads referral reasons in sorted order and commits the view's edits on Update.
''' </summary>
Public Class ReferralReasonPresenter
    Dim _view As IReferralReason

    Private _uOW As UnitOfWork
    Public Property uOW() As UnitOfWork
        Get
            Return _uOW
        End Get
        Set(ByVal value As UnitOfWork)
            _uOW = value
        End Set
    End Property

    Public Sub New(ByVal view As IReferralReason)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        uOW = New UnitOfWork(XpoDefault.DataLayer)

        ' The Nothing criteria means no filter, so every reason is listed in ascending order of
        ' ReferralReason_.
        _ReferralReasonList = New XPCollection(Of Data.ReferralReason)(uOW, Nothing, New SortProperty() {(New SortProperty(Data.ReferralReason.Fields.ReferralReason_, DevExpress.Xpo.DB.SortingDirection.Ascending))})
        _view.ReferralReasonList = _ReferralReasonList

    End Sub

    Private _ReferralReasonList As XPCollection(Of Data.ReferralReason)
    Public Property ReferralReasonList() As XPCollection(Of Data.ReferralReason)
        Get
            Return _ReferralReasonList
        End Get
        Set(ByVal value As XPCollection(Of Data.ReferralReason))
            _ReferralReasonList = value
        End Set
    End Property

    Public Sub Update()
        uOW.CommitChanges()
    End Sub
End Class

''' <summary>
''' Loads items plus account, GST code and service type lists for the view, all in one unit of work.
''' </summary>
Public Class ItemsPresenter
    Dim _view As IItems

    Private _uOW As UnitOfWork
    Public Property uOW() As UnitOfWork
        Get
            Return _uOW
        End Get
        Set(ByVal value As UnitOfWork)
            _uOW = value
        End Set
    End Property

    Public Sub New(ByVal view As IItems)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        uOW = New UnitOfWork(XpoDefault.DataLayer)

        _ItemsList = New XPCollection(Of Data.Items)(uOW)
        _view.ItemsList = _ItemsList

        ' The lookup lists share uOW with ItemsList. Any object picked from them therefore belongs
        ' to the same session as the items, which XPO needs when one persistent object references
        ' another.
        GetAccountList()
        GetGSTCodeList()
        GetServiceTypeList()

    End Sub

    Private Sub GetGSTCodeList()

        _view.GSTCodeList = New XPCollection(Of Data.GSTCode)(uOW)

    End Sub

    Private Sub GetServiceTypeList()

        ' The sort names its property by the string Description, which is resolved at run time, so
        ' a mismatch surfaces only when the collection loads.
        _view.ServiceTypeList = New XPCollection(Of Data.ServiceType)(uOW, Nothing, New SortProperty() {(New SortProperty("Description", DevExpress.Xpo.DB.SortingDirection.Ascending))})

    End Sub


    Private Sub GetAccountList()

        _view.AccountList = New XPCollection(Of Data.Account)(uOW)

    End Sub

    Private _ItemsList As XPCollection(Of Data.Items)
    Public Property ItemsList() As XPCollection(Of Data.Items)
        Get
            Return _ItemsList
        End Get
        Set(ByVal value As XPCollection(Of Data.Items))
            _ItemsList = value
        End Set
    End Property

    Public Sub Update()
        ' Commits the items and any changes made to the lookup collections, since they all live in
        ' the same unit of work.
        uOW.CommitChanges()
    End Sub

End Class
