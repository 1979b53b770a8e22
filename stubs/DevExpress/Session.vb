' Stand-in for DevExpress.Xpo.Session and UnitOfWork: identity map, loading, change tracking by comparing
' with loaded values, saving in one transaction, raw SQL through SqlServerStandIn.TSql.Rewrite. Our own code
' on PostgreSQL through Npgsql.
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpo.DB
Imports DevExpress.Xpo.Metadata
Imports Npgsql

Namespace DevExpress.Xpo

    Friend Class RefComparer
        Implements IEqualityComparer(Of Object)
        Public Shared ReadOnly Instance As New RefComparer()
        Public Shadows Function Equals(x As Object, y As Object) As Boolean Implements IEqualityComparer(Of Object).Equals
            Return x Is y
        End Function
        Public Shadows Function GetHashCode(obj As Object) As Integer Implements IEqualityComparer(Of Object).GetHashCode
            Return RuntimeHelpers.GetHashCode(obj)
        End Function
    End Class

    ''' <summary>Objects in insertion order, with fast membership by reference.</summary>
    Friend Class ObjectSet
        Implements IEnumerable(Of Object)
        Private ReadOnly _list As New List(Of Object)
        Private ReadOnly _set As New HashSet(Of Object)(RefComparer.Instance)
        Public Sub Add(o As Object)
            If _set.Add(o) Then _list.Add(o)
        End Sub
        Public Sub Remove(o As Object)
            If _set.Remove(o) Then _list.Remove(o)
        End Sub
        Public Function Contains(o As Object) As Boolean
            Return o IsNot Nothing AndAlso _set.Contains(o)
        End Function
        Public Sub Clear()
            _list.Clear()
            _set.Clear()
        End Sub
        Public Function GetEnumerator() As IEnumerator(Of Object) Implements IEnumerable(Of Object).GetEnumerator
            Return _list.ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' A plain Session writes an object on Save/Delete; a UnitOfWork keeps changes until CommitChanges.
    ''' Objects loaded once stay the same instances (identity map) until DropIdentityMap.
    ''' </summary>
    Public Class Session
        Implements IDisposable

        Private ReadOnly _identity As New Dictionary(Of XPClassInfo, Dictionary(Of Object, Object))
        Private ReadOnly _snapshots As New Dictionary(Of Object, Object())(RefComparer.Instance)
        Private ReadOnly _new As New ObjectSet()
        Private ReadOnly _deleted As New ObjectSet()
        Private ReadOnly _marked As New HashSet(Of Object)(RefComparer.Instance)
        <ThreadStatic> Private Shared _loading As Integer

        Public Sub New()
            Me.New(XpoDefault.DataLayer)
        End Sub

        Public Sub New(layer As IDataLayer)
            If layer Is Nothing Then Throw New InvalidOperationException("XpoDefault.DataLayer is not set: call XpoDefault.GetDataLayer first.")
            DataLayer = layer
        End Sub

        Public ReadOnly Property DataLayer As IDataLayer

        Public ReadOnly Property Dictionary As XPDictionary
            Get
                Return DataLayer.Dictionary
            End Get
        End Property

        Public Property TrackPropertiesModifications As Boolean?
        Public Property OptimisticLockingReadBehavior As OptimisticLockingReadBehavior
        ''' <summary>
        ''' These three settings are only stored: nothing in this session reads them. In XPO they
        ''' change how property changes are tracked and how locking conflicts are detected when
        ''' reading and saving.
        ''' </summary>
        Public Property LockingOption As LockingOption

        Private ReadOnly Property Layer As PgDataLayer
            Get
                Return DirectCast(DataLayer, PgDataLayer)
            End Get
        End Property

        Public Function GetClassInfo(Of ClassType)() As XPClassInfo
            Return Dictionary.GetClassInfo(GetType(ClassType))
        End Function

        Public Function GetClassInfo(classType As Type) As XPClassInfo
            Return Dictionary.GetClassInfo(classType)
        End Function

        Public Function GetClassInfo(theObject As Object) As XPClassInfo
            Return Dictionary.GetClassInfo(theObject.GetType())
        End Function

        ''' <summary>Creates every table (and missing column) of the given persistent classes.</summary>
        Public Sub UpdateSchema(ParamArray types As Type())
            For Each t In types
                Layer.EnsureTable(GetClassInfo(t), True)
            Next
        End Sub

        Friend Sub EnsureTable(ci As XPClassInfo)
            Layer.EnsureTable(ci, False)
        End Sub

#Region "Object states"

        ''' <summary>Called by PersistentBase's constructor: a new object, unless the session is loading it.</summary>
        Friend Sub RegisterConstructed(obj As PersistentBase)
            If _loading > 0 Then Return
            Dim ci = GetClassInfo(obj)
            If Not ci.IsPersistent Then Return
            Dim k = ci.KeyProperty
            If k IsNot Nothing AndAlso k.IsAutoGenerate AndAlso k.MemberType Is GetType(Guid) AndAlso Guid.Empty.Equals(k.GetValue(obj)) Then k.SetValue(obj, Guid.NewGuid())
            _new.Add(obj)
        End Sub

        Public Function IsNewObject(theObject As Object) As Boolean
            Return _new.Contains(theObject)
        End Function

        Friend Function IsObjectMarkedDeleted(theObject As Object) As Boolean
            Return _deleted.Contains(theObject)
        End Function

        Private Function IdentityOf(ci As XPClassInfo) As Dictionary(Of Object, Object)
            Dim map As Dictionary(Of Object, Object) = Nothing
            If Not _identity.TryGetValue(ci, map) Then
                map = New Dictionary(Of Object, Object)
                _identity(ci) = map
            End If
            Return map
        End Function

        Private Shared Function NormalKey(ci As XPClassInfo, key As Object) As Object
            If key Is Nothing OrElse key Is DBNull.Value Then Return Nothing
            If TypeOf key Is PersistentBase Then key = SqlBuilder.KeyOf(key)
            Return XPMemberInfo.ConvertTo(key, ci.KeyProperty.MemberType)
        End Function

        ''' <summary>Objects of the class known to the session (loaded or new, not deleted).</summary>
        Friend Function ObjectsInSession(ci As XPClassInfo) As IEnumerable(Of Object)
            Dim loaded = IdentityOf(ci).Values
            Return loaded.Concat(_new.Where(Function(o) o.GetType() Is ci.ClassType)).Where(Function(o) Not IsObjectMarkedDeleted(o)).ToList()
        End Function

        ''' <summary>The values as the columns store them (reference: key; Boolean 0/1; enum integer).</summary>
        Friend Shared Function StoredValues(ci As XPClassInfo, obj As Object) As Object()
            Return ci.Columns.Select(Function(m) SqlBuilder.StorageValue(m, m.GetValue(obj))).ToArray()
        End Function

        Private Shared Function SameValue(a As Object, b As Object) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            If TypeOf a Is Byte() AndAlso TypeOf b Is Byte() Then Return DirectCast(a, Byte()).SequenceEqual(DirectCast(b, Byte()))
            Return a.Equals(b)
        End Function

        Private Function IsModified(obj As Object) As Boolean
            Dim snap As Object() = Nothing
            If Not _snapshots.TryGetValue(obj, snap) Then Return False
            Dim now = StoredValues(GetClassInfo(obj), obj)
            For i = 0 To now.Length - 1
                If Not SameValue(now(i), snap(i)) Then Return True
            Next
            Return False
        End Function

        ''' <summary>New objects, changed loaded objects and objects passed to Save, not yet written.</summary>
        Public Function GetObjectsToSave() As ICollection
            Dim result As New List(Of Object)
            result.AddRange(_new.Where(Function(o) Not IsObjectMarkedDeleted(o)))
            For Each obj In _snapshots.Keys
                If Not IsObjectMarkedDeleted(obj) AndAlso (_marked.Contains(obj) OrElse IsModified(obj)) Then result.Add(obj)
            Next
            Return result
        End Function

        Public Function GetObjectsToDelete() As ICollection
            Return _deleted.ToList()
        End Function

        ''' <summary>Forgets every loaded object: later loads give new instances with the stored values.</summary>
        Public Sub DropIdentityMap()
            _identity.Clear()
            _snapshots.Clear()
            _marked.Clear()
        End Sub

