' Stand-in for Microsoft.Office.Interop.Outlook (automation of Outlook, a host program that isn't here): the
' Application, Explorer, Selection, MailItem, Attachments and Attachment members src/ calls. The one Outlook window
' is Application.CurrentExplorer; its Selection is empty unless a test fills it. AppointmentItem is in
' stubs/DevExpressUI/Outlook.vb. Our own plain code.

Namespace Microsoft.Office.Interop.Outlook

    Public Class Application
        ''' <summary>The stand-in's one Outlook window.</summary>
        Public Shared ReadOnly Property CurrentExplorer As New Explorer()

        Public ReadOnly Property ActiveExplorer As Explorer
            Get
                Return CurrentExplorer
            End Get
        End Property
    End Class

    Public Class ApplicationClass
        Inherits Application
    End Class

    Public Class Explorer
        ''' <summary>The selected items (MailItem objects); a test adds to or clears it.</summary>
        Public ReadOnly Property Selection As New Selection()
    End Class

    Public Class Selection
        Inherits List(Of Object)
    End Class

    Public Class MailItem
        Public Property Subject As String
        Public Property SenderName As String
        Public Property SenderEmailAddress As String
        Public Property SentOn As Date = Date.Now
        Public ReadOnly Property Attachments As New Attachments()

        ''' <summary>Writes the mail (sender, subject, sent date) as an RFC 822 message to the file.</summary>
        Public Sub SaveAs(path As String)
            Dim message As New MimeKit.MimeMessage()
            message.From.Add(New MimeKit.MailboxAddress(SenderName, SenderEmailAddress))
            message.Subject = Subject
            message.Date = SentOn
            message.Body = New MimeKit.TextPart("plain") With {.Text = ""}
            message.WriteTo(path)
        End Sub
    End Class

    ''' <summary>The attachments of a mail; Item counts from 1, as Outlook's does.</summary>
    Public Class Attachments
        Private ReadOnly _items As New List(Of Attachment)

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Object) As Attachment
            Get
                Return _items(CInt(index) - 1)
            End Get
        End Property

        ''' <summary>Attaches the file at source (a path).</summary>
        Public Function Add(source As Object) As Attachment
            Dim attached As New Attachment(System.IO.Path.GetFileName(CStr(source)))
            _items.Add(attached)
            Return attached
        End Function
    End Class

    Public Class Attachment
        Friend Sub New(fileName As String)
            Me.FileName = fileName
        End Sub

        Public ReadOnly Property FileName As String
    End Class

End Namespace
