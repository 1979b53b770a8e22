Option Strict Off
Option Explicit On

Imports System.Net
Imports System.Text
Imports System.Xml
Imports MPLicense


''' <summary>
''' Talks to the SMS gateway over HTTP. The public constructor takes only the username and password
''' from the ISMS settings.
''' </summary>
Public Class SMSInfoSMSCentral
	Implements ISMSInfo

	' SMSCentral.com.au
	Const strBaseHTTPString As String = "https://my.smscentral.com.au/api/v3.2?{0}"
	Const strGetCredit As String = "USERNAME={0}&PASSWORD={1}&ACTION=balance"
	Const strQueryResult As String = "https://my.smscentral.com.au/api/v3.2/checkstatus?USERNAME={0}&PASSWORD={1}&REFERENCE={2}"
	Const strQuerySMSReplies As String = "https://sms.replyhub.example/default.aspx?chkreply=1&username={0}"

	''' <summary>
	''' REFERENCE is sent as "username|id". QueryMsgResult rebuilds the same pair to look up a
	''' message.
	''' </summary>
	Const strSend As String = "USERNAME={0}&PASSWORD={1}&ACTION=send&REFERENCE={2}&RECIPIENT={3}&MESSAGE_TEXT={4}&ORIGINATOR={5}"
    Const strSet_ReplyCollected As String = "https://sms.replyhub.example/default.aspx?replyId={0}&username={1}"
    Dim _APIID As String
	Dim _Password As String
	Dim _smsFROM As String
	Dim _UserInfo As String
    Dim _MessageMediaId As Integer = 0
    Dim _Username As String

    Public Sub New(SMS As ISMS)
        _Password = SMS.Password
        _Username = SMS.Username
    End Sub

    Private Sub New()

    End Sub

	Public Property APIID As String Implements ISMSInfo.APIID
		Get
			Return _APIID
		End Get
		Set(ByVal Value As String)
			_APIID = Value
		End Set
	End Property

	Public Property Password As String Implements ISMSInfo.Password
		Get
			Return _Password
		End Get
		Set(ByVal Value As String)
			_Password = Value
		End Set
	End Property

	Public Function QueryBalance() As String Implements ISMSInfo.QueryBalance
		Dim HTTPString As Uri = New Uri(String.Format(strBaseHTTPString, String.Format(strGetCredit, WebUtility.UrlEncode(_Username), WebUtility.UrlEncode(_Password))))

		Dim rslt As String = RequestForResponse(HTTPString)
		Dim doc As New XmlDocument
		doc.LoadXml(rslt)

		' The raw text is checked before an element is read. A response with neither word comes
		' back unchanged. LoadXml throws if the body is not XML.
		If rslt.Contains("balance") Then
			rslt = doc.GetElementsByTagName("balance")(0).InnerText
		ElseIf rslt.Contains("error") Then
			rslt = doc.GetElementsByTagName("errormessage")(0).InnerText
		End If
		Return rslt

	End Function

	Public Function QueryMsgResult(ByVal sMSMsgID As String) As String Implements ISMSInfo.QueryMsgResult
		' sMSMsgID must be the id that SendMsg returned, so the reference matches the one sent.
		Dim HTTPString As Uri = New Uri(String.Format(strQueryResult, WebUtility.UrlEncode(_Username), WebUtility.UrlEncode(_Password), WebUtility.UrlEncode(String.Format("{0}|{1}", _Username, sMSMsgID))))

		Dim rslt As String = RequestForResponse(httpstring)
		rslt = GetReturnCode(rslt)
		Return rslt
	End Function

    Public Function QuerySMSReplies() As String Implements ISMSInfo.QuerySMSReplies
        Return RequestForResponseMP(New Uri(String.Format(strQuerySMSReplies, WebUtility.UrlEncode(_Username))))
    End Function

	Public Function SendMsg(ByVal message As String, ByVal mobileNumber As String, ByVal fromNumber As String, Optional replyOption As Integer = -1) As String Implements ISMSInfo.SendMsg

		' A new GUID is made for each send. It is kept in UserInfo and returned on success so the
		' delivery status can be queried later.
		_UserInfo = Guid.NewGuid.ToString
		Dim HTTPString As Uri
		Dim strReply As String = String.Format("{0}|{1}", _Username, _UserInfo)
        Dim originator As String
		Dim encodedVal As String = System.Uri.EscapeDataString(message)

		' -1 sends from fromNumber; any other value uses the gateway's "shared" originator.
		If replyOption = -1 Then    'Not Rotate Number
			originator = fromNumber
		Else
			'Rotate Number
			originator = "shared"
		End If

        ' A number in international form, e.g. "+61 400 111 222", already holds its country code.
        mobileNumber = Replace(mobileNumber, "+", "")
        'Test if we have a prefix 0 on the mobile number
        If mobileNumber.StartsWith("0") Then 'Chop the first zero of the mobile number
            mobileNumber = Mid(mobileNumber, 2)
        End If
        'Test if we are sending <= or >= to the Country Code
        Dim COuntryCode As String = Config.getDBOptionValue("CountryCode", "")
        ' The country code is added before spaces are stripped. Example, with CountryCode "44":
        ' "07700 900123" becomes "7700 900123", then "447700 900123", then "447700900123". An
        ' empty CountryCode adds nothing, because StartsWith("") is True.
        If Not mobileNumber.StartsWith(COuntryCode) Then
            mobileNumber = COuntryCode & mobileNumber
        End If
        mobileNumber = Replace(mobileNumber, " ", "")
        mobileNumber = Replace(mobileNumber, "*", "")

        ' Every value is URL-encoded, so "&", "#" and "+" reach the gateway as typed.
        HTTPString = New Uri(String.Format(strBaseHTTPString, String.Format(strSend, WebUtility.UrlEncode(Me.Username), WebUtility.UrlEncode(Me.Password), WebUtility.UrlEncode(strReply), WebUtility.UrlEncode(mobileNumber), encodedVal, WebUtility.UrlEncode(originator))))

        If IsNothing(HTTPString) Then
            Return ""
        End If

        Dim rslt As String = RequestForResponse(HTTPString)

        ' Success only when the whole body is exactly "0". Anything else gets the prefix "ERR ",
        ' so callers can tell it apart from a returned id.
        If rslt.Equals("0") Then
            Return _UserInfo
        Else
            Return "ERR " & rslt
        End If

    End Function

	Public Property smsFROM As String Implements ISMSInfo.smsFROM
		Get
			Return _smsFROM
		End Get
		Set(ByVal Value As String)
			_smsFROM = Value
		End Set
	End Property
	''' <summary>
	''' Any failure to fetch, parse or convert the balance counts as insufficient. That includes an
	''' error message returned by QueryBalance.
	''' </summary>
	Public Function SufficientBalance() As Boolean Implements ISMSInfo.SufficientBalance
		Try

			If CDbl(QueryBalance) > 0 Then
				Return True
			Else
				Return False
			End If
		Catch
			Return False
		End Try
	End Function

	Public Property UserInfo As String Implements ISMSInfo.UserInfo
		Get
			Return _UserInfo
		End Get
		Set(ByVal Value As String)
			_UserInfo = Value
		End Set
	End Property

	Public Property MessageMediaId As Integer Implements ISMSInfo.MessageMediaId
		Get
			Return _MessageMediaId
		End Get
		Set(value As Integer)
			_MessageMediaId = value
		End Set
	End Property

    Public Property Username As String Implements ISMSInfo.Username
        Get
            Return _Username
        End Get
        Set(value As String)
            _Username = value
        End Set
    End Property

    Private Function RequestForResponse(ByVal url As Uri) As String

		Dim request As HttpWebRequest
		If Config.GetRegistryValue("SMSCentralAddress") <> "" Then url = New Uri(New Uri(Config.GetRegistryValue("SMSCentralAddress")), url.PathAndQuery)
		request = HttpWebRequest.Create(url)
		request.Method = "POST"

		Try
			Using response As HttpWebResponse = request.GetResponse()  ' Using disposes of the WebResponse here
				Using sr As New System.IO.StreamReader(response.GetResponseStream())
					Dim str As String ' This will contain the result from the server
					str = sr.ReadToEnd()
					Return str
				End Using
			End Using
		Catch exp As WebException
			' On a WebException the gateway's error body is returned as the result, in place of
			' the exception. With no response (e.g. a refused connection) the exception stands.
			If exp.Response Is Nothing Then Throw
			Using resp As System.IO.Stream = exp.Response.GetResponseStream()
				Return New System.IO.StreamReader(resp).ReadToEnd()
			End Using
		End Try

	End Function


    ''' <summary>
    ''' Used only for the reply service. Any exception yields an empty string.
    ''' </summary>
    Private Shared Function RequestForResponseMP(ByVal url As Uri) As String
        If Config.GetRegistryValue("SMSCentralAddress") <> "" Then url = New Uri(New Uri(Config.GetRegistryValue("SMSCentralAddress")), url.PathAndQuery)
        Dim request As WebRequest = WebRequest.Create(url)

        Try
            ' Get the response.  
            Dim response As WebResponse = request.GetResponse
            request = Nothing
            ' Get the stream containing content returned by the server.  
            Dim dataStream As System.IO.Stream = response.GetResponseStream()

            Dim msg As String = New System.IO.StreamReader(dataStream, System.Text.Encoding.UTF8).ReadToEnd
            response.Close()
            If msg.Contains("CREDITS") Then
                'OK: CREDITS: 05/06/2013: 69986 SMSs LEFT
                Dim i As Integer = msg.LastIndexOf(":")
                i = i + 2
                msg = Mid(msg, i, Len(msg) - i)
            End If

            'OK: MSGID: 1234 CREDITS: 1192 SMS 1
            'OK: MSGID: 1255 CREDITS: 53817 SMSs 2
            'OK: MSGID: 2744 CREDITS: 999969 SMSs 1
            'OK: MSGID: 2779 CREDITS: 999916 SMSs 1

            If msg.StartsWith("OK:") Then
                ' Keeps the last space-separated token, then its part after the last colon. For
                ' "OK: MSGID: 1234 CREDITS: 1192 SMS 1" the result is "1".
                Dim arrayStr() As String = msg.Split(" ")
                Dim index As Integer = arrayStr.Length - 1
                Dim ext() As String = arrayStr(index).Split(":")
                Dim i As Integer = ext.Length - 1
                msg = ext(i)
            End If
            Return msg
        Catch e As Exception
            TryCast(e, WebException)?.Response?.Close()   ' an error status leaves its response open
            request = Nothing
            Return String.Empty
        End Try


    End Function

	''' <summary>
	''' Maps gateway status words to numeric codes. With several status elements the last one wins.
	''' Unknown words give "0", and no status element gives "".
	''' </summary>
	Private Function GetReturnCode(ByVal rslt As String) As String
		Dim Doc As XmlDocument = New XmlDocument
		Doc.LoadXml(rslt)
		Dim nodeList = Doc.GetElementsByTagName("status")
		Dim rtnCode As String = ""

		For Each s As XmlNode In nodeList    'For the time being return the code 003 or 004 when acknowldged by Provider
			Select Case s.InnerText.ToUpper
				Case "DELIVRD"
					rtnCode = "004"
				Case "ACCEPTD"
					rtnCode = "003"
				Case "EXPIRED"
					rtnCode = "010"
				Case "UNDELIV"
					rtnCode = "007"
				Case "ENROUTE"  'On the way
                    rtnCode = "002"
                Case Else
                    rtnCode = "0"
            End Select
		Next
		Return rtnCode

	End Function

End Class
