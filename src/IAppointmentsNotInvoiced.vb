''' <summary>
''' Report view that only receives a collection of appointments-not-invoiced records to show.
''' </summary>
Public Interface IAppointmentsNotInvoiced
    WriteOnly Property AppointmentsNotInvoicedList() As ICollection(Of Data.AppointmentsNotInvoiced)
End Interface
