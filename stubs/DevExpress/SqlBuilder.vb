' Part of the DevExpress.Xpo stand-in: turns criteria and sorting over a persistent class into PostgreSQL
' (LEFT JOINs for reference paths, EXISTS for ContainsOperator, values as @p parameters). Our own code.
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpo.DB
Imports DevExpress.Xpo.Metadata

Namespace DevExpress.Xpo

    Friend Class SqlBuilder
        Public ReadOnly Parameters As List(Of Object)
        Public ReadOnly ClassInfo As XPClassInfo
        Public ReadOnly [Alias] As String
        Private ReadOnly _joins As New List(Of String)
        Private ReadOnly _joined As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _counter As Integer()

        Public Sub New(ci As XPClassInfo)
            Me.New(ci, New List(Of Object), New Integer() {0})
        End Sub

        Private Sub New(ci As XPClassInfo, parameters As List(Of Object), counter As Integer())
            ClassInfo = ci
            Me.Parameters = parameters
            _counter = counter
            [Alias] = NextAlias()
        End Sub

        Private Function NextAlias() As String
            Dim a = "t" & _counter(0)
            _counter(0) += 1
            Return a
        End Function

        Public Function AddParam(value As Object) As String
            If TypeOf value Is PersistentBase Then value = KeyOf(value)
            If TypeOf value Is [Enum] Then value = Convert.ToInt32(value)
            Parameters.Add(value)
            Return "@p" & (Parameters.Count - 1)
        End Function

        ''' <summary>FROM clause with the joins collected so far (build it after the other clauses).</summary>
        Public Function From() As String
            Return ClassInfo.SqlTable & " " & [Alias] & If(_joins.Count = 0, "", " " & String.Join(" ", _joins))
        End Function

        Public Function Column(m As XPMemberInfo) As String
            Return [Alias] & "." & m.SqlColumn
        End Function

        ''' <summary>SELECT of the given columns of the class, with optional criteria, sorting and row limit.</summary>
        Public Function SelectSql(columns As IEnumerable(Of XPMemberInfo), criteria As CriteriaOperator, sorting As IEnumerable(Of SortProperty), top As Integer) As String
            Dim cols = String.Join(", ", columns.Select(Function(m) Column(m)))
            Dim where = If(criteria Is Nothing, Nothing, Condition(criteria))
            Dim order = OrderBy(sorting)
            Return "SELECT " & cols & " FROM " & From() & If(where Is Nothing, "", " WHERE " & where) &
                   If(order Is Nothing, "", " ORDER BY " & order) & If(top > 0, " LIMIT " & top, "")
        End Function

        Public Function OrderBy(sorting As IEnumerable(Of SortProperty)) As String
            If sorting Is Nothing Then Return Nothing
            Dim parts = sorting.Where(Function(s) s IsNot Nothing AndAlso s.Property IsNot Nothing).
                Select(Function(s) Expr(s.Property) & If(s.Direction = SortingDirection.Descending, " DESC NULLS LAST", " ASC NULLS FIRST")).ToList()
            Return If(parts.Count = 0, Nothing, String.Join(", ", parts))
        End Function

        Public Shared Function KeyOf(obj As Object) As Object
            If obj Is Nothing Then Return Nothing
            Dim ci = XPDictionary.Default.GetClassInfo(obj.GetType())
            Return If(ci.KeyProperty Is Nothing, Nothing, ci.KeyProperty.GetValue(obj))
        End Function

        ''' <summary>A value as stored in member m's column (reference: key; Boolean: 0/1; enum: integer).</summary>
        Public Shared Function StorageValue(m As XPMemberInfo, value As Object) As Object
            If IsNullValue(value) Then Return Nothing
            If TypeOf value Is PersistentBase Then value = KeyOf(value)
            If value Is Nothing Then Return Nothing
            If m Is Nothing Then Return value
            Return XPMemberInfo.ConvertTo(value, m.StorageType)
        End Function

        ''' <summary>Nothing, DBNull, and Date.MinValue (a Date never set is stored as NULL, read back as MinValue).</summary>
        Public Shared Function IsNullValue(value As Object) As Boolean
            Return value Is Nothing OrElse value Is DBNull.Value OrElse (TypeOf value Is Date AndAlso CDate(value) = Date.MinValue)
        End Function

        ' ---- paths ----

        ''' <summary>SQL of a property path (joining references on the way) and the member it ends at.</summary>
        Public Function ResolvePath(path As String, ByRef member As XPMemberInfo) As String
            Dim parts = path.Split("."c)
            Dim ci = ClassInfo
            Dim a = [Alias]
            Dim prefix = ""
            For i = 0 To parts.Length - 1
                Dim m = ci.FindMember(parts(i))
                If m Is Nothing Then Throw New InvalidOperationException("Class " & ci.ClassType.Name & " has no member " & parts(i) & " (criteria path " & path & ")")
                If i = parts.Length - 1 Then
                    member = m
                    If Not m.IsPersistent Then Throw New InvalidOperationException("Member " & m.ToString() & " is not stored (criteria path " & path & ")")
                    Return a & "." & m.SqlColumn
                End If
                If Not m.IsReference Then Throw New InvalidOperationException("Member " & m.ToString() & " is not a reference (criteria path " & path & ")")
                Dim rci = m.ReferenceType
                ' Parent.Key is the reference column itself.
                If i = parts.Length - 2 AndAlso rci.KeyProperty IsNot Nothing AndAlso String.Equals(rci.KeyProperty.Name, parts(i + 1), StringComparison.OrdinalIgnoreCase) Then
                    member = rci.KeyProperty
                    Return a & "." & m.SqlColumn
                End If
                Dim key = prefix & parts(i)
                Dim ja As String = Nothing
                If Not _joined.TryGetValue(key, ja) Then
                    ja = NextAlias()
                    _joined(key) = ja
                    _joins.Add("LEFT JOIN " & rci.SqlTable & " " & ja & " ON " & ja & "." & rci.KeyProperty.SqlColumn & " = " & a & "." & m.SqlColumn)
                End If
                a = ja
                ci = rci
                prefix = key & "."
            Next
            Throw New InvalidOperationException("Empty criteria path")
        End Function

        ' ---- expressions ----

        Private Function MemberOf(op As CriteriaOperator) As XPMemberInfo
            Dim p = TryCast(op, OperandProperty)
            If p Is Nothing Then Return Nothing
            Dim m As XPMemberInfo = Nothing
            ResolvePath(p.PropertyName, m)
            Return m
        End Function

        ''' <summary>A value expression; hint is the member a value is compared with (for its conversion).</summary>
        Public Function Expr(op As CriteriaOperator, Optional hint As XPMemberInfo = Nothing) As String
            Select Case True
                Case op Is Nothing
                    Return "NULL"
                Case TypeOf op Is OperandProperty
                    Dim m As XPMemberInfo = Nothing
                    Return ResolvePath(DirectCast(op, OperandProperty).PropertyName, m)
                Case TypeOf op Is OperandValue
                    Dim v = DirectCast(op, OperandValue).Value
                    If v Is Nothing OrElse v Is DBNull.Value Then Return "NULL"
                    If hint IsNot Nothing Then Return AddParam(StorageValue(hint, v))
                    If TypeOf v Is Boolean Then v = If(CBool(v), 1, 0)
                    Return AddParam(v)
                Case TypeOf op Is BinaryOperator AndAlso DirectCast(op, BinaryOperator).OperatorType >= BinaryOperatorType.Plus
                    Dim b = DirectCast(op, BinaryOperator)
                    Dim l = Expr(b.LeftOperand, MemberOf(b.RightOperand))
                    Dim r = Expr(b.RightOperand, MemberOf(b.LeftOperand))
                    Dim sym = {"+", "-", "*", "/", "%"}(b.OperatorType - BinaryOperatorType.Plus)
                    If b.OperatorType = BinaryOperatorType.Plus AndAlso (IsText(b.LeftOperand) OrElse IsText(b.RightOperand)) Then sym = "||"
                    Return "(" & l & " " & sym & " " & r & ")"
                Case TypeOf op Is UnaryOperator AndAlso DirectCast(op, UnaryOperator).OperatorType = UnaryOperatorType.Minus
                    Return "(-" & Expr(DirectCast(op, UnaryOperator).Operand) & ")"
                Case TypeOf op Is FunctionOperator
                    Dim f = FunctionSql(DirectCast(op, FunctionOperator), False)
                    If f IsNot Nothing Then Return f
            End Select
            Return "(CASE WHEN " & Condition(op) & " THEN 1 ELSE 0 END)"
        End Function

        Private Function IsText(op As CriteriaOperator) As Boolean
            If TypeOf op Is OperandValue Then Return TypeOf DirectCast(op, OperandValue).Value Is String
            Dim m = MemberOf(op)
            If m IsNot Nothing Then Return m.StorageType Is GetType(String)
            Dim f = TryCast(op, FunctionOperator)
            Return f IsNot Nothing AndAlso {FunctionOperatorType.Trim, FunctionOperatorType.Upper, FunctionOperatorType.Lower, FunctionOperatorType.Concat, FunctionOperatorType.Substring}.Contains(f.OperatorType)
        End Function

        ''' <summary>A condition (boolean SQL).</summary>
        Public Function Condition(op As CriteriaOperator) As String
            Select Case True
                Case op Is Nothing
                    Return "TRUE"
                Case TypeOf op Is GroupOperator
                    Dim g = DirectCast(op, GroupOperator)
                    If g.Operands.Count = 0 Then Return "TRUE"
                    Return "(" & String.Join(If(g.OperatorType = GroupOperatorType.And, " AND ", " OR "), g.Operands.Select(Function(o) Condition(o))) & ")"
                Case TypeOf op Is UnaryOperator
                    Dim u = DirectCast(op, UnaryOperator)
                    Select Case u.OperatorType
                        Case UnaryOperatorType.Not : Return "(NOT " & Condition(u.Operand) & ")"
                        Case UnaryOperatorType.IsNull : Return "(" & Expr(u.Operand) & " IS NULL)"
                    End Select
                Case TypeOf op Is BinaryOperator AndAlso DirectCast(op, BinaryOperator).OperatorType < BinaryOperatorType.Plus
                    Return Comparison(DirectCast(op, BinaryOperator))
                Case TypeOf op Is InOperator
                    Dim i = DirectCast(op, InOperator)
                    If i.Operands.Count = 0 Then Return "FALSE"
                    Dim m = MemberOf(i.LeftOperand)
                    Return "(" & Expr(i.LeftOperand) & " IN (" & String.Join(", ", i.Operands.Select(Function(o) Expr(o, m))) & "))"
                Case TypeOf op Is BetweenOperator
                    Dim b = DirectCast(op, BetweenOperator)
                    Dim m = MemberOf(b.TestExpression)
                    Return "(" & Expr(b.TestExpression) & " BETWEEN " & Expr(b.BeginExpression, m) & " AND " & Expr(b.EndExpression, m) & ")"
                Case TypeOf op Is ContainsOperator
                    Return ContainsSql(DirectCast(op, ContainsOperator))
                Case TypeOf op Is OperandValue
                    Dim v = DirectCast(op, OperandValue).Value
                    If v Is Nothing OrElse v Is DBNull.Value Then Return "FALSE"
                    Return If(Convert.ToBoolean(v), "TRUE", "FALSE")
                Case TypeOf op Is FunctionOperator
                    Dim f = FunctionSql(DirectCast(op, FunctionOperator), True)
                    If f IsNot Nothing Then Return f
            End Select
            Return "(" & Expr(op) & " <> 0)"
        End Function

        Private Function Comparison(b As BinaryOperator) As String
            Dim lm = MemberOf(b.LeftOperand)
            Dim rm = MemberOf(b.RightOperand)
            Dim rv = TryCast(b.RightOperand, OperandValue)
            Dim lv = TryCast(b.LeftOperand, OperandValue)
            ' Comparing with Null means Is Null.
            If b.OperatorType = BinaryOperatorType.Equal OrElse b.OperatorType = BinaryOperatorType.NotEqual Then
                Dim other As CriteriaOperator = Nothing
                If rv IsNot Nothing AndAlso IsNullValue(rv.Value) Then other = b.LeftOperand
                If lv IsNot Nothing AndAlso IsNullValue(lv.Value) Then other = b.RightOperand
                If other IsNot Nothing Then Return "(" & Expr(other) & If(b.OperatorType = BinaryOperatorType.Equal, " IS NULL)", " IS NOT NULL)")
            End If
            Dim l = Expr(b.LeftOperand, rm)
            Dim r = Expr(b.RightOperand, lm)
            ' Text compares without regard to case, as the original database collation did.
            Dim text = (IsText(b.LeftOperand) OrElse IsText(b.RightOperand)) AndAlso
                       (lm Is Nothing OrElse lm.StorageType Is GetType(String)) AndAlso (rm Is Nothing OrElse rm.StorageType Is GetType(String))
            Select Case b.OperatorType
                Case BinaryOperatorType.Like
                    Return "(" & l & " ILIKE " & r & ")"
                Case BinaryOperatorType.Equal, BinaryOperatorType.NotEqual
                    If text Then l = "lower(" & l & ")" : r = "lower(" & r & ")"
            End Select
            Dim sym = {"=", "<>", ">", "<", "<=", ">="}(CInt(b.OperatorType))
            Return "(" & l & " " & sym & " " & r & ")"
        End Function

        ''' <summary>EXISTS over the association collection at the path (its objects' reference back = the owner).</summary>
        Private Function ContainsSql(c As ContainsOperator) As String
            Dim path = c.CollectionProperty.PropertyName
            Dim dot = path.LastIndexOf("."c)
            Dim ownerCi As XPClassInfo
            Dim ownerKey As String
            If dot < 0 Then
                ownerCi = ClassInfo
                ownerKey = Column(ClassInfo.KeyProperty)
            Else
                Dim rm As XPMemberInfo = Nothing
                ownerKey = ResolvePath(path.Substring(0, dot), rm)
                ownerCi = If(rm.IsReference, rm.ReferenceType, rm.Owner)
            End If
            Dim listMember = ownerCi.GetMember(path.Substring(dot + 1))
            Dim elementCi = ClassInfo.Dictionary.GetClassInfo(listMember.CollectionElementType)
            Dim back = FindBackReference(elementCi, listMember)
            Dim inner As New SqlBuilder(elementCi, Parameters, _counter)
            Dim cond = If(c.Condition Is Nothing, Nothing, inner.Condition(c.Condition))
            Return "EXISTS (SELECT 1 FROM " & inner.From() & " WHERE " & inner.Column(back) & " = " & ownerKey & If(cond Is Nothing, "", " AND " & cond) & ")"
        End Function

        ''' <summary>The reference in elementCi that an association collection is loaded by.</summary>
        Public Shared Function FindBackReference(elementCi As XPClassInfo, listMember As XPMemberInfo) As XPMemberInfo
            Dim refs = elementCi.Columns.Where(Function(m) m.IsReference AndAlso m.MemberType.IsAssignableFrom(listMember.Owner.ClassType)).ToList()
            Dim named = refs.FirstOrDefault(Function(m) m.AssociationName IsNot Nothing AndAlso m.AssociationName = listMember.AssociationName)
            Dim result = If(named, refs.FirstOrDefault())
            If result Is Nothing Then Throw New InvalidOperationException("No reference in " & elementCi.ClassType.Name & " for association " & listMember.ToString())
            Return result
        End Function

        Private Function Args(f As FunctionOperator) As List(Of String)
            Return f.Operands.Select(Function(o) Expr(o)).ToList()
        End Function

        ''' <summary>SQL of a function; asCondition asks for boolean SQL. Nothing when the function is not of that kind.</summary>
        Private Function FunctionSql(f As FunctionOperator, asCondition As Boolean) As String
            Dim a As List(Of String)
            Select Case f.OperatorType
                Case FunctionOperatorType.IsNull
                    If f.Operands.Count = 1 Then Return If(asCondition, "(" & Expr(f.Operands(0)) & " IS NULL)", Nothing)
                    a = Args(f) : Return If(asCondition, Nothing, "coalesce(" & String.Join(", ", a) & ")")
                Case FunctionOperatorType.IsNullOrEmpty
                    a = Args(f) : Return If(asCondition, "(" & a(0) & " IS NULL OR " & a(0) & " = '')", Nothing)
                Case FunctionOperatorType.Contains
                    a = Args(f) : Return If(asCondition, "(strpos(lower(" & a(0) & "), lower(" & a(1) & ")) > 0)", Nothing)
                Case FunctionOperatorType.StartsWith
                    a = Args(f) : Return If(asCondition, "starts_with(lower(" & a(0) & "), lower(" & a(1) & "))", Nothing)
                Case FunctionOperatorType.EndsWith
                    a = Args(f) : Return If(asCondition, "(right(lower(" & a(0) & "), length(" & a(1) & ")) = lower(" & a(1) & "))", Nothing)
                Case FunctionOperatorType.Iif
                    If asCondition Then Return Nothing
                    Return "(CASE WHEN " & Condition(f.Operands(0)) & " THEN " & Expr(f.Operands(1)) & " ELSE " & Expr(f.Operands(2)) & " END)"
            End Select
            If asCondition Then Return Nothing
            a = Args(f)
            Select Case f.OperatorType
                Case FunctionOperatorType.Trim : Return "btrim(" & a(0) & ")"
                Case FunctionOperatorType.Len : Return "length(" & a(0) & ")"
                Case FunctionOperatorType.Upper : Return "upper(" & a(0) & ")"
                Case FunctionOperatorType.Lower : Return "lower(" & a(0) & ")"
                Case FunctionOperatorType.Concat : Return "concat(" & String.Join(", ", a) & ")"
                Case FunctionOperatorType.Substring
                    Return "substr(" & a(0) & ", (" & a(1) & ") + 1" & If(a.Count > 2, ", " & a(2), "") & ")"
                Case FunctionOperatorType.Now, FunctionOperatorType.LocalDateTimeNow : Return "localtimestamp"
                Case FunctionOperatorType.Today, FunctionOperatorType.LocalDateTimeToday : Return "CAST(current_date AS timestamp)"
                Case FunctionOperatorType.GetDate : Return "date_trunc('day', " & a(0) & ")"
                Case FunctionOperatorType.GetYear : Return "CAST(extract(year FROM " & a(0) & ") AS integer)"
                Case FunctionOperatorType.GetMonth : Return "CAST(extract(month FROM " & a(0) & ") AS integer)"
                Case FunctionOperatorType.GetDay : Return "CAST(extract(day FROM " & a(0) & ") AS integer)"
                Case FunctionOperatorType.AddDays : Return "(" & a(0) & " + (" & a(1) & ") * interval '1 day')"
                Case FunctionOperatorType.Sum : Return "sum(" & a(0) & ")"
                Case FunctionOperatorType.Min : Return "min(" & a(0) & ")"
                Case FunctionOperatorType.Max : Return "max(" & a(0) & ")"
                Case FunctionOperatorType.Avg : Return "avg(" & a(0) & ")"
                Case FunctionOperatorType.Count : Return If(a.Count = 0, "count(*)", "count(" & a(0) & ")")
            End Select
            ' Any criteria function not handled above, such as Replace or DateDiffDay, throws
            ' NotSupportedException here, whereas XPO's database providers translate a wider range
            ' of the criteria language's functions to SQL.
            Throw New NotSupportedException("Criteria function " & f.OperatorType.ToString() & " is not supported")
        End Function
    End Class

End Namespace
