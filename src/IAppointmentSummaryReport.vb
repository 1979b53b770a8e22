' Report view taking a write-only appointment DataTable between start and end dates.
Imports vellaLix

Public Interface IAppointmentSummaryReport
    Inherits IReport

    WriteOnly Property AppointmentList() As DataTable


    Property StartDate() As DateTime
    Property EndDate() As DateTime
End Interface
