' Supplies a client search view with the client list and the invoice list at construction. It
' loads a chosen client's appointments on demand through GetAppointments. Each result is pushed
' into the view rather than returned.
Imports DevExpress
Public Class ClientSearchPresenter

    Private _view As IClientSearch
    Public Sub New(ByVal view As IClientSearch)
        _view = view

        Init()
    End Sub

    Private Sub Init()
        GetClients()
        GetInvoiceIDs()
    End Sub

    Private Sub GetClients()
        'get the user visible clients from the manager
        _view.ClientList = Data.PermissionsManager.ClientList(False, False, False, False, False)
    End Sub

    Public Sub GetAppointments(ByVal ClientGUID As Guid)

        ' The right outer join keeps appointments that have no cancellation reason, and the left
        ' outer join keeps those with no invoice item, so GLGUID can be null. An appointment with
        ' several invoice items appears once per item.
        Dim sqlStr As String = "SELECT Appointments.ClientGUID, Appointments.AppointmentGUID, Appointments.AppointmentStartTime, " & _
        "Appointments.AppointmentCancelled, InvoicesItems.GLGUID, " & _
        "CancellationReason.CancellationReason " & _
        "FROM CancellationReason RIGHT OUTER JOIN Appointments ON " & _
        "CancellationReason.CancellationReasonGUID = Appointments.CancellationReasonGUID LEFT OUTER JOIN " & _
        "InvoicesItems ON Appointments.AppointmentGUID = InvoicesItems.InvoiceItemAppointmentGUID " & _
        "WHERE Appointments.ClientGUID = '{0}' ORDER BY Appointments.AppointmentStartTime DESC"

        Dim dtbl As New DataTableBuilder
        sqlStr = String.Format(sqlStr, ClientGUID)
        Dim clientAppointments As DataTable = dtbl.GetDataTableReport(sqlStr)
        If Not IsNothing(clientAppointments) Then
            For Each rw As DataRow In clientAppointments.Rows
                If Not IsDBNull(rw("GLGUID")) Then
                    ' An empty GUID is turned into DBNull so the view sees a single "no ledger
                    ' entry" value. A null table is passed to the view unchanged.
                    If Guid.Empty.Equals(rw("GLGUID")) Then
                        rw("GLGUID") = DBNull.Value
                    End If
                End If
            Next

        End If

        _view.AppointmentList = clientAppointments


    End Sub

    Private Sub GetInvoiceIDs()
        _view.InvoiceList = Data.vwInvoiceList.GetList
    End Sub

End Class
