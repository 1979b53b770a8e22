' Holds editable snippets and takes snippet categories write-only.
Imports DevExpress.Xpo
Public Interface ISnippets

    Property SnippetsList() As XPCollection(Of Data.Snippets)
    WriteOnly Property SnippetCategoryList() As XPCollection(Of Data.SnippetCategory)
End Interface
