Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>What the e-mail tests share: a local SMTP sink and the settings that point at it.</summary>
Friend Module MailSink

    ''' <summary>A one-message SMTP sink on 127.0.0.1: answers a client's commands and keeps every line it receives.</summary>
    Function SmtpSink(port As Integer) As Threading.Tasks.Task(Of String)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Return Threading.Tasks.Task.Run(
            Function()
                Using client = listener.AcceptTcpClient(), stream = client.GetStream(), reader As New StreamReader(stream), writer As New StreamWriter(stream) With {.AutoFlush = True, .NewLine = vbCrLf}
                    listener.Stop()
                    writer.WriteLine("220 sink")
                    Dim lines As New List(Of String)
                    Do
                        Dim line = reader.ReadLine()
                        If line Is Nothing OrElse line.StartsWith("QUIT") Then Return String.Join(vbLf, lines)
                        lines.Add(line)
                        If line.StartsWith("DATA") Then
                            writer.WriteLine("354 go on")
                            Do
                                line = reader.ReadLine()
                                lines.Add(line)
                            Loop Until line = "."
                        End If
                        writer.WriteLine("250 ok")
                    Loop
                End Using
            End Function)
    End Function

    ''' <summary>Mail settings that send to the sink on this machine.</summary>
    Function Settings(port As Integer) As MPSettings
        Return New MPSettings With {.SMTPServer = "127.0.0.1", .SMTPPort = port, .SMTPUseSSL = False, .SMTPUsername = "", .SMTPTimeout = 10,
                                    .UserEmailAddress = "desk@clinic.example", .PracticeName = "Lee Clinic", .DefaultDateFormat = "dd/MM/yyyy"}
    End Function

End Module
