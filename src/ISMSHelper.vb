''' <summary>
''' SMS helper contract: it reports whether SMS details are entered and exchanges country, reply
''' option and provider, with username and password read-only.
''' </summary>
Public Interface ISMSHelper
    Function SMSDetailsEntered() As Boolean
    Property CountryID() As String
    ReadOnly Property SMSUsername() As String
    ReadOnly Property SMSPassword() As String
    Property ReplyOption() As Integer
    Property Provider() As ApplicationEnums.SMSProvider
End Interface
