Imports DevExpress.Xpo.DB

Namespace vellaLix.Data

    ''' <summary>Raw queries of the data layer's helpers on the default data layer: T-SQL with @p0, @p1, ... bound to the values.</summary>
    Friend NotInheritable Class Query

        Private Sub New()
        End Sub

        Public Shared Function Rows(sql As String, ParamArray values As Object()) As SelectStatementResultRow()
            Return Run(sql, values).ResultSet(0).Rows
        End Function

        ''' <summary>The first column of the first row, or Nothing.</summary>
        Public Shared Function Scalar(sql As String, ParamArray values As Object()) As Object
            Dim result = Rows(sql, values)
            If result.Length = 0 Then Return Nothing
            Return result(0).Values(0)
        End Function

        ''' <summary>The rows as an XPDataView whose properties are the columns, in the order of the select list.</summary>
        Public Shared Function DataView(sql As String, columns As DataViewProperty(), ParamArray values As Object()) As XPDataView
            Dim view As New XPDataView()
            For Each p In columns
                view.AddProperty(p.Name, p.ValueType)
            Next
            view.LoadData(Run(sql, values))
            Return view
        End Function

        Public Shared Function Run(sql As String, values As Object()) As SelectedData
            Using session As New Session(XpoDefault.DataLayer)
                Return session.ExecuteQuery(sql, New QueryParameterCollection(values.Select(Function(v) New OperandValue(v)).ToArray()))
            End Using
        End Function

        ''' <summary>A date given as yyyy-MM-dd text.</summary>
        Public Shared Function ParseDate(value As String) As Date
            Return Date.ParseExact(value, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Shared Function Column(name As String, valueType As Type) As DataViewProperty
            Return New DataViewProperty(name, valueType)
        End Function

    End Class

End Namespace
