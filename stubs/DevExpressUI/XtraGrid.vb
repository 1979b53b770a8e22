' Stand-in for DevExpress.XtraGrid.Views.Grid.GridView: our own plain code, not the library.

Namespace DevExpress.XtraGrid.Views.Grid

    ''' <summary>
    ''' The rows of a grid over a data source (a DataTable or DataView gives DataRowView rows, a list
    ''' gives its items). Grouping is not modelled: every data row is a visible row, in source order.
    ''' </summary>
    Public Class GridView

        ''' <summary>What the grid shows: a DataTable, DataView, IList or other IEnumerable.</summary>
        Public Property DataSource As Object

        Public ReadOnly Property DataRowCount As Integer
            Get
                Return DevExpress.StandIn.DataRows.GetList(DataSource).Count
            End Get
        End Property

        ''' <summary>The row object at a row handle; Nothing for a handle outside the rows.</summary>
        Public Function GetRow(rowHandle As Integer) As Object
            Dim rows = DevExpress.StandIn.DataRows.GetList(DataSource)
            If rowHandle < 0 OrElse rowHandle >= rows.Count Then Return Nothing
            Return rows(rowHandle)
        End Function

        ''' <summary>Groups are not modelled, so every data row is already expanded.</summary>
        Public Sub ExpandAllGroups()
        End Sub

    End Class

End Namespace
