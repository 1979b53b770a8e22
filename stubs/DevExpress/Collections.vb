' Stand-in for DevExpress.Xpo collections and views (XPBaseCollection, XPCollection, XPCollection(Of T),
' XPView/ViewRecord, XPDataView/DataViewRecord): our own code over the Session stand-in.
Imports System.ComponentModel
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpo.DB
Imports DevExpress.Xpo.Metadata

Namespace DevExpress.Xpo

    ''' <summary>
    ''' Objects of a class loaded on first use (criteria and sorting in SQL). An association collection
    ''' (from GetCollection) holds the objects whose reference back is the owner, including new objects
    ''' of the session, and Add/Remove set that reference.
    ''' </summary>
    Public MustInherit Class XPBaseCollection
        Implements IList, IBindingList, IDisposable

        Private ReadOnly _session As Session
        Private ReadOnly _classInfo As XPClassInfo
        Private _items As List(Of Object)
        Private _criteria As CriteriaOperator
        Private _sorting As New SortingCollection()
        Private ReadOnly _owner As PersistentBase
        Private ReadOnly _back As XPMemberInfo
        Private _stored As List(Of Object)

        Protected Sub New(session As Session, classType As Type, criteria As CriteriaOperator, sortProperties As SortProperty())
            _session = session
            _classInfo = session.GetClassInfo(classType)
            _criteria = criteria
            Sorting = New SortingCollection(If(sortProperties, New SortProperty() {}))
        End Sub

        Protected Sub New(session As Session, classType As Type, owner As PersistentBase, listMember As XPMemberInfo)
            Me.New(session, classType, CType(Nothing, CriteriaOperator), CType(Nothing, SortProperty()))
            _owner = owner
            _back = SqlBuilder.FindBackReference(_classInfo, listMember)
        End Sub

        Public ReadOnly Property Session As Session
            Get
                Return _session
            End Get
        End Property

        Public ReadOnly Property ObjectClassInfo As XPClassInfo
            Get
                Return _classInfo
            End Get
        End Property

        Public Function GetObjectClassInfo() As XPClassInfo
            Return _classInfo
        End Function

        Public Property DeleteObjectOnRemove As Boolean

        Public Property Criteria As CriteriaOperator
            Get
                Return _criteria
            End Get
            Set(value As CriteriaOperator)
                _criteria = value
                _items = Nothing
            End Set
        End Property

        Public Property Sorting As SortingCollection
            Get
                Return _sorting
            End Get
            Set(value As SortingCollection)
                If _sorting IsNot Nothing Then RemoveHandler _sorting.Changed, AddressOf SortingChanged
                _sorting = If(value, New SortingCollection())
                AddHandler _sorting.Changed, AddressOf SortingChanged
                _items = Nothing
                _stored = Nothing
            End Set
        End Property

        ''' <summary>A sort property added to a loaded collection sorts what is loaded.</summary>
        Private Sub SortingChanged(sender As Object, e As EventArgs)
            If _items IsNot Nothing Then SortInMemory(_items)
            If _stored IsNot Nothing Then SortInMemory(_stored)
        End Sub

        Public ReadOnly Property IsLoaded As Boolean
            Get
                Return _items IsNot Nothing
            End Get
        End Property

        Public Sub Load()
            Items(True)
        End Sub

        ''' <summary>Queries the database again.</summary>
        Public Sub Reload()
            _items = Nothing
            _stored = Nothing
            Items(True)
        End Sub

        ''' <summary>The current objects; refresh re-checks an association's members and drops deleted objects.</summary>
        Friend Function Items(Optional refresh As Boolean = False) As List(Of Object)
            If _owner IsNot Nothing Then
                If _items Is Nothing OrElse refresh Then _items = AssociationItems()
            ElseIf _items Is Nothing Then
                _items = _session.LoadObjects(_classInfo, _criteria, _sorting)
            ElseIf refresh Then
                _items.RemoveAll(Function(o) _session.IsObjectMarkedDeleted(o))
            End If
            Return _items
        End Function

        Private Function AssociationItems() As List(Of Object)
            If _stored Is Nothing Then
                If _session.IsNewObject(_owner) Then
                    _stored = New List(Of Object)
                Else
                    _stored = _session.LoadObjects(_classInfo, New BinaryOperator(New OperandProperty(_back.Name), New OperandValue(_owner), BinaryOperatorType.Equal), _sorting)
                End If
            End If
            Dim result = _stored.Where(Function(o) _back.GetValue(o) Is _owner AndAlso Not _session.IsObjectMarkedDeleted(o)).ToList()
            Dim seen As New HashSet(Of Object)(result, RefComparer.Instance)
            For Each o In _session.ObjectsInSession(_classInfo)
                If _back.GetValue(o) Is _owner AndAlso seen.Add(o) Then result.Add(o)
            Next
            If _sorting.Count > 0 AndAlso result.Count > _stored.Count Then SortInMemory(result)
            Return result
        End Function

        Private Sub SortInMemory(list As List(Of Object))
            Dim keys = _sorting.Where(Function(s) TypeOf s.Property Is OperandProperty).ToList()
            list.Sort(Function(a, b)
                          For Each s In keys
                              Dim c = Comparer.Default.Compare(PathValue(a, s.PropertyName), PathValue(b, s.PropertyName))
                              If c <> 0 Then Return If(s.Direction = SortingDirection.Descending, -c, c)
                          Next
                          Return 0
                      End Function)
        End Sub

        Private Shared Function PathValue(obj As Object, path As String) As Object
            For Each part In path.Split("."c)
                If obj Is Nothing Then Return Nothing
                Dim m = XPDictionary.Default.GetClassInfo(obj.GetType()).FindMember(part)
                If m Is Nothing Then Return Nothing
                obj = m.GetValue(obj)
            Next
            If TypeOf obj Is PersistentBase Then Return SqlBuilder.KeyOf(obj)
            Return obj
        End Function

        Public ReadOnly Property Count As Integer Implements ICollection.Count
            Get
                Return Items(True).Count
            End Get
        End Property

        Protected Function BaseAdd(newObject As Object) As Integer
            Dim list = Items()
            If _owner IsNot Nothing Then _back.SetValue(newObject, _owner)
            If Not list.Contains(newObject, RefComparer.Instance) Then list.Add(newObject)
            Return list.IndexOf(newObject)
        End Function

        Protected Function BaseRemove(theObject As Object) As Boolean
            Dim list = Items()
            Dim removed = list.Remove(theObject)
            If _owner IsNot Nothing AndAlso _back.GetValue(theObject) Is _owner Then _back.SetValue(theObject, Nothing) : removed = True
            If removed AndAlso DeleteObjectOnRemove Then _session.Delete(theObject)
            Return removed
        End Function

        ''' <summary>The object of the collection with that key, or Nothing; objects marked deleted are left out, as XPO does.</summary>
        Protected Function BaseLookup(key As Object) As Object
            Dim k = _classInfo.KeyProperty
            If k Is Nothing OrElse key Is Nothing Then Return Nothing
            Dim wanted = XPMemberInfo.ConvertTo(If(TypeOf key Is PersistentBase, SqlBuilder.KeyOf(key), key), k.MemberType)
            Return Items(True).FirstOrDefault(Function(o) wanted.Equals(k.GetValue(o)))
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items(True).ToList().GetEnumerator()
        End Function

        Public Overridable Sub Dispose() Implements IDisposable.Dispose
        End Sub

#Region "IList"
        Private Property IListItem(index As Integer) As Object Implements IList.Item
            Get
                Return Items()(index)
            End Get
            Set(value As Object)
                Throw New NotSupportedException()
            End Set
        End Property
        Private Function IListAdd(value As Object) As Integer Implements IList.Add
            Return BaseAdd(value)
        End Function
        Private Sub IListRemove(value As Object) Implements IList.Remove
            BaseRemove(value)
        End Sub
        Private Function IListContains(value As Object) As Boolean Implements IList.Contains
            Return Items().Contains(value, RefComparer.Instance)
        End Function
        Private Function IListIndexOf(value As Object) As Integer Implements IList.IndexOf
            Return Items().IndexOf(value)
        End Function
        Private Sub IListInsert(index As Integer, value As Object) Implements IList.Insert
            BaseAdd(value)
        End Sub
        Private Sub IListRemoveAt(index As Integer) Implements IList.RemoveAt
            BaseRemove(Items()(index))
        End Sub
        Private Sub IListClear() Implements IList.Clear
            For Each o In Items().ToList()
                BaseRemove(o)
            Next
        End Sub
        Private ReadOnly Property IListIsReadOnly As Boolean Implements IList.IsReadOnly
            Get
                Return False
            End Get
        End Property
        Private ReadOnly Property IListIsFixedSize As Boolean Implements IList.IsFixedSize
            Get
                Return False
            End Get
        End Property
        Private Sub ICollectionCopyTo(array As Array, index As Integer) Implements ICollection.CopyTo
            DirectCast(Items(), ICollection).CopyTo(array, index)
        End Sub
        Private ReadOnly Property ICollectionSyncRoot As Object Implements ICollection.SyncRoot
            Get
                Return Me
            End Get
        End Property
        Private ReadOnly Property ICollectionIsSynchronized As Boolean Implements ICollection.IsSynchronized
            Get
                Return False
            End Get
        End Property
#End Region

#Region "IBindingList (what binding to a list uses: a new object of the collection's class in its session)"
        Private Function IBindingListAddNew() As Object Implements IBindingList.AddNew
            Dim obj = Activator.CreateInstance(_classInfo.ClassType, _session)
            BaseAdd(obj)
            Return obj
        End Function
        Private ReadOnly Property IBindingListAllowNew As Boolean Implements IBindingList.AllowNew
            Get
                Return True
            End Get
        End Property
        Private ReadOnly Property IBindingListAllowEdit As Boolean Implements IBindingList.AllowEdit
            Get
                Return True
            End Get
        End Property
        Private ReadOnly Property IBindingListAllowRemove As Boolean Implements IBindingList.AllowRemove
            Get
                Return True
            End Get
        End Property
        ''' <summary>
        ''' Change notification is reported as unsupported, and the ListChanged event below is never
        ''' raised, so a bound control is not told when BaseAdd or BaseRemove changes the list;
        ''' XPO's XPBaseCollection raises ListChanged for such changes.
        ''' </summary>
        Private ReadOnly Property IBindingListSupportsChangeNotification As Boolean Implements IBindingList.SupportsChangeNotification
            Get
                Return False
            End Get
        End Property
        Private ReadOnly Property IBindingListSupportsSearching As Boolean Implements IBindingList.SupportsSearching
            Get
                Return False
            End Get
        End Property
        ''' <summary>
        ''' Sorting through IBindingList is reported as unsupported here, and ApplySort and
        ''' RemoveSort below throw NotSupportedException; XPO's XPBaseCollection supports
        ''' IBindingList sorting, so a grid that sorts by clicking a column header works there but
        ''' not against this class. Sorting can still be set through the Sorting property.
        ''' </summary>
        Private ReadOnly Property IBindingListSupportsSorting As Boolean Implements IBindingList.SupportsSorting
            Get
                Return False
            End Get
        End Property
        Private ReadOnly Property IBindingListIsSorted As Boolean Implements IBindingList.IsSorted
            Get
                Return False
            End Get
        End Property
        Private ReadOnly Property IBindingListSortProperty As PropertyDescriptor Implements IBindingList.SortProperty
            Get
                Return Nothing
            End Get
        End Property
        Private ReadOnly Property IBindingListSortDirection As ListSortDirection Implements IBindingList.SortDirection
            Get
                Return ListSortDirection.Ascending
            End Get
        End Property
        Private Event ListChanged As ListChangedEventHandler Implements IBindingList.ListChanged
        Private Sub IBindingListAddIndex([property] As PropertyDescriptor) Implements IBindingList.AddIndex
        End Sub
        Private Sub IBindingListRemoveIndex([property] As PropertyDescriptor) Implements IBindingList.RemoveIndex
        End Sub
        Private Sub IBindingListApplySort([property] As PropertyDescriptor, direction As ListSortDirection) Implements IBindingList.ApplySort
            Throw New NotSupportedException()
        End Sub
        Private Sub IBindingListRemoveSort() Implements IBindingList.RemoveSort
            Throw New NotSupportedException()
        End Sub
        Private Function IBindingListFind([property] As PropertyDescriptor, key As Object) As Integer Implements IBindingList.Find
            Throw New NotSupportedException()
        End Function
