' Client search view. It receives write-only invoice, client and appointment data and can navigate
' to a client or to an appointment.
Imports DevExpress.Xpo
Imports vellaLix.Data


Public Interface IClientSearch

    WriteOnly Property InvoiceList() As XPView

    WriteOnly Property ClientList() As ICollection(Of UserVisibleClientList)
    WriteOnly Property AppointmentList() As DataTable

    ''' <summary>
    ''' CreateInvoice tells the implementer whether to start an invoice when it opens the
    ''' appointment for that client and date.
    ''' </summary>
    Sub GoToAppointment(ByVal ClientGuid As Guid, ByVal AppointmentDate As Date, ByVal CreateInvoice As Boolean)
    Sub GoToClient(ByVal ClientGUID As Guid)

End Interface
