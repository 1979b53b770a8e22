' Exchanges an API key and list ID and accepts log messages through LogMC.
Imports DevExpress.Xpo
Public Interface IOptions_MailChimp

    Property APIKey() As String
    Property ListID() As String
    Sub LogMC(ByVal message As String)
End Interface
