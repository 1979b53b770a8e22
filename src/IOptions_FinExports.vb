''' <summary>
''' Exchanges an API key and two deposit account numbers, all as strings.
''' </summary>
Public Interface IOptions_FinExports

    Property XeroAPIKey() As String
    Property XeroDepositAccNo() As String
    Property MYOBDepositAccNo() As String
End Interface
