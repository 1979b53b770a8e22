' Stand-in for MessageMedia.Api (the client of MessageMedia's SOAP SMS web service, which no machine here reaches):
' messages are accepted into a local in-process store, whose delivery reports CheckReports hands out until
' ConfirmReports confirms them. Our own plain code.

Namespace MessageMedia.Api

    Public Enum DeliveryStatusType
        waiting
        delivered
        failed
    End Enum

    Public Class MessageErrorType
        Public Property code As Integer
        Public Property content As String
    End Class

    Public Class SendMessagesResultType
        ''' <summary>Nothing when every message was accepted.</summary>
        Public Property errors As MessageErrorType()
    End Class

    Public Class ReportType
        Public Property receiptId As UInteger
        Public Property status As DeliveryStatusType
        Public Property uid As UInteger
    End Class

    Public Class CheckReportsResultType
        Public Property reports As ReportType()
    End Class

    Public Class SubmitConfirmResultType
    End Class

    ''' <summary>A message held by the stand-in service, with its delivery report.</summary>
    Public Class StoredMessage
        Private _status As DeliveryStatusType

        Public Property UserId As String
        Public Property FromNumber As String
        Public Property ToNumber As String
        Public Property Content As String
        ''' <summary>The sender's message id (the report's uid).</summary>
        Public Property MessageId As UInteger
        ''' <summary>The receipt id of the current delivery report.</summary>
        Public Property ReceiptId As UInteger
        ''' <summary>True once ConfirmReports confirmed the current report; CheckReports then leaves it out.</summary>
        Public Property Confirmed As Boolean

        ''' <summary>The delivery status (waiting at first). Setting it issues a new, unconfirmed report.</summary>
        Public Property Status As DeliveryStatusType
            Get
                Return _status
            End Get
            Set(value As DeliveryStatusType)
                _status = value
                Confirmed = False
                ReceiptId = MessageMediaSoapClient.NextReceiptId()
            End Set
        End Property
    End Class

    Public Class MessageMediaSoapClient
        Private Shared _lastReceiptId As UInteger
        Private ReadOnly _userId As String
        Private ReadOnly _password As String

        ''' <summary>Every message accepted in this process, by any account.</summary>
        Public Shared ReadOnly Property Messages As New List(Of StoredMessage)

        Public Sub New(userId As String, password As String)
            _userId = userId
            _password = password
        End Sub

        Friend Shared Function NextReceiptId() As UInteger
            _lastReceiptId += 1UI
            Return _lastReceiptId
        End Function

        Public Function SendMessage(fromNumber As String, toNumber As String, content As String, messageId As UInteger) As SendMessagesResultType
            If String.IsNullOrEmpty(_userId) OrElse String.IsNullOrEmpty(_password) Then
                Return New SendMessagesResultType With {.errors = {New MessageErrorType With {.code = 401, .content = "Invalid user id or password"}}}
            End If
            SyncLock Messages
                Messages.Add(New StoredMessage With {.UserId = _userId, .FromNumber = fromNumber, .ToNumber = toNumber, .Content = content,
                                                     .MessageId = messageId, .Status = DeliveryStatusType.waiting})
            End SyncLock
            Return New SendMessagesResultType()
        End Function

        ''' <summary>The unconfirmed reports of this account's messages, at most maximumReports.</summary>
        Public Function CheckReports(maximumReports As Integer) As CheckReportsResultType
            SyncLock Messages
                Return New CheckReportsResultType With {.reports = Messages.Where(Function(m) m.UserId = _userId AndAlso Not m.Confirmed).Take(maximumReports).
                    Select(Function(m) New ReportType With {.receiptId = m.ReceiptId, .status = m.Status, .uid = m.MessageId}).ToArray()}
            End SyncLock
        End Function

        Public Function ConfirmReports(receiptIds As List(Of UInteger)) As SubmitConfirmResultType
            SyncLock Messages
                For Each m In Messages.Where(Function(x) x.UserId = _userId AndAlso receiptIds.Contains(x.ReceiptId))
                    m.Confirmed = True
                Next
            End SyncLock
            Return New SubmitConfirmResultType()
        End Function
    End Class

End Namespace
