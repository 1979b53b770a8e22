' Talks to an SMS gateway through HTTP GET requests: sending a message, reading the account's
' credit balance, checking a message's delivery status and fetching replies. Credentials come from
' the ISMS passed to the constructor and are added, URL-encoded, to the query strings. Every
' request goes through RequestForResponse, which can redirect to a host taken from the registry
' and reads only the first response line. It also pulls the value out of credit and OK replies,
' and turns any failure into an empty string. SendMsg normalises the phone number and tags each
' send with a fresh GUID kept in UserInfo.
Imports System.Net
Imports System.IO
Imports MPLicense

Public Class SMSInfoSMSGlobal
    Implements ISMSInfo

    Const strBaseHTTPString As String = "https://api.smsglobal.com/http-api.php?{0}"
    Const strBaseCreditString As String = "https://api.smsglobal.com/credit-api.php?{0}"
    Const strGetCredit As String = "user={0}&password={1}&country={2}"
    Const strQueryResult As String = "https://api.smsglobal.com/dlrstatus.php?user={0}&pass={1}&msgid={2}"
    Const strQuerySMSReplies As String = "https://sms.clinicmessaging.example/default.aspx?chkreply=1&username={0}"

    'action=sendsms&maxsplit=4&user={USERNAME}&password={PASSWORD}&userfield={USERFIELD}&to={TO}&text={TEXT}&from={SENDER}
    Const strSend_ReplyToSenderID As String = "action=sendsms&maxsplit=4&user={0}&password={1}&userfield={2}&to={3}&text={4}&from={5}"
    Const strSend_ReplyToMP As String = "action=sendsms&maxsplit=4&user={0}&password={1}&userfield={2}&to={3}&text={4}&from={5}&api=1"

    ''' <summary>
    ''' Copies the credentials from the ISMS. Because the parameterless constructor is Private,
    ''' outside code can only create this class with an ISMS.
    ''' </summary>
    Public Sub New(ByVal SMS As ISMS)
        _Password = SMS.Password
        _Username = SMS.Username
    End Sub

    Private Sub New()

    End Sub

    Private Function RequestForResponse(ByVal url As Uri) As String
        Dim rtrnStr As String
        ' When the SMSGlobalAddress registry value is set, the scheme, host and port come from it,
        ' while the path and query of url are kept.
        If Config.GetRegistryValue("SMSGlobalAddress") <> "" Then url = New Uri(New Uri(Config.GetRegistryValue("SMSGlobalAddress")), url.PathAndQuery)

        Dim request As WebRequest = WebRequest.Create(url)
        Try
            Dim response As WebResponse = request.GetResponse
            request = Nothing
            Dim reader As IO.StreamReader = New IO.StreamReader(response.GetResponseStream)
            ' Only the first line of the body is read; later lines are ignored.
            rtrnStr = reader.ReadLine
            response.Close()

            ' For a credit reply, the text from two characters after the first ':' up to the first
            ' ';' is kept. With 'CREDITS:42;', iStartPos is 9 and iPos is 11, so Mid returns '42'.
            If rtrnStr.Contains("CREDITS") Then
                Dim iPos As Integer = rtrnStr.IndexOf(";") + 1
                Dim iStartPos As Integer = rtrnStr.IndexOf(":") + 2
                rtrnStr = Mid(rtrnStr, iStartPos, iPos - iStartPos)
            End If
            ' For an OK reply, the last space-separated token is split on ':' and its last part is
            ' kept, so 'OK: 0; ID: X MsgID:123' becomes '123'.
            If rtrnStr.StartsWith("OK:") Then
                Dim arry1 As String() = rtrnStr.Split(" "c)
                Dim arry2 As String() = arry1(arry1.Length - 1).Split(":"c)
                rtrnStr = arry2(arry2.Length - 1)
            End If

            Return rtrnStr
        Catch ex As Exception
            TryCast(ex, WebException)?.Response?.Close()   ' an error status leaves its response open
            request = Nothing
            ' Any failure, including an error status or an empty body, gives an empty string
            ' instead of an exception.
            Return String.Empty
        End Try

    End Function


    ''' <summary>
    ''' QueryBalance returns a string, so the comparison converts it to a number. An empty or
    ''' non-numeric reply throws and is reported as False, and a balance of 0 is also False.
    ''' </summary>
    Public Function SufficientBalance() As Boolean Implements ISMSInfo.SufficientBalance
        Try
            If QueryBalance() > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Function QueryBalance() As String Implements ISMSInfo.QueryBalance
        Dim strUserName As String = _Username
        Dim strPassword As String = _Password
        Dim strCountry As String = Config.GetCountry
        ' The user name and password are URL-encoded, while the country value from Config is
        ' inserted as it is.
        Dim strHttp As String = String.Format(strGetCredit, WebUtility.UrlEncode(strUserName), WebUtility.UrlEncode(strPassword), strCountry)
        Dim UrlBalance As New Uri(String.Format(strBaseCreditString, strHttp))
        Return RequestForResponse(UrlBalance)

    End Function

    Public Function QueryMsgResult(ByVal sMSMsgID As String) As String Implements ISMSInfo.QueryMsgResult
        Dim strUserName As String = _Username
        Dim strPassword As String = _Password
        Dim strHttp As String = String.Format(strQueryResult, WebUtility.UrlEncode(strUserName), WebUtility.UrlEncode(strPassword), sMSMsgID)
        Dim uRLMsgResult As New Uri(strHttp)
        ' The raw status text is mapped to a three-digit code by GetReturnCode.
        Dim sMSMsgReturnCode As String = RequestForResponse(uRLMsgResult)
        sMSMsgReturnCode = GetReturnCode(sMSMsgReturnCode)
        Return sMSMsgReturnCode
    End Function

    Public Function QuerySMSReplies() As String Implements ISMSInfo.QuerySMSReplies
        ' Only the user name is sent to the reply endpoint; no password is included.
        Dim strHttp As String = String.Format(strQuerySMSReplies, WebUtility.UrlEncode(_Username))
        Dim uRLSMSReplies As New Uri(strHttp)
        Dim sMSReplies As String = RequestForResponse(uRLSMSReplies)


        Return sMSReplies
    End Function


    ''' <summary>
    ''' The match ignores case, so 'delivrd' gives '004'. Anything unlisted, including the empty
    ''' string from a failed request, gives '000'.
    ''' </summary>
    Private Function GetReturnCode(ByVal rslt As String) As String

        'Return "val", OK, Delivered, Accepted, Expired/Undeliverable for DB
        Select Case rslt.ToUpper
            Case "DELIVRD"
                Return "004"
            Case "ACCEPTD"
                Return "003"
            Case "EXPIRED"
                Return "010"
            Case "UNDELIV"
                Return "007"
            Case "SENT"
                Return "002"
            Case Else
                Return "000"

        End Select

    End Function

    ''' <summary>
    ''' Returns the message id from the gateway, or 'ERR' when the request fails or yields nothing.
    ''' When the Email reply option is chosen, it returns an empty string without making any
    ''' request.
    ''' </summary>
    Public Function SendMsg(ByVal message As String, ByVal mobileNumber As String, ByVal fromNumber As String, Optional ByVal replyOption As Integer = -1) As String Implements ISMSInfo.SendMsg
        Dim strHttp As Uri = Nothing


        ' A new GUID on every call replaces any UserInfo set beforehand. It is sent to the gateway
        ' as the userfield and stays readable through UserInfo afterwards.
        _UserInfo = Guid.NewGuid.ToString
        Dim sMSMsgID As String

        ' A leading "+" is dropped and up to two leading zeros are removed, then the country code is
        ' added if missing. With code "44", "0412 345 678" becomes "44412345678" once the spaces
        ' are removed below.
        mobileNumber = Replace(mobileNumber, "+", "")
        If mobileNumber.StartsWith("0") = True Then
            mobileNumber = Mid(mobileNumber, 2)
        End If

        If mobileNumber.StartsWith("0") = True Then
            mobileNumber = Mid(mobileNumber, 2)
        End If

        Dim strCountryCode As String = Config.getDBOptionValue("CountryCode", "")
        If mobileNumber.StartsWith(strCountryCode) = False Then
            mobileNumber = strCountryCode & mobileNumber

        End If


        mobileNumber = Replace(mobileNumber, " ", "")
        mobileNumber = Replace(mobileNumber, "*", "")
        mobileNumber = Replace(mobileNumber, "-", "")

        Dim userName As String = String.Format("{0}|{1}", _Username, _UserInfo)

        ' The message body is escaped with Uri.EscapeDataString, while the phone number, after the
        ' removals above, is inserted unescaped.
        Dim msgToSend As String = Uri.EscapeDataString(message)

        Select Case replyOption
            ' Option 3 uses the api=1 variant and sends 'username|GUID' as the userfield, while
            ' the default case sends the bare GUID.
            Case 3
                strHttp = New Uri(String.Format(strBaseHTTPString, String.Format(strSend_ReplyToMP, WebUtility.UrlEncode(_Username), WebUtility.UrlEncode(_Password), WebUtility.UrlEncode(userName), mobileNumber, msgToSend, WebUtility.UrlEncode(fromNumber))))
            Case SMS.ReplyOptionType.Email

            Case Else
                strHttp = New Uri(String.Format(strBaseHTTPString, String.Format(strSend_ReplyToSenderID, WebUtility.UrlEncode(_Username), WebUtility.UrlEncode(_Password), _UserInfo, mobileNumber, msgToSend, WebUtility.UrlEncode(fromNumber))))
        End Select
        If IsNothing(strHttp) Then Return ""
        sMSMsgID = RequestForResponse(strHttp)

        Return If(sMSMsgID = "", "ERR", sMSMsgID)

    End Function

    Private _UserInfo As String = ""

    Public Property UserInfo() As String Implements ISMSInfo.UserInfo
        Get
            Return _UserInfo
        End Get
        Set(ByVal value As String)
            _UserInfo = value
        End Set
    End Property
    Private _MessageMediaId As Integer = 0

    Public Property MessageMediaId() As Integer Implements ISMSInfo.MessageMediaId
        Get
            Return _MessageMediaId
        End Get
        Set(ByVal value As Integer)
            _MessageMediaId = value
        End Set
    End Property
    Private _smsFROM As String

    Public Property smsFROM() As String Implements ISMSInfo.smsFROM
        Get
            Return _smsFROM
        End Get
        Set(ByVal value As String)
            _smsFROM = value
        End Set
    End Property
    Private _Username As String

    Public Property Username() As String Implements ISMSInfo.Username
        Get
            Return _Username
        End Get
        Set(ByVal value As String)
            _Username = value
        End Set
    End Property
    Private _APIID As String

    Public Property APIID() As String Implements ISMSInfo.APIID
        Get
            Return _APIID
        End Get
        Set(ByVal value As String)
            _APIID = value
        End Set
    End Property
    Private _Password As String

    Public Property Password() As String Implements ISMSInfo.Password
        Get
            Return _Password
        End Get
        Set(ByVal value As String)
            _Password = value
        End Set
    End Property

End Class