#End Region

#Region "Loading"

        Friend Shared Function CreateInstance(t As Type, session As Session) As Object
            _loading += 1
            Try
                Dim ctor = t.GetConstructor(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {GetType(Session)}, Nothing)
                If ctor IsNot Nothing Then Return ctor.Invoke({session})
                Dim obj = Activator.CreateInstance(t, True)
                If TypeOf obj Is PersistentBase Then DirectCast(obj, PersistentBase).SetSession(session)
                Return obj
            Finally
                _loading -= 1
            End Try
        End Function

        Private Structure PendingReference
            Public Obj As Object
            Public Member As XPMemberInfo
            Public Key As Object
            Public Index As Integer
        End Structure

        ''' <summary>
        ''' Objects from rows whose values follow columns. Known objects (by key) are taken from the identity
        ''' map unchanged; references are resolved in batches, one query per referenced class.
        ''' </summary>
        Friend Function Materialize(ci As XPClassInfo, columns As List(Of XPMemberInfo), rows As List(Of Object())) As List(Of Object)
            Dim result As New List(Of Object)
            Dim pending As New List(Of PendingReference)
            Dim keyIndex = If(ci.KeyProperty Is Nothing OrElse Not ci.IsPersistent, -1, columns.IndexOf(ci.KeyProperty))
            Dim map = IdentityOf(ci)
            For Each row In rows
                Dim key As Object = Nothing
                If keyIndex >= 0 Then
                    key = NormalKey(ci, row(keyIndex))
                    Dim known As Object = Nothing
                    If key IsNot Nothing AndAlso map.TryGetValue(key, known) Then
                        result.Add(known)
                        Continue For
                    End If
                End If
                Dim obj = CreateInstance(ci.ClassType, Me)
                Dim refIndexes As New List(Of Integer)
                For i = 0 To Math.Min(columns.Count, row.Length) - 1
                    Dim m = columns(i)
                    If m.IsReference Then
                        Dim rk = row(i)
                        Dim index = ci.Columns.IndexOf(m)
                        refIndexes.Add(index)
                        If rk IsNot Nothing Then pending.Add(New PendingReference With {.Obj = obj, .Member = m, .Key = rk, .Index = index})
                    Else
                        m.SetValue(obj, row(i))
                    End If
                Next
                If key IsNot Nothing Then
                    map(key) = obj
                    Dim sv = StoredValues(ci, obj)
                    ' Reference columns start as Nothing; set when the referenced object is found.
                    For Each i In refIndexes
                        sv(i) = Nothing
                    Next
                    _snapshots(obj) = sv
                End If
                result.Add(obj)
            Next
            ResolveReferences(pending)
            Return result.Where(Function(o) Not IsObjectMarkedDeleted(o)).ToList()
        End Function

        Private Sub ResolveReferences(pending As List(Of PendingReference))
            For Each group In pending.GroupBy(Function(p) p.Member.ReferenceType)
                Dim rci = group.Key
                Dim map = IdentityOf(rci)
                Dim missing = group.Select(Function(p) NormalKey(rci, p.Key)).Where(Function(k) k IsNot Nothing AndAlso Not map.ContainsKey(k)).Distinct().ToList()
                If missing.Count > 0 Then LoadByKeys(rci, missing)
                For Each p In group
                    Dim target As Object = Nothing
                    Dim k = NormalKey(rci, p.Key)
                    If k Is Nothing OrElse Not map.TryGetValue(k, target) Then Continue For ' a dangling key reads as Nothing
                    p.Member.SetValue(p.Obj, target)
                    Dim snap As Object() = Nothing
                    If _snapshots.TryGetValue(p.Obj, snap) Then snap(p.Index) = k
                Next
            Next
        End Sub

        Private Sub LoadByKeys(ci As XPClassInfo, keys As List(Of Object))
            EnsureTable(ci)
            Dim b As New SqlBuilder(ci)
            Dim arr = Array.CreateInstance(ci.KeyProperty.StorageType, keys.Count)
            For i = 0 To keys.Count - 1
                arr.SetValue(SqlBuilder.StorageValue(ci.KeyProperty, keys(i)), i)
            Next
            Dim sql = "SELECT " & String.Join(", ", ci.Columns.Select(Function(m) b.Column(m))) & " FROM " & b.From() &
                      " WHERE " & b.Column(ci.KeyProperty) & " = ANY(" & b.AddParam(arr) & ")"
            Materialize(ci, ci.Columns, ReadRows(sql, b.Parameters))
        End Sub

        ''' <summary>Objects of the class meeting the criteria, in the given order (top = 0: all).</summary>
        Friend Function LoadObjects(ci As XPClassInfo, criteria As CriteriaOperator, sorting As IEnumerable(Of SortProperty), Optional top As Integer = 0) As List(Of Object)
            If Not ci.IsPersistent Then Return New List(Of Object)
            EnsureTable(ci)
            Dim b As New SqlBuilder(ci)
            Dim sql = b.SelectSql(ci.Columns, criteria, sorting, top)
            Return Materialize(ci, ci.Columns, ReadRows(sql, b.Parameters))
        End Function

        Public Function GetObjectByKey(Of ClassType)(id As Object) As ClassType
            Return DirectCast(GetObjectByKey(GetType(ClassType), id), ClassType)
        End Function

        Public Function GetObjectByKey(classType As Type, key As Object) As Object
            Dim ci = GetClassInfo(classType)
            If ci.KeyProperty Is Nothing Then Return Nothing
            Dim k = NormalKey(ci, key)
            If k Is Nothing Then Return Nothing
            Dim known As Object = Nothing
            If IdentityOf(ci).TryGetValue(k, known) Then Return If(IsObjectMarkedDeleted(known), Nothing, known)
            Dim found = _new.FirstOrDefault(Function(o) o.GetType() Is classType AndAlso k.Equals(NormalKey(ci, ci.KeyProperty.GetValue(o))))
            If found IsNot Nothing Then Return found
            Return LoadObjects(ci, New BinaryOperator(New OperandProperty(ci.KeyProperty.Name), New OperandValue(k), BinaryOperatorType.Equal), Nothing).FirstOrDefault()
        End Function

        Public Function FindObject(Of ClassType)(criteria As CriteriaOperator) As ClassType
            Return DirectCast(FindObject(GetType(ClassType), criteria), ClassType)
        End Function

        Public Function FindObject(classType As Type, criteria As CriteriaOperator) As Object
            Return LoadObjects(GetClassInfo(classType), criteria, Nothing, 1).FirstOrDefault()
        End Function

        ''' <summary>Reads the object's stored values again (a new object is left as it is).</summary>
        Public Sub Reload(theObject As Object)
            Dim ci = GetClassInfo(theObject)
            If Not _snapshots.ContainsKey(theObject) Then Return
            Dim b As New SqlBuilder(ci)
            Dim sql = b.SelectSql(ci.Columns, New BinaryOperator(New OperandProperty(ci.KeyProperty.Name), New OperandValue(ci.GetId(theObject)), BinaryOperatorType.Equal), Nothing, 1)
            Dim rows = ReadRows(sql, b.Parameters)
            If rows.Count = 0 Then Return
            Dim pending As New List(Of PendingReference)
            Dim snap = _snapshots(theObject)
            For i = 0 To ci.Columns.Count - 1
                Dim m = ci.Columns(i)
                If m.IsReference Then
                    m.SetValue(theObject, Nothing)
                    snap(i) = Nothing
                    If rows(0)(i) IsNot Nothing Then pending.Add(New PendingReference With {.Obj = theObject, .Member = m, .Key = rows(0)(i), .Index = i})
                Else
                    m.SetValue(theObject, rows(0)(i))
                    snap(i) = SqlBuilder.StorageValue(m, m.GetValue(theObject))
                End If
            Next
            ResolveReferences(pending)
            For Each c In DirectCast(theObject, PersistentBase).AssociationCollections.Values
                c.Reload()
            Next
        End Sub

