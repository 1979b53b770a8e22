Imports System.Net.Mail
Imports System.Reflection
Imports System.IO

''' <summary>
''' Writes a MailMessage to a file in the form it would be sent, through reflection on nonpublic
''' System.Net.Mail members. It works only while those members keep the names and signatures used
''' here. Where they are missing (Mono), the public pickup-directory delivery writes the file.
''' </summary>
Public Module MailMessageExt
    <System.Runtime.CompilerServices.Extension()> _
    Public Sub Save(ByVal Message As MailMessage, ByVal FileName As String)
        Dim netAssembly As Assembly = GetType(SmtpClient).Assembly
        Dim mailWriterType As Type = netAssembly.GetType("System.Net.Mail.MailWriter")
        If mailWriterType Is Nothing Then
            Dim pickup As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString)).FullName
            Call New SmtpClient With {.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory, .PickupDirectoryLocation = pickup}.Send(Message)
            File.Copy(Directory.GetFiles(pickup)(0), FileName, True)
            Directory.Delete(pickup, True)
            Return
        End If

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
