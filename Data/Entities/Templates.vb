Namespace vellaLix.Data

    Public Class Templates
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        ''' <summary>
        ''' Key(True) makes XPO generate TemplateID when the row is first saved, so a new template
        ''' leaves it unset.
        ''' </summary>
        <Key(True)> Public Property TemplateID As Integer
        Public Property ContactTypeID As Integer
        Public Property DefaultTemplate As Boolean
        Public Property MessageSubjectLine As String
        ''' <summary>
        ''' Unlimited size maps TemplateText to a column with no length limit.
        ''' </summary>
        <Size(SizeAttribute.Unlimited)> Public Property TemplateText As String
    End Class

End Namespace
