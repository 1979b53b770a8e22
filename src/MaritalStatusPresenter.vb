' Opens a unit of work on the default XPO data layer, loads every MaritalStatus object into a
' collection bound to it, and gives that collection to the view. Edits the view makes are
' therefore tracked by that same unit of work. Update commits those tracked changes, and until it
' is called nothing is saved.
Imports DevExpress.Xpo
Imports vellaLix.Data

Public Class MaritalStatusPresenter


    Private _view As IMaritalStatus
    Private _uOW As UnitOfWork
    Private _MaritalStatusList As XPCollection(Of MaritalStatus)

    Public Property uOW() As UnitOfWork
        Get
            Return _uOW
        End Get
        Set(ByVal value As UnitOfWork)
            _uOW = value
        End Set
    End Property

    Public Sub New(ByVal view As IMaritalStatus)
        _view = view

        Init()
    End Sub

    ''' <summary>
    ''' Set properties On View
    ''' </summary>
    Private Sub Init()
        'init UOW
        uOW = New UnitOfWork(XpoDefault.DataLayer)

        'init XPCollection
        MaritalStatusList = New XPCollection(Of MaritalStatus)(uOW)

        _view.MaritalStatusList = MaritalStatusList
    End Sub

    Public Sub Update()
        uOW.CommitChanges()

    End Sub

    Public Property MaritalStatusList() As XPCollection(Of MaritalStatus)
        Get
            Return _MaritalStatusList
        End Get
        Set(ByVal value As XPCollection(Of MaritalStatus))
            _MaritalStatusList = value
        End Set
    End Property


End Class