#End Region

#Region "Saving"

        ''' <summary>Unit of work: the object (or each object of a collection) is written on CommitChanges. Plain session: now.</summary>
        Public Overridable Sub Save(theObject As Object)
            If theObject Is Nothing Then Return
            If Not TypeOf theObject Is PersistentBase AndAlso TypeOf theObject Is IEnumerable Then
                For Each o In DirectCast(theObject, IEnumerable).Cast(Of Object).ToList()
                    Save(o)
                Next
                Return
            End If
            If TypeOf Me Is UnitOfWork Then
                If _snapshots.ContainsKey(theObject) Then _marked.Add(theObject)
                Return
            End If
            ' The object and the new objects it refers to.
            Dim toSave As New List(Of Object)
            CollectNewReferences(theObject, toSave)
            Flush(toSave, New List(Of Object))
        End Sub

        Private Sub CollectNewReferences(obj As Object, into As List(Of Object))
            If obj Is Nothing OrElse into.Contains(obj, RefComparer.Instance) Then Return
            into.Add(obj)
            For Each m In GetClassInfo(obj).Columns.Where(Function(x) x.IsReference)
                Dim r = m.GetValue(obj)
                If r IsNot Nothing AndAlso IsNewObject(r) Then CollectNewReferences(r, into)
            Next
        End Sub

        ''' <summary>Unit of work: deleted on CommitChanges. Plain session: deleted now.</summary>
        Public Overridable Sub Delete(theObject As Object)
            If theObject Is Nothing Then Return
            If Not TypeOf theObject Is PersistentBase AndAlso TypeOf theObject Is IEnumerable Then
                For Each o In DirectCast(theObject, IEnumerable).Cast(Of Object).ToList()
                    Delete(o)
                Next
                Return
            End If
            If IsObjectMarkedDeleted(theObject) Then Return
            If IsNewObject(theObject) Then
                _new.Remove(theObject)
                Return
            End If
            If Not _snapshots.ContainsKey(theObject) Then Return
            _deleted.Add(theObject)
            If Not TypeOf Me Is UnitOfWork Then Flush(New List(Of Object), New List(Of Object) From {theObject})
        End Sub

        ''' <summary>Everything pending, in one transaction.</summary>
        Friend Sub CommitAll()
            Dim toSave = _new.Where(Function(o) Not IsObjectMarkedDeleted(o)).ToList()
            toSave.AddRange(_snapshots.Keys.Where(Function(o) Not IsObjectMarkedDeleted(o)))
            Flush(toSave, _deleted.ToList())
        End Sub

        ''' <summary>Forgets new objects and deletions; changed loaded objects get their loaded values back.</summary>
        Friend Sub DropAll()
            _new.Clear()
            _deleted.Clear()
            _marked.Clear()
            For Each pair In _snapshots.ToList()
                Dim ci = GetClassInfo(pair.Key)
                Dim now = StoredValues(ci, pair.Key)
                For i = 0 To now.Length - 1
                    If SameValue(now(i), pair.Value(i)) Then Continue For
                    Dim m = ci.Columns(i)
                    m.SetValue(pair.Key, If(m.IsReference, GetObjectByKey(m.MemberType, pair.Value(i)), pair.Value(i)))
                Next
            Next
        End Sub

        ''' <summary>Orders objects so that an object comes after the objects (of the set) it refers to.</summary>
        Private Function DependencyOrder(objects As List(Of Object)) As List(Of Object)
            Dim setOf As New HashSet(Of Object)(objects, RefComparer.Instance)
            Dim done As New HashSet(Of Object)(RefComparer.Instance)
            Dim result As New List(Of Object)
            Dim visit As Action(Of Object) = Nothing
            visit = Sub(o)
                        If Not done.Add(o) Then Return
                        For Each m In GetClassInfo(o).Columns.Where(Function(x) x.IsReference)
                            Dim r = m.GetValue(o)
                            If r IsNot Nothing AndAlso setOf.Contains(r) Then visit(r)
                        Next
                        result.Add(o)
                    End Sub
            objects.ForEach(visit)
            Return result
        End Function

        Private Sub Flush(toSave As List(Of Object), toDelete As List(Of Object))
            Dim inserts = DependencyOrder(toSave.Where(Function(o) IsNewObject(o)).ToList())
            Dim updates As New List(Of Tuple(Of Object, Object()))
            For Each o In toSave.Where(Function(x) _snapshots.ContainsKey(x))
                If IsModified(o) Then updates.Add(Tuple.Create(o, _snapshots(o)))
            Next
            Dim deletes = DependencyOrder(toDelete)
            deletes.Reverse()
            If inserts.Count = 0 AndAlso updates.Count = 0 AndAlso deletes.Count = 0 Then
                _marked.Clear()
                Return
            End If
            For Each ci In inserts.Concat(deletes).Concat(updates.Select(Function(u) u.Item1)).Select(Function(o) GetClassInfo(o)).Distinct()
                EnsureTable(ci)
            Next
            Dim generated As New List(Of Object)
            Using c = Layer.Open(), tx = c.BeginTransaction()
                Try
                    For Each o In inserts
                        If Insert(c, tx, o) Then generated.Add(o)
                    Next
                    For Each u In updates
                        Update(c, tx, u.Item1, u.Item2)
                    Next
                    For Each o In deletes
                        Dim ci = GetClassInfo(o)
                        ' Rows are always removed with DELETE. No GCRecord column is set, so the
                        ' deferred deletion that XPO applies by default to classes derived from
                        ' XPCustomObject does not happen here.
                        Exec(c, tx, "DELETE FROM " & ci.SqlTable & " WHERE " & ci.KeyProperty.SqlColumn & " = @p0", {SqlBuilder.StorageValue(ci.KeyProperty, ci.GetId(o))})
                    Next
                    tx.Commit()
                Catch
                    tx.Rollback()
                    For Each o In generated
                        Dim k = GetClassInfo(o).KeyProperty
                        k.SetValue(o, Nothing)
                    Next
                    Throw
                End Try
            End Using
            For Each o In inserts
                _new.Remove(o)
                Dim ci = GetClassInfo(o)
                IdentityOf(ci)(NormalKey(ci, ci.GetId(o))) = o
                _snapshots(o) = StoredValues(ci, o)
            Next
            For Each u In updates
                _snapshots(u.Item1) = StoredValues(GetClassInfo(u.Item1), u.Item1)
            Next
            For Each o In deletes
                Dim ci = GetClassInfo(o)
                IdentityOf(ci).Remove(NormalKey(ci, ci.GetId(o)))
                _snapshots.Remove(o)
                _deleted.Remove(o)
            Next
            _marked.Clear()
        End Sub

        ''' <summary>Inserts the object; True when the database generated its key.</summary>
        Private Function Insert(c As NpgsqlConnection, tx As NpgsqlTransaction, obj As Object) As Boolean
            Dim ci = GetClassInfo(obj)
            Dim k = ci.KeyProperty
            Dim values = StoredValues(ci, obj)
            Dim cols As New List(Of String)
            Dim params As New List(Of Object)
            Dim identity = False
            For i = 0 To ci.Columns.Count - 1
                Dim m = ci.Columns(i)
                If m Is k AndAlso m.IsAutoGenerate AndAlso m.MemberType IsNot GetType(Guid) AndAlso (values(i) Is Nothing OrElse Convert.ToInt64(values(i)) = 0) Then
                    identity = True
                    Continue For
                End If
                If m Is k AndAlso m.IsAutoGenerate AndAlso Guid.Empty.Equals(values(i)) Then
                    values(i) = Guid.NewGuid()
                    m.SetValue(obj, values(i))
                End If
                cols.Add(m.SqlColumn)
                params.Add(values(i))
            Next
            Dim sql = "INSERT INTO " & ci.SqlTable & If(cols.Count = 0, " DEFAULT VALUES", " (" & String.Join(", ", cols) & ") VALUES (" &
                      String.Join(", ", params.Select(Function(p, i) "@p" & i)) & ")") & If(identity, " RETURNING " & k.SqlColumn, "")
            Using cmd = MakeCommand(c, tx, sql, params)
                If identity Then
                    k.SetValue(obj, cmd.ExecuteScalar())
                Else
                    cmd.ExecuteNonQuery()
                End If
            End Using
            Return identity
        End Function

        ''' <summary>
        ''' The row is matched by its loaded key only, with no optimistic-lock column in the WHERE
        ''' clause. A row changed meanwhile by another session is overwritten without error, whereas
        ''' XPO by default compares an OptimisticLockField and throws a LockingException on a
        ''' conflict.
        ''' </summary>
        Private Sub Update(c As NpgsqlConnection, tx As NpgsqlTransaction, obj As Object, snapshot As Object())
            Dim ci = GetClassInfo(obj)
            Dim values = StoredValues(ci, obj)
            Dim sets As New List(Of String)
            Dim params As New List(Of Object)
            For i = 0 To values.Length - 1
                If SameValue(values(i), snapshot(i)) Then Continue For
                params.Add(values(i))
                sets.Add(ci.Columns(i).SqlColumn & " = @p" & (params.Count - 1))
            Next
            params.Add(SqlBuilder.StorageValue(ci.KeyProperty, snapshot(ci.Columns.IndexOf(ci.KeyProperty))))
            Exec(c, tx, "UPDATE " & ci.SqlTable & " SET " & String.Join(", ", sets) & " WHERE " & ci.KeyProperty.SqlColumn & " = @p" & (params.Count - 1), params)
        End Sub