#End Region
    End Class

    ''' <summary>A collection of objects of a class given at run time.</summary>
    Public Class XPCollection
        Inherits XPBaseCollection

        Public Sub New(session As Session, objType As Type)
            MyBase.New(session, objType, CType(Nothing, CriteriaOperator), CType(Nothing, SortProperty()))
        End Sub

        Public Sub New(session As Session, objType As Type, theCriteria As CriteriaOperator, ParamArray sortProperties As SortProperty())
            MyBase.New(session, objType, theCriteria, sortProperties)
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As Object
            Get
                Return Items()(index)
            End Get
        End Property

        Public Function Add(newObject As Object) As Integer
            Return BaseAdd(newObject)
        End Function

        Public Function Remove(theObject As Object) As Boolean
            Return BaseRemove(theObject)
        End Function

        Public Function Lookup(key As Object) As Object
            Return BaseLookup(key)
        End Function
    End Class

    Public Class XPCollection(Of T)
        Inherits XPBaseCollection
        Implements IEnumerable(Of T), ICollection(Of T)

        Public Sub New(session As Session)
            MyBase.New(session, GetType(T), CType(Nothing, CriteriaOperator), CType(Nothing, SortProperty()))
        End Sub

        Public Sub New(session As Session, theCriteria As CriteriaOperator, ParamArray sortProperties As SortProperty())
            MyBase.New(session, GetType(T), theCriteria, sortProperties)
        End Sub

        Friend Sub New(session As Session, owner As PersistentBase, listMember As XPMemberInfo)
            MyBase.New(session, GetType(T), owner, listMember)
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As T
            Get
                Return DirectCast(Items()(index), T)
            End Get
        End Property

        Public Function Add(newObject As T) As Integer
            Return BaseAdd(newObject)
        End Function

        Public Function Remove(theObject As T) As Boolean
            Return BaseRemove(theObject)
        End Function

        Public Function Contains(theObject As T) As Boolean
            Return Items().Contains(theObject, RefComparer.Instance)
        End Function

        Public Function IndexOf(theObject As T) As Integer
            Return Items().IndexOf(theObject)
        End Function

        Public Function Lookup(key As Object) As T
            Return DirectCast(BaseLookup(key), T)
        End Function

        Public Shadows Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return Items(True).Cast(Of T)().ToList().GetEnumerator()
        End Function

        ' ICollection(Of T): src hands typed collections to ICollection(Of T) view properties.
        Private Sub ICollectionOfTAdd(item As T) Implements ICollection(Of T).Add
            BaseAdd(item)
        End Sub

        Private Sub ICollectionOfTClear() Implements ICollection(Of T).Clear
            For Each o In Items(True).ToList()
                BaseRemove(o)
            Next
        End Sub

        Private Function ICollectionOfTContains(item As T) As Boolean Implements ICollection(Of T).Contains
            Return Contains(item)
        End Function

        Private Sub ICollectionOfTCopyTo(array As T(), arrayIndex As Integer) Implements ICollection(Of T).CopyTo
            Items(True).Cast(Of T)().ToList().CopyTo(array, arrayIndex)
        End Sub

        Private Function ICollectionOfTRemove(item As T) As Boolean Implements ICollection(Of T).Remove
            Return Remove(item)
        End Function

        Private ReadOnly Property ICollectionOfTCount As Integer Implements ICollection(Of T).Count
            Get
                Return Count
            End Get
        End Property

        Private ReadOnly Property ICollectionOfTIsReadOnly As Boolean Implements ICollection(Of T).IsReadOnly
            Get
                Return False
            End Get
        End Property
    End Class

#Region "Rows of views"

    ''' <summary>A column of a view row, for binding (ITypedList / ICustomTypeDescriptor).</summary>
    Friend Class RowColumnDescriptor
        Inherits PropertyDescriptor

        Private ReadOnly _index As Integer
        Private ReadOnly _type As Type

        Public Sub New(name As String, type As Type, index As Integer)
            MyBase.New(name, Nothing)
            _index = index
            _type = If(type, GetType(Object))
        End Sub

        Public Overrides ReadOnly Property ComponentType As Type
            Get
                Return GetType(RowBase)
            End Get
        End Property
        Public Overrides ReadOnly Property IsReadOnly As Boolean
            Get
                Return True
            End Get
        End Property
        Public Overrides ReadOnly Property PropertyType As Type
            Get
                Return _type
            End Get
        End Property
        Public Overrides Function GetValue(component As Object) As Object
            Return DirectCast(component, RowBase).Item(_index)
        End Function
        Public Overrides Sub SetValue(component As Object, value As Object)
            Throw New NotSupportedException()
        End Sub
        Public Overrides Function CanResetValue(component As Object) As Boolean
            Return False
        End Function
        Public Overrides Sub ResetValue(component As Object)
        End Sub
        Public Overrides Function ShouldSerializeValue(component As Object) As Boolean
            Return False
        End Function
    End Class

    ''' <summary>Values of one row, readable by column name or index.</summary>
    Public MustInherit Class RowBase
        Implements ICustomTypeDescriptor

        Private ReadOnly _values As Object()
        Private ReadOnly _names As Func(Of List(Of String))
        Private ReadOnly _descriptors As Func(Of PropertyDescriptorCollection)

        Friend Sub New(values As Object(), names As Func(Of List(Of String)), descriptors As Func(Of PropertyDescriptorCollection))
            _values = values
            _names = names
            _descriptors = descriptors
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As Object
            Get
                Return If(index < _values.Length, _values(index), Nothing)
            End Get
        End Property

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Dim names = _names()
                Dim i = names.FindIndex(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
                If i < 0 Then Throw New ArgumentException("No column " & name)
                Return Item(i)
            End Get
        End Property

        Public ReadOnly Property Values As Object()
            Get
                Return _values
            End Get
        End Property

        Private Function GetAttributes() As AttributeCollection Implements ICustomTypeDescriptor.GetAttributes
            Return AttributeCollection.Empty
        End Function
        Private Function GetClassName() As String Implements ICustomTypeDescriptor.GetClassName
            Return Me.GetType().Name
        End Function
        Private Function GetComponentName() As String Implements ICustomTypeDescriptor.GetComponentName
            Return Nothing
        End Function
        Private Function GetConverter() As TypeConverter Implements ICustomTypeDescriptor.GetConverter
            Return Nothing
        End Function
        Private Function GetDefaultEvent() As EventDescriptor Implements ICustomTypeDescriptor.GetDefaultEvent
            Return Nothing
        End Function
        Private Function GetDefaultProperty() As PropertyDescriptor Implements ICustomTypeDescriptor.GetDefaultProperty
            Return Nothing
        End Function
        Private Function GetEditor(editorBaseType As Type) As Object Implements ICustomTypeDescriptor.GetEditor
            Return Nothing
        End Function
        Private Function GetEvents() As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
            Return EventDescriptorCollection.Empty
        End Function
        Private Function GetEvents(attributes() As Attribute) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
            Return EventDescriptorCollection.Empty
        End Function
        Private Function GetProperties() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
            Return _descriptors()
        End Function
        Private Function GetProperties(attributes() As Attribute) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
            Return _descriptors()
        End Function
        Private Function GetPropertyOwner(pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
            Return Me
        End Function
    End Class

    ''' <summary>A read-only list of rows, bindable by column name.</summary>
    Public MustInherit Class RowListBase(Of TRow As RowBase)
        Implements IList, ITypedList

        Protected MustOverride Function Rows() As List(Of TRow)
        Protected MustOverride Function ColumnNames() As List(Of String)
        Protected MustOverride Function ColumnTypes() As List(Of Type)

        Friend Function Descriptors() As PropertyDescriptorCollection
            Dim names = ColumnNames()
            Dim types = ColumnTypes()
            Return New PropertyDescriptorCollection(names.Select(Function(n, i) DirectCast(New RowColumnDescriptor(n, types(i), i), PropertyDescriptor)).ToArray())
        End Function

        Public ReadOnly Property Count As Integer Implements ICollection.Count
            Get
                Return Rows().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As TRow
            Get
                Return Rows()(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Rows().GetEnumerator()
        End Function

        Private Function GetItemProperties(listAccessors() As PropertyDescriptor) As PropertyDescriptorCollection Implements ITypedList.GetItemProperties
            Return Descriptors()
        End Function
        Private Function GetListName(listAccessors() As PropertyDescriptor) As String Implements ITypedList.GetListName
            Return Me.GetType().Name
        End Function
        Private Property IListItem(index As Integer) As Object Implements IList.Item
            Get
                Return Rows()(index)
            End Get
            Set(value As Object)
                Throw New NotSupportedException()
            End Set
        End Property
        Private Function IListAdd(value As Object) As Integer Implements IList.Add
            Throw New NotSupportedException()
        End Function
        Private Sub IListRemove(value As Object) Implements IList.Remove
            Throw New NotSupportedException()
        End Sub
        Private Function IListContains(value As Object) As Boolean Implements IList.Contains
            Return Rows().Contains(TryCast(value, TRow))
        End Function
        Private Function IListIndexOf(value As Object) As Integer Implements IList.IndexOf
            Return Rows().IndexOf(TryCast(value, TRow))
        End Function
        Private Sub IListInsert(index As Integer, value As Object) Implements IList.Insert
            Throw New NotSupportedException()
        End Sub
        Private Sub IListRemoveAt(index As Integer) Implements IList.RemoveAt
            Throw New NotSupportedException()
        End Sub
        Private Sub IListClear() Implements IList.Clear
            Throw New NotSupportedException()
        End Sub
        Private ReadOnly Property IListIsReadOnly As Boolean Implements IList.IsReadOnly
            Get
                Return True
            End Get
        End Property
        Private ReadOnly Property IListIsFixedSize As Boolean Implements IList.IsFixedSize
            Get
                Return True
            End Get
        End Property
        Private Sub ICollectionCopyTo(array As Array, index As Integer) Implements ICollection.CopyTo
            DirectCast(Rows(), ICollection).CopyTo(array, index)
        End Sub
        Private ReadOnly Property ICollectionSyncRoot As Object Implements ICollection.SyncRoot
            Get
                Return Me
            End Get
        End Property
        Private ReadOnly Property ICollectionIsSynchronized As Boolean Implements ICollection.IsSynchronized
            Get
                Return False
            End Get
        End Property
    End Class

#End Region

#Region "XPView"

    Public Class ViewProperty
        Public Sub New(name As String, [property] As CriteriaOperator, group As Boolean)
            Me.Name = name
            Me.Property = [property]
            Me.Group = group
        End Sub
        Public Property Name As String
        Public Property [Property] As CriteriaOperator
        Public Property Group As Boolean
        ''' <summary>The member type when the property is a plain member path, else Object (filled on load).</summary>
        Public Property ValueType As Type = GetType(Object)
    End Class

    Public Class ViewRecord
        Inherits RowBase
        Friend Sub New(values As Object(), view As XPView)
            MyBase.New(values, Function() view.Properties.Select(Function(p) p.Name).ToList(), Function() view.Descriptors())
        End Sub
    End Class

    ''' <summary>
    ''' Rows of chosen expressions over a class's table, with criteria and sorting, loaded on first use.
    ''' A property that is a reference gives the referenced key; Boolean and enum members give their type.
    ''' </summary>
    Public Class XPView
        Inherits RowListBase(Of ViewRecord)

        Private _rows As List(Of ViewRecord)
        Private _criteria As CriteriaOperator
        Private _sorting As New SortingCollection()

        Public Sub New(session As Session, classType As Type)
            Me.Session = session
            ObjectClassInfo = session.GetClassInfo(classType)
        End Sub

        ''' <summary>properties: property paths separated by ';' or ',', each named after itself.</summary>
        Public Sub New(session As Session, classType As Type, properties As String, criteria As CriteriaOperator)
            Me.New(session, classType)
            For Each p In If(properties, "").Split({";"c, ","c}, StringSplitOptions.RemoveEmptyEntries)
                AddProperty(p.Trim(), p.Trim())
            Next
            _criteria = criteria
        End Sub

        Public ReadOnly Property Session As Session
        Public ReadOnly Property ObjectClassInfo As XPClassInfo
        Public ReadOnly Property Properties As New List(Of ViewProperty)

        Public Property Criteria As CriteriaOperator
            Get
                Return _criteria
            End Get
            Set(value As CriteriaOperator)
                _criteria = value
                _rows = Nothing
            End Set
        End Property

        Public Property Sorting As SortingCollection
            Get
                Return _sorting
            End Get
            Set(value As SortingCollection)
                _sorting = If(value, New SortingCollection())
                _rows = Nothing
            End Set
        End Property

        ''' <summary>expression: criteria-language text, e.g. "Client.ClientFirstLastName", "[Start]", "Concat([A], ' ', [B])", "Sum([Amount])".
        ''' group: the property is in GROUP BY (then the other properties should be aggregates).</summary>
        Public Function AddProperty(name As String, expression As String, Optional group As Boolean = False) As ViewProperty
            Return AddProperty(name, CriteriaOperator.Parse(expression), group)
        End Function

        Public Function AddProperty(name As String, expression As CriteriaOperator, Optional group As Boolean = False) As ViewProperty
            Dim p As New ViewProperty(name, expression, group)
            Properties.Add(p)
            _rows = Nothing
            Return p
        End Function

        Public Sub Reload()
            _rows = Nothing
        End Sub

        Protected Overrides Function ColumnNames() As List(Of String)
            Return Properties.Select(Function(p) p.Name).ToList()
        End Function

        Protected Overrides Function ColumnTypes() As List(Of Type)
            Return Properties.Select(Function(p) p.ValueType).ToList()
        End Function

        Protected Overrides Function Rows() As List(Of ViewRecord)
            If _rows Is Nothing Then _rows = LoadRows()
            Return _rows
        End Function

        Private Function LoadRows() As List(Of ViewRecord)
            Dim ci = ObjectClassInfo
            Session.EnsureTable(ci)
            Dim b As New SqlBuilder(ci)
            Dim members As New List(Of XPMemberInfo)
            Dim exprs As New List(Of String)
            For Each p In Properties
                Dim m As XPMemberInfo = Nothing
                Dim op = TryCast(p.Property, OperandProperty)
                If op IsNot Nothing Then
                    exprs.Add(b.ResolvePath(op.PropertyName, m))
                    If m.IsReference Then
                        p.ValueType = m.StorageType
                    Else
                        p.ValueType = m.MemberType
                    End If
                Else
                    exprs.Add(b.Expr(p.Property))
                End If
                members.Add(m)
            Next
            Dim where = If(_criteria Is Nothing, Nothing, b.Condition(_criteria))
            Dim order = b.OrderBy(_sorting)
            Dim groups = Properties.Select(Function(p, i) If(p.Group, exprs(i), Nothing)).Where(Function(x) x IsNot Nothing).ToList()
            Dim sql = "SELECT " & String.Join(", ", exprs) & " FROM " & b.From() & If(where Is Nothing, "", " WHERE " & where) &
                      If(groups.Count = 0, "", " GROUP BY " & String.Join(", ", groups)) & If(order Is Nothing, "", " ORDER BY " & order)
            Dim result As New List(Of ViewRecord)
            For Each row In Session.ReadRows(sql, b.Parameters)
                For i = 0 To row.Length - 1
                    Dim m = members(i)
                    If m IsNot Nothing AndAlso Not m.IsReference AndAlso row(i) IsNot Nothing Then
                        row(i) = XPMemberInfo.ConvertTo(row(i), m.MemberType)
                    ElseIf m Is Nothing AndAlso row(i) IsNot Nothing AndAlso Properties(i).ValueType Is GetType(Object) Then
                        Properties(i).ValueType = row(i).GetType()
                    End If
                Next
                result.Add(New ViewRecord(row, Me))
            Next
            Return result
        End Function
    End Class

#End Region

#Region "XPDataView"

    Public Class DataViewProperty
        Public Sub New(name As String)
            Me.Name = name
        End Sub
        Public Sub New(name As String, valueType As Type)
            Me.Name = name
            Me.ValueType = valueType
        End Sub
        Public Property Name As String
        ''' <summary>Object unless given; LoadData sets it from the first non-null value when still Object.</summary>
        Public Property ValueType As Type = GetType(Object)
    End Class

    Public Class DataViewPropertiesCollection
        Inherits List(Of DataViewProperty)

        Public Overloads Sub Add([property] As DataViewProperty)
            MyBase.Add([property])
        End Sub

        Public Function Find(name As String) As DataViewProperty
            Return FirstOrDefault(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class DataViewRecord
        Inherits RowBase
        Friend Sub New(values As Object(), view As XPDataView)
            MyBase.New(values, Function() view.Properties.Select(Function(p) p.Name).ToList(), Function() view.Descriptors())
        End Sub
    End Class

    ''' <summary>Rows of a SelectedData (its last result set), the values taken by position as the properties.</summary>
    Public Class XPDataView
        Inherits RowListBase(Of DataViewRecord)

        Private ReadOnly _rows As New List(Of DataViewRecord)

        Public Sub New()
            Me.New(XPDictionary.Default)
        End Sub

        Public Sub New(dictionary As XPDictionary)
            Me.Dictionary = dictionary
        End Sub

        ''' <summary>Properties named after members of classInfo take the member's type (others Object).</summary>
        Public Sub New(dictionary As XPDictionary, classInfo As XPClassInfo, ParamArray properties As String())
            Me.New(dictionary)
            For Each name In If(properties, New String() {})
                Dim m = classInfo?.FindMember(name)
                AddProperty(name, If(m Is Nothing, GetType(Object), If(m.IsReference, m.StorageType, m.MemberType)))
            Next
        End Sub

        Public ReadOnly Property Dictionary As XPDictionary
        Public ReadOnly Property Properties As New DataViewPropertiesCollection()

        Public Function AddProperty(name As String, valueType As Type) As DataViewProperty
            Dim p As New DataViewProperty(name, valueType)
            Properties.Add(p)
            Return p
        End Function

        ''' <summary>One property per stored member of the class, in declaration order.</summary>
        Public Sub PopulateProperties(classInfo As XPClassInfo)
            Properties.Clear()
            For Each m As XPMemberInfo In classInfo.PersistentProperties
                AddProperty(m.Name, If(m.IsReference, m.StorageType, m.MemberType))
            Next
        End Sub

        Public Sub LoadData(data As SelectedData)
            _rows.Clear()
            If data Is Nothing OrElse data.ResultSet.Length = 0 Then Return
            For Each row In data.ResultSet(data.ResultSet.Length - 1).Rows
                Dim v(Properties.Count - 1) As Object
                For i = 0 To Math.Min(v.Length, row.Values.Length) - 1
                    Dim p = Properties(i)
                    Dim x = row.Values(i)
                    If x Is DBNull.Value Then x = Nothing
                    If x IsNot Nothing Then
                        If p.ValueType Is Nothing OrElse p.ValueType Is GetType(Object) Then
                            p.ValueType = x.GetType()
                        Else
                            Try
                                x = XPMemberInfo.ConvertTo(x, p.ValueType)
                            Catch ex As Exception When TypeOf ex Is InvalidCastException OrElse TypeOf ex Is FormatException
                            End Try
                        End If
                    End If
                    v(i) = x
                Next
                _rows.Add(New DataViewRecord(v, Me))
            Next
        End Sub

        Protected Overrides Function ColumnNames() As List(Of String)
            Return Properties.Select(Function(p) p.Name).ToList()
        End Function

        Protected Overrides Function ColumnTypes() As List(Of Type)
            Return Properties.Select(Function(p) p.ValueType).ToList()
        End Function

        Protected Overrides Function Rows() As List(Of DataViewRecord)
            Return _rows
        End Function
    End Class

#End Region

End Namespace
