' Stand-in for the SMS gateways' HTTP services (SMSGlobal and SMSCentral, and the reply services they are paired
' with), which no machine here reaches: a small local HTTP server on 127.0.0.1 that answers the send, credit,
' delivery-status and reply requests of src/SMSInfoSMSGlobal.vb and src/SMSInfoSMSCentral.vb in the formats those
' files parse, and keeps every message it accepts. A run points the registry settings "SMSGlobalAddress" and
' "SMSCentralAddress" at Address. Our own plain code.
Imports System.Collections.Specialized
Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Web

Public Class SmsGatewayStandIn
    Implements IDisposable

    ''' <summary>One message the gateway accepted.</summary>
    Public Class Message
        ''' <summary>"SMSGlobal" or "SMSCentral".</summary>
        Public Property Provider As String
        Public Property Username As String
        Public Property [To] As String
        Public Property From As String
        Public Property Text As String
        ''' <summary>SMSGlobal's userfield, or SMSCentral's REFERENCE ("username|id").</summary>
        Public Property Reference As String
        ''' <summary>The id the delivery-status request asks with: SMSGlobal's SMSGlobalMsgID, or the id after "|" in SMSCentral's reference.</summary>
        Public Property MessageId As String
        ''' <summary>What the delivery-status request answers: ACCEPTD (at first), DELIVRD, EXPIRED, UNDELIV, SENT or ENROUTE. A test sets it.</summary>
        Public Property Status As String = "ACCEPTD"
        ''' <summary>The request's query string as sent.</summary>
        Public Property Query As String
    End Class

    Private ReadOnly _listener As TcpListener
    Private ReadOnly _replies As New Dictionary(Of String, Queue(Of String))(StringComparer.OrdinalIgnoreCase)
    Private _lastId As Long = 6764842339385000

    Public Sub New(port As Integer)
        Me.Port = port
        _listener = New TcpListener(IPAddress.Loopback, port)
    End Sub

    Public ReadOnly Property Port As Integer

    ''' <summary>The base address to put in the "SMSGlobalAddress" / "SMSCentralAddress" settings.</summary>
    Public ReadOnly Property Address As String
        Get
            Return $"http://127.0.0.1:{Port}"
        End Get
    End Property

    ''' <summary>The messages accepted, in order.</summary>
    Public ReadOnly Property Messages As New List(Of Message)

    ''' <summary>The account's credit; each accepted message uses one, and sends fail when none is left.</summary>
    Public Property Credits As Decimal = 100

    ''' <summary>When set, SMSGlobal's send requests are answered "500 Internal Server Error" and nothing is kept.</summary>
    Public Property FailSends As Boolean

    ''' <summary>When set, only this username with Password is accepted; otherwise any account is.</summary>
    Public Property Username As String
    Public Property Password As String

    ''' <summary>Queues a reply for the reply service to hand out, oldest first, to requests for this username.</summary>
    Public Sub QueueReply(username As String, reply As String)
        SyncLock _replies
            If Not _replies.ContainsKey(username) Then _replies(username) = New Queue(Of String)()
            _replies(username).Enqueue(reply)
        End SyncLock
    End Sub

    Public Sub Start()
        _listener.Start()
        ' Mono (unlike .NET Framework) keeps a connection busy until its response is closed: lift this address's
        ' limit of 2, so that a response left open does not hold up later requests.
        ServicePointManager.FindServicePoint(New Uri(Address)).ConnectionLimit = Integer.MaxValue
        Dim listenerThread As New Thread(AddressOf Listen) With {.IsBackground = True}
        listenerThread.Start()
    End Sub

    Public Sub [Stop]()
        _listener.Stop()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

    ''' <summary>
    ''' Answers one request per connection, then closes it. A plain TCP listener, because Mono's HttpListener refuses
    ''' the body-less POST (no Content-Length) that src/SMSInfoSMSCentral.vb sends. Request bodies are not read.
    ''' </summary>
    Private Sub Listen()
        Do
            Dim client As TcpClient
            Try
                client = _listener.AcceptTcpClient()
            Catch ex As Exception ' the listener was stopped
                Return
            End Try
            Using client
                Dim stream = client.GetStream()
                Dim head As New StringBuilder()
                Do
                    Dim b = stream.ReadByte()
                    If b < 0 Then Exit Do
                    head.Append(ChrW(b))
                Loop Until head.Length >= 4 AndAlso head.ToString(head.Length - 4, 4) = vbCrLf & vbCrLf
                Dim target As New Uri(New Uri(Address), head.ToString().Split(" "c)(1)) ' request line: METHOD target HTTP/1.1
                Dim body As Byte() = {}
                Dim failed = FailSends AndAlso target.AbsolutePath.ToLowerInvariant() = "/http-api.php"
                If Not failed Then
                    SyncLock _replies
                        body = Encoding.UTF8.GetBytes(Answer(target.AbsolutePath.ToLowerInvariant(), HttpUtility.ParseQueryString(target.Query), target.Query))
                    End SyncLock
                End If
                Dim header = Encoding.ASCII.GetBytes($"HTTP/1.1 {If(failed, "500 Internal Server Error", "200 OK")}{vbCrLf}Content-Type: text/plain; charset=utf-8{vbCrLf}Content-Length: {body.Length}{vbCrLf}Connection: close{vbCrLf}{vbCrLf}")
                stream.Write(header, 0, header.Length)
                stream.Write(body, 0, body.Length)
            End Using
        Loop
    End Sub

    Private Function Accepts(user As String, pass As String) As Boolean
        Return String.IsNullOrEmpty(Username) OrElse (user = Username AndAlso pass = Password)
    End Function

    Private Shared Function CentralError(text As String) As String
        Return $"<response><error><errormessage>{text}</errormessage></error></response>"
    End Function

    Private Function Answer(path As String, q As NameValueCollection, query As String) As String
        Select Case path
            Case "/http-api.php" ' SMSGlobal send
                If Not Accepts(q("user"), q("password")) Then Return "ERROR: 401 Invalid username or password"
                If Credits <= 0 Then Return "ERROR: 88 Not enough credits"
                _lastId += 1
                Messages.Add(New Message With {.Provider = "SMSGlobal", .Username = q("user"), .To = q("to"), .From = q("from"), .Text = q("text"),
                                               .Reference = q("userfield"), .MessageId = _lastId.ToString(), .Query = query})
                Credits -= 1
                Return $"OK: 0; Sent queued message ID: {_lastId:x} SMSGlobalMsgID:{_lastId}"
            Case "/credit-api.php" ' SMSGlobal credit
                If Not Accepts(q("user"), q("password")) Then Return "ERROR: 401 Invalid username or password"
                Return $"CREDITS:{Credits.ToString(CultureInfo.InvariantCulture)};COUNTRY:{q("country")}"
            Case "/dlrstatus.php" ' SMSGlobal delivery status
                Dim sent = Messages.FirstOrDefault(Function(m) m.Provider = "SMSGlobal" AndAlso m.MessageId = q("msgid"))
                If sent Is Nothing OrElse Not Accepts(q("user"), q("pass")) Then Return "ERROR: 402 Unknown message"
                Return sent.Status
            Case "/api/v3.2" ' SMSCentral send and balance
                If Not Accepts(q("USERNAME"), q("PASSWORD")) Then Return CentralError("Invalid username or password")
                Select Case UCase(q("ACTION"))
                    Case "BALANCE"
                        Return $"<response><balance>{Credits.ToString(CultureInfo.InvariantCulture)}</balance></response>"
                    Case "SEND"
                        If Credits <= 0 Then Return CentralError("Not enough credits")
                        Dim reference As String = If(q("REFERENCE"), "")
                        Messages.Add(New Message With {.Provider = "SMSCentral", .Username = q("USERNAME"), .To = q("RECIPIENT"), .From = q("ORIGINATOR"), .Text = q("MESSAGE_TEXT"),
                                                       .Reference = reference, .MessageId = reference.Substring(reference.IndexOf("|"c) + 1), .Query = query})
                        Credits -= 1
                        Return "0"
                End Select
            Case "/api/v3.2/checkstatus" ' SMSCentral delivery status
                Dim sent = Messages.FirstOrDefault(Function(m) m.Provider = "SMSCentral" AndAlso m.Reference = q("REFERENCE"))
                If sent Is Nothing OrElse Not Accepts(q("USERNAME"), q("PASSWORD")) Then Return CentralError("Unknown reference")
                Return $"<response><status>{sent.Status}</status></response>"
            Case "/default.aspx" ' the reply services
                Dim waiting As Queue(Of String) = Nothing
                If q("chkreply") = "1" AndAlso _replies.TryGetValue(If(q("username"), ""), waiting) AndAlso waiting.Count > 0 Then Return waiting.Dequeue()
                Return ""
        End Select
        Return "ERROR: unknown request"
    End Function

End Class