#End Region

#Region "SQL"

        Private Shared Function MakeCommand(c As NpgsqlConnection, tx As NpgsqlTransaction, sql As String, params As IEnumerable(Of Object)) As NpgsqlCommand
            Dim cmd As New NpgsqlCommand(sql, c, tx)
            Dim i = 0
            For Each v In If(params, New Object() {})
                If TypeOf v Is OperandValue Then v = DirectCast(v, OperandValue).Value
                If TypeOf v Is PersistentBase Then v = SqlBuilder.KeyOf(v)
                If TypeOf v Is [Enum] Then v = Convert.ToInt32(v)
                cmd.Parameters.AddWithValue("p" & i, If(v, DBNull.Value))
                i += 1
            Next
            SqlServerStandIn.TSql.PrepareParameters(cmd.Parameters)
            Return cmd
        End Function

        Private Shared Sub Exec(c As NpgsqlConnection, tx As NpgsqlTransaction, sql As String, params As IEnumerable(Of Object))
            Using cmd = MakeCommand(c, tx, sql, params)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Private Shared Function RowValues(r As NpgsqlDataReader) As Object()
            Dim v(r.FieldCount - 1) As Object
            r.GetValues(v)
            For i = 0 To v.Length - 1
                If v(i) Is DBNull.Value Then v(i) = Nothing
            Next
            Return v
        End Function

        Friend Function ReadRows(sql As String, params As IEnumerable(Of Object)) As List(Of Object())
            Dim rows As New List(Of Object())
            Using c = Layer.Open(), cmd = MakeCommand(c, Nothing, sql, params), r = cmd.ExecuteReader()
                While r.Read()
                    rows.Add(RowValues(r))
                End While
            End Using
            Return rows
        End Function

        Private Shared Function Rewrite(sql As String) As String
            Return SqlServerStandIn.TSql.Rewrite(sql)
        End Function

        ''' <summary>Runs T-SQL (rewritten for PostgreSQL) with @p0, @p1, ... bound to the parameters.</summary>
        Public Function ExecuteQuery(sql As String, parameters As QueryParameterCollection) As SelectedData
            ' Unlike XPO, which hands the SQL text to the connection provider unchanged, this
            ' session passes every raw query through TSql.Rewrite first. SQL already written for
            ' PostgreSQL is therefore rewritten as well.
            Dim rows = ReadRows(Rewrite(sql), If(parameters, New QueryParameterCollection()).Cast(Of Object)())
            Return New SelectedData(New SelectStatementResult(rows.Select(Function(v) New SelectStatementResultRow(v))))
        End Function

        Public Function ExecuteQuery(sql As String) As SelectedData
            Return ExecuteQuery(sql, Nothing)
        End Function

        ''' <summary>Result set 0: one row per column (name, PostgreSQL type, DBColumnType name); result set 1: the rows.</summary>
        Public Function ExecuteQueryWithMetadata(sql As String) As SelectedData
            Dim meta As New List(Of SelectStatementResultRow)
            Dim rows As New List(Of SelectStatementResultRow)
            Using c = Layer.Open(), cmd = MakeCommand(c, Nothing, Rewrite(sql), Nothing), r = cmd.ExecuteReader()
                For i = 0 To r.FieldCount - 1
                    meta.Add(New SelectStatementResultRow({r.GetName(i), r.GetDataTypeName(i), DBColumn.GetColumnType(r.GetFieldType(i)).ToString()}))
                Next
                While r.Read()
                    rows.Add(New SelectStatementResultRow(RowValues(r)))
                End While
            End Using
            Return New SelectedData(New SelectStatementResult(meta), New SelectStatementResult(rows))
        End Function

        ''' <summary>The first column of the first row; Nothing for no row or NULL.</summary>
        Public Function ExecuteScalar(sql As String) As Object
            Using c = Layer.Open(), cmd = MakeCommand(c, Nothing, Rewrite(sql), Nothing)
                Dim v = cmd.ExecuteScalar()
                Return If(v Is DBNull.Value, Nothing, v)
            End Using
        End Function

        Public Function ExecuteNonQuery(sql As String) As Integer
            Using c = Layer.Open(), cmd = MakeCommand(c, Nothing, Rewrite(sql), Nothing)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>Objects of T from the rows of the query, the columns taken by position as T's members in declaration order.</summary>
        Public Function GetObjectsFromQuery(Of T)(sql As String) As ICollection(Of T)
            Return ObjectsFromRows(Of T)(ReadRows(Rewrite(sql), Nothing))
        End Function

        ''' <summary>Runs the stored procedure as the PostgreSQL function of that name: select * from name(@p0, ...).</summary>
        Public Function GetObjectsFromSproc(Of T)(sprocName As String, ParamArray parameters As OperandValue()) As ICollection(Of T)
            Dim ps = If(parameters, New OperandValue() {})
            ' The name is lower-cased and called as a set-returning function in a SELECT. XPO
            ' instead executes a stored procedure of that name through the provider.
            Dim sql = "SELECT * FROM " & sprocName.ToLowerInvariant() & "(" & String.Join(", ", ps.Select(Function(p, i) "@p" & i)) & ")"
            Return ObjectsFromRows(Of T)(ReadRows(Rewrite(sql), ps.Cast(Of Object)()))
        End Function

        Private Function ObjectsFromRows(Of T)(rows As List(Of Object())) As ICollection(Of T)
            Dim ci = GetClassInfo(GetType(T))
            Dim columns = ci.Columns
            If Not ci.IsPersistent OrElse Not GetType(PersistentBase).IsAssignableFrom(ci.ClassType) Then
                ' Plain objects: not tracked by the session.
                Dim result As New List(Of T)
                For Each row In rows
                    Dim obj = CreateInstance(GetType(T), Me)
                    For i = 0 To Math.Min(columns.Count, row.Length) - 1
                        columns(i).SetValue(obj, If(columns(i).IsReference, GetObjectByKey(columns(i).MemberType, row(i)), row(i)))
                    Next
                    result.Add(DirectCast(obj, T))
                Next
                Return result
            End If
            Return Materialize(ci, columns, rows).Cast(Of T)().ToList()
        End Function

#End Region

        Public Overridable Sub Dispose() Implements IDisposable.Dispose
            _identity.Clear()
            _snapshots.Clear()
            _new.Clear()
            _deleted.Clear()
            _marked.Clear()
        End Sub
    End Class

    Public Class UnitOfWork
        Inherits Session

        Private ReadOnly _disposeOnDisconnect As IDisposable()

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(layer As IDataLayer, ParamArray disposeOnDisconnect As IDisposable())
            MyBase.New(layer)
            _disposeOnDisconnect = disposeOnDisconnect
        End Sub

        ''' <summary>Writes new, changed and deleted objects in one transaction (referenced objects first).</summary>
        Public Sub CommitChanges()
            CommitAll()
        End Sub

        Public Sub DropChanges()
            DropAll()
        End Sub

        Public Overrides Sub Dispose()
            MyBase.Dispose()
            If _disposeOnDisconnect IsNot Nothing Then
                For Each d In _disposeOnDisconnect
                    d?.Dispose()
                Next
            End If
        End Sub
    End Class

End Namespace
