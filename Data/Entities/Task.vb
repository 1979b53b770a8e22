Namespace vellaLix.Data

    ''' <summary>
    ''' A client task that may have a due date and may be an incoming SMS reply; its template is
    ''' held as a bare Guid.
    ''' </summary>
    Public Class Task
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property TaskGUID As Guid
        <Association("Client-Task")> Public Property Client As Client
        ''' <summary>The TaskTemplate's key.</summary>
        Public Property TaskTemplate As Guid
        ''' <summary>
        ''' Nullable, so a task can have no due date.
        ''' </summary>
        Public Property DateDue As Date?
        Public Property Completed As Boolean
        Public Property IsSMSReply As Boolean
        ''' <summary>The Contacts row of an incoming SMS reply.</summary>
        Public Property ContactGUID As Guid
    End Class

End Namespace
