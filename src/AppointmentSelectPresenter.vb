''' <summary>
''' Loads one client's appointments, newest first, when constructed and gives them to the view. The
''' loaded list is also kept in ClientList for callers to read.
''' </summary>
Public Class AppointmentSelectPresenter

    Private _view As IAppointmentSelect
    Private _ClientList As DevExpress.Xpo.XPDataView  'Datasource of clients

    ' Constructor 
    Public Sub New(ByVal AppointmentSelectView As IAppointmentSelect)
        _view = AppointmentSelectView

        Init()
    End Sub

    Private Sub Init()
        GetAppointments()

    End Sub

    Private Sub GetAppointments()

        ' The view's ClientGUID must already be set before construction, because the filter is
        ' built from it straight away.
        ClientList = Data.vwClientAppointments.GetData(String.Format("ClientGUID = '{0}'", _view.ClientGUID), _
                                                       " ORDER BY AppointmentStartTime DESC")

        _view.ClientAppointmentList = ClientList

    End Sub

    Public Property ClientList() As DevExpress.Xpo.XPDataView
        Get
            Return _ClientList
        End Get
        Set(ByVal value As DevExpress.Xpo.XPDataView)
            _ClientList = value
        End Set
    End Property

End Class
