''' <summary>
''' Report view receiving a DataSet and exposing an integer filter value.
''' </summary>
Public Interface IClientReports
    Inherits IReport

    WriteOnly Property reportdata() As DataSet

    ReadOnly Property filtervalue() As Integer

End Interface
