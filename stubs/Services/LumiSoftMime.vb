' Stand-in for LumiSoft.Net.Mime (LumiSoft's MIME parser, which no package registry serves): the members src/
' calls, reading and writing the message through MimeKit. Our own plain code.

Namespace LumiSoft.Net.Mime

    ''' <summary>A parsed e-mail message.</summary>
    Public Class Mime
        Private ReadOnly _message As MimeKit.MimeMessage

        Private Sub New(message As MimeKit.MimeMessage)
            _message = message
        End Sub

        Public Shared Function Parse(data As Byte()) As Mime
            Using stream As New System.IO.MemoryStream(data)
                Return New Mime(MimeKit.MimeMessage.Load(stream))
            End Using
        End Function

        Public Shared Function ParseFromFile(fileName As String) As Mime
            Return New Mime(MimeKit.MimeMessage.Load(fileName))
        End Function

        ''' <summary>The message's top entity: its headers (subject, sender, date) and body.</summary>
        Public ReadOnly Property MainEntity As MimeEntity
            Get
                Return New MimeEntity(_message, _message.Body)
            End Get
        End Property

        ''' <summary>The entities sent as attachments.</summary>
        Public ReadOnly Property Attachments As MimeEntity()
            Get
                Return _message.Attachments.Select(Function(part) New MimeEntity(Nothing, part)).ToArray()
            End Get
        End Property

        ''' <summary>Writes the whole message to the file.</summary>
        Public Sub ToFile(fileName As String)
            _message.WriteTo(fileName)
        End Sub
    End Class

    ''' <summary>One entity of a message. Subject, From and Date are those of the message for the main entity.</summary>
    Public Class MimeEntity
        Private ReadOnly _message As MimeKit.MimeMessage
        Private ReadOnly _entity As MimeKit.MimeEntity

        Friend Sub New(message As MimeKit.MimeMessage, entity As MimeKit.MimeEntity)
            _message = message
            _entity = entity
        End Sub

        ''' <summary>Nothing when there is no subject.</summary>
        Public ReadOnly Property Subject As String
            Get
                Return _message?.Subject
            End Get
        End Property

        Public ReadOnly Property From As AddressList
            Get
                Return New AddressList(If(_message?.From, New MimeKit.InternetAddressList()))
            End Get
        End Property

        ''' <summary>The Date header in local time; Date.MinValue when there is none.</summary>
        Public ReadOnly Property [Date] As Date
            Get
                If _message Is Nothing OrElse Not _message.Headers.Contains(MimeKit.HeaderId.Date) Then Return Date.MinValue
                Return _message.Date.LocalDateTime
            End Get
        End Property

        ''' <summary>The file name of the Content-Disposition header; Nothing when there is none.</summary>
        Public ReadOnly Property ContentDisposition_FileName As String
            Get
                Return _entity?.ContentDisposition?.FileName
            End Get
        End Property
    End Class

    Public Class AddressList
        Private ReadOnly _addresses As MimeKit.InternetAddressList

        Friend Sub New(addresses As MimeKit.InternetAddressList)
            _addresses = addresses
        End Sub

        ''' <summary>The addresses as header text, e.g. "Ann Lee &lt;ann@example.com&gt;, bob@example.com".</summary>
        Public Function ToAddressListString() As String
            Return _addresses.ToString()
        End Function
    End Class

End Namespace
