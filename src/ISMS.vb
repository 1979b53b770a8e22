''' <summary>
''' SMS contract: it exchanges message and account fields, checks balance and connectivity, looks up
''' a client's mobile, sends a message, records contact history and fetches a message result.
''' </summary>
Public Interface ISMS

    Property ClientGUID() As Guid
    Property MessageBody() As String
    Property Username() As String
    Property Password() As String
    Property APIID() As String
    Property MessageID() As String
    Property Sendername() As String
    Function GetSMSBalance() As String
    ''' <summary>
    ''' Takes the same client, appointment and test flag as SendMessage plus the mobile number, so a
    ''' sent message can be logged against them.
    ''' </summary>
    Sub AddToContactHistory(ByVal ClientGUID As Guid, ByVal AppointmentGUID As Guid, ByVal MobileNo As String, ByVal TestMessage As Boolean)
    Function GetMobilePhone(ByVal _ClientGUID As Guid) As String
    Function CheckInternet() As Boolean
    ''' <summary>
    ''' Returns a String; TestMessage defaults to False and ReplyOption to -1 when omitted, the same
    ''' -1 default ISMSInfo.SendMsg uses.
    ''' </summary>
    Function SendMessage(ByVal Message As String, ByVal MobileNumber As String, ByVal HeaderFrom As String, ByVal ClientGUID As Guid, ByVal AppointmentGUID As Guid, Optional ByVal TestMessage As Boolean = False, Optional ByVal ReplyOption As Integer = -1) As String
    ''' <summary>
    ''' Returns a Data.SMSResultCode record, whereas ISMSInfo.QueryMsgResult returns a plain String
    ''' for a message ID.
    ''' </summary>
    Function GetMsgResult(ByVal SMSMsgID As String) As Data.SMSResultCode
End Interface
