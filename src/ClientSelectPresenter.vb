''' <summary>
''' Fetches the user-visible clients from PermissionsManager at construction, keeps them in
''' ClientList and gives the same collection to the view.
''' </summary>
Public Class ClientSelectPresenter

    Private _view As IClientSelect
    Private _ClientList As ICollection(Of Data.UserVisibleClientList) 'Datasource of clients

    ' Constructor 
    Public Sub New(ByVal ClientSelectView As IClientSelect)
        _view = ClientSelectView

        Init()
    End Sub

    Private Sub Init()
        GetClients()

    End Sub

    Private Sub GetClients()

        ClientList = Data.PermissionsManager.ClientList(False, False, False, False, False)

        _view.ClientList = ClientList
    End Sub

    ''' <summary>
    ''' Only GetClients sets this, during construction, so reading it afterwards gives the list the
    ''' view was given.
    ''' </summary>
    Public Property ClientList() As ICollection(Of Data.UserVisibleClientList)
        Get
            Return _ClientList
        End Get
        Set(ByVal value As ICollection(Of Data.UserVisibleClientList))
            _ClientList = value
        End Set
    End Property

End Class
