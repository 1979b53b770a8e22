' Receives report rows as a DataSet, write-only, and supplies a filter value and filter type for
' callers to read.
Imports DevExpress.Xpo
Public Interface IClientStats

    WriteOnly Property reportdata() As System.Data.DataSet
    ReadOnly Property filtervalue() As Integer
    ReadOnly Property filtertype() As String

End Interface
