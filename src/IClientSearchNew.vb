' Contract for a client search screen: it receives a result DataTable write-only, supplies the
' current user ID, runs a search, and opens a client's invoices or an appointment on a given date.
Imports DevExpress.Xpo
Public Interface IClientSearchNew

    WriteOnly Property ClientList() As DataTable
    Sub GoToAppointment(ByVal ClientGUID As Guid, ByVal AppointmentDate As Date, ByVal CreateInvoice As Boolean)
    Sub GoToInvoices(ByVal ClientGUID As Guid)
    ReadOnly Property UserID As Integer
    Sub SearchClient()

End Interface
