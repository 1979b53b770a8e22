' Fills the view's client list at construction. It returns rows from vwOutstandingBalance, limited
' to clients with ClientAccess entries where Demographics is above 0 when the user lacks the
' view-all-reports permission, and in that case it also shows the view's flyout.
Imports System
Imports System.Collections.Generic
Imports DevExpress.Xpo
Imports vellaLix.Data


Public Class OutstandingBalanceSummaryPresenter

	Private _view As IOutstandingBalanceSummary

	Public Sub New(ByVal view As IOutstandingBalanceSummary)
		_view = view
		Init()
	End Sub

	Private Sub Init()
		GetClientList()
	End Sub

	Private Sub GetClientList()
		_view.ClientList = PermissionsManager.ClientList(False, False, True, False, True)
	End Sub


       Public Function GetOutstandingBalance() As ICollection(Of vwOutstandingBalance)
           Dim strSQL As String = "SELECT * FROM vwOutstandingBalance"
           If Not PermissionsManager.HasPermission(AppPermissions.UserManagement_ViewAllUserReports) Then
               strSQL += String.Format(" WHERE ClientGUID IN (SELECT ClientGUID FROM ClientAccess WHERE UserID = '{0}' AND Demographics > 0)", _view.UserID)
               _view.ShowFlyout()
           End If
           ' Each call opens a new UnitOfWork, which is not kept in a field.
           Dim uow As New UnitOfWork(XpoDefault.DataLayer)
           Return uow.GetObjectsFromQuery(Of vwOutstandingBalance)(strSQL)
       End Function


End Class
