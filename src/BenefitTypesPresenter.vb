' Gives a benefit-types view one editable collection of BenefitType objects, loaded through an XPO
' unit of work. The constructor stores the view, and Init then creates the unit of work, builds
' the collection on it and passes that same instance to the view. Update commits whatever the view
' changed.
Imports DevExpress.Xpo
Imports vellaLix.Data
Public Class BenefitTypesPresenter
#Region "Private Vars"
    Private _view As IBenefitTypes
    Private _BenefitTypesList As XPCollection(Of BenefitType)
    Private _uOW As UnitOfWork
#End Region

#Region "Construction"
    Public Sub New(view As IBenefitTypes)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        uOW = New UnitOfWork(XpoDefault.DataLayer)
        BenefitTypesList = New XPCollection(Of BenefitType)(uOW)
        _view.BenefitTypesList = BenefitTypesList
    End Sub
#End Region

    Public Sub Update()
        ' Persists every change tracked by the unit of work in one commit. Nothing reaches the
        ' database before this call.
        uOW.CommitChanges()
    End Sub

#Region "Accessors"
    Public Property BenefitTypesList() As XPCollection(Of BenefitType)
        Get
            Return _BenefitTypesList
        End Get
        Set(ByVal value As XPCollection(Of BenefitType))
            _BenefitTypesList = value
        End Set
    End Property

    Public Property uOW() As UnitOfWork
        Get
            Return _uOW
        End Get
        Set(ByVal value As UnitOfWork)
            _uOW = value
        End Set
    End Property
#End Region


End Class
