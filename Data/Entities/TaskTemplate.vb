Namespace vellaLix.Data

    ''' <summary>
    ''' A named template; Task.TaskTemplate holds its key as a bare Guid.
    ''' </summary>
    Public Class TaskTemplate
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property TaskTemplateGUID As Guid
        Public Property Name As String
    End Class

End Namespace
