''' <summary>
''' SMS account contract: it exchanges credentials, sender and user info and a numeric ID, checks
''' balance, queries balance, results and replies, and sends messages.
''' </summary>
Public Interface ISMSInfo

    Property Username() As String
    Property APIID() As String
    Property Password() As String
    Property smsFROM() As String
    Property UserInfo() As String
    Property MessageMediaId() As Integer
    Function SufficientBalance() As Boolean
    Function QueryBalance() As String
    Function QueryMsgResult(ByVal sMSMsgID As String) As String
    Function QuerySMSReplies() As String
    ''' <summary>
    ''' The replyOption argument defaults to -1 when omitted, as in ISMS.SendMessage.
    ''' </summary>
    Function SendMsg(ByVal message As String, ByVal mobileNumber As String, ByVal fromNumber As String, Optional ByVal replyOption As Integer = -1) As String
End Interface
