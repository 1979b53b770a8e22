Namespace vellaLix.Data

    ''' <summary>A token of reminder templates ([ClientFullName], ...) and the field it is filled from.</summary>
    Public Class TemplateVariables
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property TemplateVariableGUID As Guid
        Public Property TemplateVariable As String
        Public Property DatabaseField As String
    End Class

End Namespace
