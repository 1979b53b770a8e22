' Loads the appointments that have not been invoiced by calling stored procedures on a new unit of
' work over the default XPO data layer. Users with the all-clients permission get every record;
' all other users get records filtered by the view's user ID.
Imports vellaLix.DTO
Imports vellaLix.Data
Imports System.Collections.Generic
Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering
Imports System.Data.SqlClient

Public Class AppointmentsNotInvoicedPresenter
    Private _view As IReport

    Public Sub New(ByVal view As IReport)
        _view = view

    End Sub

    Public Function GetAppointmentsNotInvoiced() As ICollection(Of AppointmentsNotInvoiced)

        Dim unitOfWork As DevExpress.Xpo.UnitOfWork = New UnitOfWork(XpoDefault.DataLayer)

        Dim notInvoiced As ICollection(Of AppointmentsNotInvoiced)

        If PermissionsManager.HasPermission(PermissionCodes.AllClients) Then
            notInvoiced = unitOfWork.GetObjectsFromSproc(Of AppointmentsNotInvoiced)("sp_AppointmentsNotInvoicedAll")
        Else
            notInvoiced = unitOfWork.GetObjectsFromSproc(Of AppointmentsNotInvoiced)("sp_AppointmentsNotInvoicedByUser",
                                                    CType(_view.UserID, OperandValue))
            ' The flyout is shown only on the restricted path, after the per-user procedure has
            ' run.
            _view.ShowFlyout()
        End If

        Return notInvoiced

    End Function

End Class
