' Exposes a readable and writable collection of Data.SnippetCategory records.
Imports DevExpress.Xpo

Public Interface ISnippetCategory

    Property SnippetCategoryList() As XPCollection(Of Data.SnippetCategory)
End Interface
