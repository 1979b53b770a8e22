Imports System.Net.Mail
Imports System.Reflection
Imports System.IO

''' <summary>
''' Writes a MailMessage to a file in the form it would be sent, through reflection on nonpublic
''' System.Net.Mail members. It works only while those members keep the names and signatures used
''' here.
''' </summary>
Public Module MailMessageExt
    <System.Runtime.CompilerServices.Extension()> _
    Public Sub Save(ByVal Message As MailMessage, ByVal FileName As String)
        Dim netAssembly As Assembly = GetType(SmtpClient).Assembly
        Dim mailWriterType As Type = netAssembly.GetType("System.Net.Mail.MailWriter")

        ' FileMode.Create overwrites an existing file with this name.
        Using outputStream As New FileStream(FileName, FileMode.Create)
            Dim mailWriter As Object = mailWriterType.GetConstructor(BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, New Type() {GetType(Stream)}, Nothing).Invoke(New Object() {outputStream})

            GetType(MailMessage).GetMethod("Send", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Message, BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, New Object() {mailWriter, True, True}, Nothing)

            ' The writer is closed inside the Using block so it can finish writing before the file
            ' stream is disposed.
            mailWriter.GetType().GetMethod("Close", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(mailWriter, BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, New Object() {}, Nothing)
        End Using
    End Sub
End Module
