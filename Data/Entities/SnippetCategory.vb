Namespace vellaLix.Data

    ''' <summary>
    ''' A category that groups Snippets rows; each of those rows references one category.
    ''' </summary>
    Public Class SnippetCategory
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property SnippetCategoryGUID As Guid
        Public Property SnippetCategoryDescription As String
    End Class

End Namespace
