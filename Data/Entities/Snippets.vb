Namespace vellaLix.Data

    ''' <summary>
    ''' A reusable text snippet in plain and rich form, filed under one category.
    ''' </summary>
    Public Class Snippets
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property SnippetGUID As Guid
        ''' <summary>
        ''' There is no Persistent attribute, so the category key sits in a column named
        ''' SnippetCategory.
        ''' </summary>
        Public Property SnippetCategory As SnippetCategory
        Public Property SnippetDescription As String
        ''' <summary>
        ''' Unlimited size avoids XPO's default string length for both text forms.
        ''' </summary>
        <Size(SizeAttribute.Unlimited)> Public Property SnippetText As String
        <Size(SizeAttribute.Unlimited)> Public Property SnippetRichText As String

        Public Shared ReadOnly Property Fields As New FieldsClass()

        Public Shadows Class FieldsClass
            Inherits PersistentBase.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            ''' <summary>
            ''' Lets lists filter snippets by category.
            ''' </summary>
            Public ReadOnly Property SnippetCategory As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("SnippetCategory"))
                End Get
            End Property
        End Class
    End Class

End Namespace
