' Binds an address editor view to lookup lists of address types, postcodes and state regions. All
' of them are loaded through the caller's unit of work, so they share a session with the address
' being edited. The constructor does all the work: it stores the view, the address and the unit of
' work, then Init fills the collections and hands them to the view.
Imports DevExpress.Xpo
Imports vellaLix.Data
Public Class AddressNewPresenter

    ''' <summary>
    ''' Owned by the caller, and nothing in this class commits it.
    ''' </summary>
    Private _uow As UnitOfWork
    Private _view As IAddressNew
    Private _AddressTypes As XPCollection(Of AddressType)
    Private _Postcodes As XPCollection(Of Postcode)
    Private _states As XPCollection(Of StateRegion)
    Private _address As Address
    ''' <summary>
    ''' Taken from the view at construction, not from the address row.
    ''' </summary>
    Private _clientGUID As Guid

    Public Sub New(ByVal view As IAddressNew, ByRef AddressRow As Address, ByRef UOW As UnitOfWork)
        _view = view
        _address = AddressRow
        _clientGUID = _view.ClientGUID
        _uow = UOW
        Init()
    End Sub
    Private Sub Init()
        _AddressTypes = New XPCollection(Of AddressType)(_uow)
        _Postcodes = New XPCollection(Of Postcode)(_uow)
        _states = New XPCollection(Of StateRegion)(_uow)
        _view.AddressTypeList = _AddressTypes
        _view.PostcodeList = _Postcodes
        _view.Address = _address
        _view.StateList = _states
    End Sub
    Public Property AddressTypes() As XPCollection(Of AddressType)
        Get
            Return _AddressTypes
        End Get
        Set(ByVal value As XPCollection(Of AddressType))
            _AddressTypes = value
        End Set
    End Property
    Public Property Postcodes() As XPCollection(Of Postcode)
        Get
            Return _Postcodes
        End Get
        Set(ByVal value As XPCollection(Of Postcode))
            _Postcodes = value
        End Set
    End Property


    Public Sub RejectChanges()
    End Sub

End Class
