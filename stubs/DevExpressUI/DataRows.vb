' Stand-in helper (no DevExpress counterpart of its own): reads bound rows the way WinForms data binding does,
' for the scheduler, grid and binding-controller stand-ins in this project.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Namespace DevExpress.StandIn

    ''' <summary>
    ''' Lists and row members of a data source: an IListSource (a DataTable gives its DataView), an
    ''' IList (an XPCollection) or any IEnumerable. Members are found through the list's ITypedList
    ''' when it has one, otherwise through TypeDescriptor on the row (reflection for plain objects,
    ''' the columns for a DataRowView).
    ''' </summary>
    Friend Module DataRows

        Function GetList(dataSource As Object) As IList
            If dataSource Is Nothing Then Return New ArrayList()
            Dim listSource = TryCast(dataSource, IListSource)
            If listSource IsNot Nothing Then Return listSource.GetList()
            Dim list = TryCast(dataSource, IList)
            If list IsNot Nothing Then Return list
            Dim items = TryCast(dataSource, IEnumerable)
            If items IsNot Nothing Then Return New ArrayList(items.Cast(Of Object)().ToList())
            Throw New ArgumentException("Data source of type " & dataSource.GetType().FullName & " is not a list.")
        End Function

        Function FindMember(list As IList, row As Object, name As String) As PropertyDescriptor
            If row Is Nothing OrElse String.IsNullOrEmpty(name) Then Return Nothing
            Dim typed = TryCast(list, ITypedList)
            If typed IsNot Nothing Then
                Dim pd = typed.GetItemProperties(Nothing).Find(name, True)
                If pd IsNot Nothing Then Return pd
            End If
            Return TypeDescriptor.GetProperties(row).Find(name, True)
        End Function

        Function MemberNames(list As IList) As List(Of String)
            Dim props As PropertyDescriptorCollection = Nothing
            Dim typed = TryCast(list, ITypedList)
            If typed IsNot Nothing Then
                props = typed.GetItemProperties(Nothing)
            ElseIf list.Count > 0 AndAlso list(0) IsNot Nothing Then
                props = TypeDescriptor.GetProperties(list(0))
            Else
                Dim indexer = list.GetType().GetProperty("Item", New Type() {GetType(Integer)})
                If indexer IsNot Nothing AndAlso indexer.PropertyType IsNot GetType(Object) Then
                    props = TypeDescriptor.GetProperties(indexer.PropertyType)
                End If
            End If
            Dim names As New List(Of String)
            If props IsNot Nothing Then
                For Each pd As PropertyDescriptor In props
                    names.Add(pd.Name)
                Next
            End If
            Return names
        End Function

        ''' <summary>
        ''' Reads a member of a row; Nothing when the row has no such member.
        ''' </summary>
        Function ReadMember(list As IList, row As Object, name As String) As Object
            Dim pd = FindMember(list, row, name)
            If pd Is Nothing Then Return Nothing
            Return pd.GetValue(row)
        End Function

        ''' <summary>
        ''' Writes a member of a row, converting the value to the member's type (VB conversion rules,
        ''' Nothing to the type's empty value, Nothing into a DataRowView column as DBNull).
        ''' </summary>
        Sub WriteMember(list As IList, row As Object, name As String, value As Object)
            Dim pd = FindMember(list, row, name)
            If pd Is Nothing Then
                Throw New InvalidOperationException("The bound row " & row.GetType().FullName & " has no member """ & name & """.")
            End If
            pd.SetValue(row, ConvertTo(value, pd.PropertyType, TypeOf row Is DataRowView))
        End Sub

        Private Function ConvertTo(value As Object, type As Type, dbRow As Boolean) As Object
            If value Is Nothing OrElse IsDBNull(value) Then
                If dbRow Then Return DBNull.Value
                Return Nothing
            End If
            If type.IsInstanceOfType(value) Then Return value
            Dim target = If(Nullable.GetUnderlyingType(type), type)
            If target.IsEnum Then Return [Enum].ToObject(target, value)
            If target Is GetType(Guid) AndAlso TypeOf value Is String Then Return New Guid(CStr(value))
            Return CTypeDynamic(value, target)
        End Function

        ''' <summary>
        ''' The identity of a bound row: the DataRow behind a DataRowView (a DataView may hand out a
        ''' new view object for the same row), otherwise the row object itself.
        ''' </summary>
        Function RowKey(row As Object) As Object
            Dim view = TryCast(row, DataRowView)
            If view IsNot Nothing Then Return view.Row
            Return row
        End Function

    End Module

    ''' <summary>Compares rows by reference, whatever Equals their class defines.</summary>
    Friend Class ReferenceComparer
        Implements IEqualityComparer(Of Object)

        Public Overloads Function Equals(x As Object, y As Object) As Boolean Implements IEqualityComparer(Of Object).Equals
            Return x Is y
        End Function

        Public Overloads Function GetHashCode(obj As Object) As Integer Implements IEqualityComparer(Of Object).GetHashCode
            Return RuntimeHelpers.GetHashCode(obj)
        End Function
    End Class

End Namespace
