' Exposes the appointment and client Guids plus an XPDataView of that client's appointments.
Imports DevExpress.Xpo
Imports vellaLix.Data

Public Interface IAppointmentSelect

    Property AppointmentGUID() As Guid
    Property ClientGUID() As Guid
    Property ClientAppointmentList() As XPDataView

End Interface
