' Fills the invoice report view's pick lists once at construction. The locations come from an XPO
' query, and the clients come from PermissionsManager.ClientList with fixed flag arguments.
' Nothing is saved back.
Imports vellaLix.Data
Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering


Public Class InvoiceReportsPresenter

    Dim _view As IInvoiceReportsBase

    Public Sub New(ByVal view As IInvoiceReportsBase)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        GetLocationsList()
        GetClientList()
    End Sub
    Private Sub GetClientList()

        _view.ClientList = Data.PermissionsManager.ClientList(False, False, True, False, True)

    End Sub

    Private Sub GetLocationsList()

        Dim uow As New UnitOfWork(XpoDefault.DataLayer)
        ' Keeps only locations where both LocationInactive and System are False, sorted ascending
        ' by Location.
        Dim locationList As New XPCollection(Of Locations)(uow, CriteriaOperator.And(Locations.Fields.LocationInactive = False, Locations.Fields.System = False), New SortProperty() {(New SortProperty(Locations.Fields.Location, DevExpress.Xpo.DB.SortingDirection.Ascending))})
        _view.LocationList = locationList

    End Sub

End Class
