' Exposes a read/write XPO collection of appointment status records.
Imports DevExpress.Xpo

Public Interface IAppointmentStatus

    Property AppointmentStatusList() As XPCollection(Of vellaLix.Data.AppointmentStatus)
End Interface
