''' <summary>
''' Exposes one collection of Data.UserVisibleClientList entries that callers can both read and
''' replace.
''' </summary>
Public Interface IClientSelect
    Property ClientList() As ICollection(Of Data.UserVisibleClientList)

End Interface
