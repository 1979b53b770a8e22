' Stand-in for DevExpress.Data.Filtering (criteria operators): our own small criteria tree, turned into
' PostgreSQL by SqlBuilder.vb and parsed from text by CriteriaParser.vb.
Namespace DevExpress.Data.Filtering

    ''' <summary>
    ''' These are fewer members than DevExpress's BinaryOperatorType, which also has BitwiseAnd,
    ''' BitwiseOr and BitwiseXor. The parser gives "&amp;", "|" and "^" no meaning, so such criteria
    ''' fail to parse here.
    ''' </summary>
    Public Enum BinaryOperatorType
        Equal
        NotEqual
        Greater
        Less
        LessOrEqual
        GreaterOrEqual
        [Like]
        Plus
        Minus
        Multiply
        Divide
        Modulo
    End Enum

    Public Enum GroupOperatorType
        [And]
        [Or]
    End Enum

    ''' <summary>
    ''' DevExpress's UnaryOperatorType also has BitwiseNot and Plus. This stub has neither, and the
    ''' parser reads a leading "+" as an unexpected token instead of a unary plus.
    ''' </summary>
    Public Enum UnaryOperatorType
        [Not]
        IsNull
        Minus
    End Enum

    ''' <summary>
    ''' This is a much shorter list than DevExpress's FunctionOperatorType, which also covers
    ''' string, math and date-part functions such as ToStr, Abs and GetHour. Criteria or code using
    ''' those members cannot be expressed with this stub.
    ''' </summary>
    Public Enum FunctionOperatorType
        Custom
        Iif
        IsNull
        IsNullOrEmpty
        Trim
        Len
        Upper
        Lower
        Concat
        Substring
        Contains
        StartsWith
        EndsWith
        Now
        Today
        LocalDateTimeNow
        LocalDateTimeToday
        GetDate
        GetYear
        GetMonth
        GetDay
        AddDays
        Sum
        Count
        Min
        Max
        Avg
    End Enum

    ''' <summary>Base of every criteria node. Values convert to it implicitly (as OperandValue).</summary>
    Public MustInherit Class CriteriaOperator

        Public Shared Function Parse(criteria As String, ParamArray parameters As Object()) As CriteriaOperator
            Return CriteriaParser.Parse(criteria, parameters)
        End Function

        Public Shared Function [And](ParamArray operands As CriteriaOperator()) As CriteriaOperator
            Return GroupOperator.Combine(GroupOperatorType.And, operands)
        End Function

        Public Shared Function [Or](ParamArray operands As CriteriaOperator()) As CriteriaOperator
            Return GroupOperator.Combine(GroupOperatorType.Or, operands)
        End Function

        Public Shared Operator And(left As CriteriaOperator, right As CriteriaOperator) As CriteriaOperator
            Return GroupOperator.Combine(GroupOperatorType.And, {left, right})
        End Operator

        Public Shared Operator Or(left As CriteriaOperator, right As CriteriaOperator) As CriteriaOperator
            Return GroupOperator.Combine(GroupOperatorType.Or, {left, right})
        End Operator

        Public Shared Operator Not(operand As CriteriaOperator) As CriteriaOperator
            Return New UnaryOperator(UnaryOperatorType.Not, operand)
        End Operator

        Public Shared Operator =(left As CriteriaOperator, right As CriteriaOperator) As BinaryOperator
            Return New BinaryOperator(left, right, BinaryOperatorType.Equal)
        End Operator

        Public Shared Operator <>(left As CriteriaOperator, right As CriteriaOperator) As BinaryOperator
            Return New BinaryOperator(left, right, BinaryOperatorType.NotEqual)
        End Operator

        Public Shared Operator >(left As CriteriaOperator, right As CriteriaOperator) As BinaryOperator
            Return New BinaryOperator(left, right, BinaryOperatorType.Greater)
        End Operator

        Public Shared Operator <(left As CriteriaOperator, right As CriteriaOperator) As BinaryOperator
            Return New BinaryOperator(left, right, BinaryOperatorType.Less)
        End Operator

        Public Shared Operator >=(left As CriteriaOperator, right As CriteriaOperator) As BinaryOperator
            Return New BinaryOperator(left, right, BinaryOperatorType.GreaterOrEqual)
        End Operator

        Public Shared Operator <=(left As CriteriaOperator, right As CriteriaOperator) As BinaryOperator
            Return New BinaryOperator(left, right, BinaryOperatorType.LessOrEqual)
        End Operator

        ' Values become OperandValue nodes; a persistent object compares by its key (see SqlBuilder).
        Public Shared Widening Operator CType(value As Integer) As CriteriaOperator
            Return New OperandValue(value)
        End Operator
        Public Shared Widening Operator CType(value As Long) As CriteriaOperator
            Return New OperandValue(value)
        End Operator
        Public Shared Widening Operator CType(value As Decimal) As CriteriaOperator
            Return New OperandValue(value)
        End Operator
        Public Shared Widening Operator CType(value As Double) As CriteriaOperator
            Return New OperandValue(value)
        End Operator
        Public Shared Widening Operator CType(value As String) As CriteriaOperator
            Return New OperandValue(value)
        End Operator
        Public Shared Widening Operator CType(value As Guid) As CriteriaOperator
            Return New OperandValue(value)
        End Operator
        Public Shared Widening Operator CType(value As Date) As CriteriaOperator
            Return New OperandValue(value)
        End Operator
        Public Shared Widening Operator CType(value As Boolean) As CriteriaOperator
            Return New OperandValue(value)
        End Operator
        Public Shared Widening Operator CType(value As DevExpress.Xpo.PersistentBase) As CriteriaOperator
            Return New OperandValue(value)
        End Operator

        Public Overrides Function ToString() As String
            Return CriteriaParser.ToText(Me)
        End Function
    End Class

    Public Class OperandProperty
        Inherits CriteriaOperator

        Public Sub New()
        End Sub

        Public Sub New(propertyName As String)
            Me.PropertyName = propertyName
        End Sub

        Public Property PropertyName As String

        Public Function IsNull() As UnaryOperator
            Return New UnaryOperator(UnaryOperatorType.IsNull, Me)
        End Function

        Public Function IsNotNull() As UnaryOperator
            Return New UnaryOperator(UnaryOperatorType.Not, New UnaryOperator(UnaryOperatorType.IsNull, Me))
        End Function
    End Class

    Public Class OperandValue
        Inherits CriteriaOperator

        Public Sub New()
        End Sub

        Public Sub New(value As Object)
            Me.Value = value
        End Sub

        Public Property Value As Object
    End Class

    Public Class BinaryOperator
        Inherits CriteriaOperator

        Public Sub New(opLeft As CriteriaOperator, opRight As CriteriaOperator, type As BinaryOperatorType)
            LeftOperand = opLeft
            RightOperand = opRight
            OperatorType = type
        End Sub

        Public Sub New(propertyName As String, value As Object)
            Me.New(New OperandProperty(propertyName), New OperandValue(value), BinaryOperatorType.Equal)
        End Sub

        Public Sub New(propertyName As String, value As Object, type As BinaryOperatorType)
            Me.New(New OperandProperty(propertyName), New OperandValue(value), type)
        End Sub

        Public Sub New(propertyName As String, value As Integer, type As BinaryOperatorType)
            Me.New(New OperandProperty(propertyName), New OperandValue(value), type)
        End Sub

        Public Sub New(propertyName As String, value As Long, type As BinaryOperatorType)
            Me.New(New OperandProperty(propertyName), New OperandValue(value), type)
        End Sub

        Public Sub New(propertyName As String, value As Decimal, type As BinaryOperatorType)
            Me.New(New OperandProperty(propertyName), New OperandValue(value), type)
        End Sub

        Public Sub New(propertyName As String, value As Double, type As BinaryOperatorType)
            Me.New(New OperandProperty(propertyName), New OperandValue(value), type)
        End Sub

        Public Sub New(propertyName As String, value As Boolean, type As BinaryOperatorType)
            Me.New(New OperandProperty(propertyName), New OperandValue(value), type)
        End Sub

        Public Sub New(propertyName As String, value As String, type As BinaryOperatorType)
            Me.New(New OperandProperty(propertyName), New OperandValue(value), type)
        End Sub

        Public Sub New(propertyName As String, value As Date, type As BinaryOperatorType)
            Me.New(New OperandProperty(propertyName), New OperandValue(value), type)
        End Sub

        Public Sub New(propertyName As String, value As Guid, type As BinaryOperatorType)
            Me.New(New OperandProperty(propertyName), New OperandValue(value), type)
        End Sub

        Public Property LeftOperand As CriteriaOperator
        Public Property RightOperand As CriteriaOperator
        Public Property OperatorType As BinaryOperatorType
    End Class

    Public Class GroupOperator
        Inherits CriteriaOperator

        Public Sub New(type As GroupOperatorType, operands As IEnumerable(Of CriteriaOperator))
            OperatorType = type
            If operands IsNot Nothing Then Me.Operands.AddRange(operands.Where(Function(o) o IsNot Nothing))
        End Sub

        Public Sub New(type As GroupOperatorType, ParamArray operands As CriteriaOperator())
            Me.New(type, DirectCast(operands, IEnumerable(Of CriteriaOperator)))
        End Sub

        Public Property OperatorType As GroupOperatorType
        Public ReadOnly Property Operands As New List(Of CriteriaOperator)

        ''' <summary>Joins operands, leaving out Nothing; one operand stands alone, none gives Nothing.</summary>
        Friend Shared Function Combine(type As GroupOperatorType, operands As IEnumerable(Of CriteriaOperator)) As CriteriaOperator
            Dim list = (If(operands, {})).Where(Function(o) o IsNot Nothing).ToList()
            If list.Count = 0 Then Return Nothing
            If list.Count = 1 Then Return list(0)
            Return New GroupOperator(type, list)
        End Function
    End Class

    Public Class UnaryOperator
        Inherits CriteriaOperator

        Public Sub New(type As UnaryOperatorType, operand As CriteriaOperator)
            OperatorType = type
            Me.Operand = operand
        End Sub

        Public Property OperatorType As UnaryOperatorType
        Public Property Operand As CriteriaOperator
    End Class

    ''' <summary>[propertyName] Is Null.</summary>
    Public Class NullOperator
        Inherits UnaryOperator

        Public Sub New(propertyName As String)
            MyBase.New(UnaryOperatorType.IsNull, New OperandProperty(propertyName))
        End Sub

        Public Sub New(operand As CriteriaOperator)
            MyBase.New(UnaryOperatorType.IsNull, operand)
        End Sub
    End Class

    Public Class InOperator
        Inherits CriteriaOperator

        Public Sub New(leftOperand As CriteriaOperator, operands As IEnumerable(Of CriteriaOperator))
            Me.LeftOperand = leftOperand
            Me.Operands.AddRange(operands)
        End Sub

        Public Sub New(propertyName As String, values As IEnumerable)
            LeftOperand = New OperandProperty(propertyName)
            For Each v In values
                Operands.Add(If(TypeOf v Is CriteriaOperator, DirectCast(v, CriteriaOperator), New OperandValue(v)))
            Next
        End Sub

        Public Property LeftOperand As CriteriaOperator
        Public ReadOnly Property Operands As New List(Of CriteriaOperator)
    End Class

    Public Class BetweenOperator
        Inherits CriteriaOperator

        Public Sub New(testExpression As CriteriaOperator, beginExpression As CriteriaOperator, endExpression As CriteriaOperator)
            Me.TestExpression = testExpression
            Me.BeginExpression = beginExpression
            Me.EndExpression = endExpression
        End Sub

        Public Property TestExpression As CriteriaOperator
        Public Property BeginExpression As CriteriaOperator
        Public Property EndExpression As CriteriaOperator
    End Class

    ''' <summary>True when some object of the association collection at collectionProperty meets condition.</summary>
    Public Class ContainsOperator
        Inherits CriteriaOperator

        Public Sub New(collectionProperty As String, condition As CriteriaOperator)
            Me.CollectionProperty = New OperandProperty(collectionProperty)
            Me.Condition = condition
        End Sub

        Public Sub New(collectionProperty As OperandProperty, condition As CriteriaOperator)
            Me.CollectionProperty = collectionProperty
            Me.Condition = condition
        End Sub

        Public Property CollectionProperty As OperandProperty
        Public Property Condition As CriteriaOperator
    End Class

    Public Class FunctionOperator
        Inherits CriteriaOperator

        Public Sub New(type As FunctionOperatorType, ParamArray operands As CriteriaOperator())
            OperatorType = type
            Me.Operands.AddRange(operands)
        End Sub

        Public Sub New(type As FunctionOperatorType, operands As IEnumerable(Of CriteriaOperator))
            OperatorType = type
            Me.Operands.AddRange(operands)
        End Sub

        Public Property OperatorType As FunctionOperatorType
        Public ReadOnly Property Operands As New List(Of CriteriaOperator)
    End Class

End Namespace
