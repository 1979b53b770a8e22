Imports DevExpress.Utils

''' <summary>
''' Class for converting Collection of Business Entities to DataTable,
''' creates Column Names identical to the Property Names of Business Entity.
''' </summary>
''' <example> This sample shows how to call the toDataTable(Of T)
''' method.
''' <code>
''' Dim dt As DataTable = toDataTable(Of Contact)(conColl)
''' </code>
''' </example>
Public Class toDataTable(Of T As {Class, New}) 'change this to a collection you create.
    Private Function Execute() As NotificationCollection(Of T)
        Return Nothing
    End Function

    'In this second version, we add a care provider ID column
    Public Function ToDataTable(ByVal Items As NotificationCollection(Of T), ByVal PractitionerID As Integer) As DataTable
        ' Builds a table whose first column is PractitionerID, set to the given ID on every row,
        ' followed by one column per public property of the items.
        Dim dt As DataTable = Nothing

        If Items.Count <> 0 Then
            ' The column layout comes from the first item's runtime type. Every later item is read
            ' by those column names, so all items must expose the same properties.
            dt = CreateTable(Items(0))
        Else
            ' An empty collection still needs a schema, which is why T must have a parameterless
            ' constructor.
            Dim rowItem As New T
            dt = CreateTable(rowItem)
        End If

        Try
            ' AllowExceptions is False, so an empty collection yields a single placeholder row
            ' instead of an exception.
            dt = FillTable(dt, Items, False, PractitionerID)

        Catch ex As Exception
            Throw
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Same layout as the PractitionerID overload, but column 0 is never assigned and stays empty.
    ''' </summary>
    Public Function ToDataTable(ByVal Items As NotificationCollection(Of T)) As DataTable
        Dim dt As DataTable = Nothing

        If Items.Count <> 0 Then
            dt = CreateTable(Items(0))
        Else
            Dim rowItem As New T
            dt = CreateTable(rowItem)
        End If

        Try
            dt = FillTable(dt, Items, False)

        Catch ex As Exception
            Throw
        End Try

        Return dt
    End Function

    'Create the DataTable from our Business Entity
    Private Function CreateTable(ByVal genericItem As T) As DataTable
        ' Public properties of the runtime type define the columns, so a subclass passed as T adds
        ' its own properties.
        Dim pi As System.Reflection.PropertyInfo() = genericItem.GetType.GetProperties()
        Dim dt As New DataTable

        ' Added without a type, so this column is String and the integer ID is stored as text.
        dt.Columns.Add("PractitionerID")

        For Each p As System.Reflection.PropertyInfo In pi
            ' Column names equal property names, and FillTable relies on this to find each
            ' property again.
            dt.Columns.Add(p.Name, p.PropertyType)
        Next p

        Return dt
    End Function

    'Move the data from the collection to our DataTable, AllowExceptions allows us to
    'throw our own exception in the event that no relevant data is found
    Private Function FillTable(ByVal table As DataTable, ByVal items As NotificationCollection(Of T), ByVal AllowExceptions As Boolean, ByVal PractitionerID As Integer) As DataTable
        If items.Count <> 0 Then
            For i As Integer = 0 To items.Count - 1
                Dim item As T = items(i)
                Dim TheType As Type = item.GetType
                ' VB array bounds are inclusive. With 3 properties this gives row(0) to row(3):
                ' slot 0 for PractitionerID and slots 1 to 3 for the properties, matching the 4
                ' columns.
                Dim row(TheType.GetProperties().Length) As Object
                row(0) = PractitionerID
                For colNum As Integer = 1 To TheType.GetProperties().Length
                    ' Looked up by column name, not by position, so the order GetProperties
                    ' returns does not matter here.
                    Dim prop As System.Reflection.PropertyInfo = TheType.GetProperty(table.Columns(colNum).ColumnName)
                    row(colNum) = prop.GetValue(item, Nothing)
                Next colNum

                table.Rows.Add(row)
            Next i
        Else
            If AllowExceptions = True Then
                ' Both public overloads pass False, so they never reach this throw.
                Throw New System.Exception("No Results found, Empty DataTable not allowed, try the AllowExceptions overload instead")
            End If

            Dim TempRow As New T
            Dim TheType As Type = TempRow.GetType
            Dim properties = TheType.GetProperties
            Dim row(TheType.GetProperties().Length) As Object
            row(0) = PractitionerID
            For i As Integer = 1 To row.Length - 1
                Dim propertyType As Type = properties(i - 1).PropertyType
                If propertyType Is GetType(String) Then
                    ' String members get a visible marker text, and other types get a fresh
                    ' instance, e.g. 0 for Integer.
                    row(i) = "No results found"
                Else
                    row(i) = Activator.CreateInstance(propertyType)
                End If
            Next

            table.Rows.Add(row)
        End If
        Return table
    End Function

    'Move the data from the collection to our DataTable, AllowExceptions allows us to
    'throw our own exception in the event that no relevant data is found
    Private Function FillTable(ByVal table As DataTable, ByVal items As NotificationCollection(Of T), ByVal AllowExceptions As Boolean) As DataTable
        If items.Count <> 0 Then
            For i As Integer = 0 To items.Count - 1
                Dim item As T = items(i)
                Dim TheType As Type = item.GetType
                ' Slot 0 is left as Nothing, since this overload has no PractitionerID.
                Dim row(TheType.GetProperties().Length) As Object

                For colNum As Integer = 1 To TheType.GetProperties().Length
                    Dim prop As System.Reflection.PropertyInfo = TheType.GetProperty(table.Columns(colNum).ColumnName)
                    row(colNum) = prop.GetValue(item, Nothing)
                Next colNum

                table.Rows.Add(row)
            Next i
        Else
            If AllowExceptions = True Then
                Throw New System.Exception("No Results found, Empty DataTable not allowed, try the AllowExceptions overload instead")
            End If
            Dim TempRow As New T
            Dim TheType As Type = TempRow.GetType
            Dim properties = TheType.GetProperties
            Dim row(TheType.GetProperties().Length) As Object
            For i As Integer = 1 To row.Length - 1
                Dim propertyType As Type = properties(i - 1).PropertyType
                If propertyType Is GetType(String) Then
                    row(i) = "No results found"
                Else
                    row(i) = Activator.CreateInstance(propertyType)
                End If
            Next

            table.Rows.Add(row)


        End If
        Return table
    End Function

End Class
