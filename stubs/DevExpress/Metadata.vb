' Stand-in for DevExpress.Xpo.Metadata (class and member metadata read by reflection), the XPO mapping
' attributes and DevExpress.Xpo.DB result/column types. Our own code, shaped after the members the program calls.
Imports System.Reflection
Imports DevExpress.Xpo.DB

Namespace DevExpress.Xpo

    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field)>
    Public Class KeyAttribute
        Inherits Attribute
        Public Sub New()
        End Sub
        Public Sub New(autoGenerate As Boolean)
            Me.AutoGenerate = autoGenerate
        End Sub
        Public ReadOnly Property AutoGenerate As Boolean
    End Class

    ''' <summary>On a member: the column name. On a class: the table name.</summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field Or AttributeTargets.Class)>
    Public Class PersistentAttribute
        Inherits Attribute
        Public Sub New()
        End Sub
        Public Sub New(mapTo As String)
            Me.MapTo = mapTo
        End Sub
        Public ReadOnly Property MapTo As String
    End Class

    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field Or AttributeTargets.Class)>
    Public Class NonPersistentAttribute
        Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field)>
    Public Class AssociationAttribute
        Inherits Attribute
        Public Sub New()
        End Sub
        Public Sub New(name As String)
            Me.Name = name
        End Sub
        Public ReadOnly Property Name As String
    End Class

    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field)>
    Public Class SizeAttribute
        Inherits Attribute
        Public Const Unlimited As Integer = -1
        Public Sub New(size As Integer)
            Me.Size = size
        End Sub
        Public ReadOnly Property Size As Integer
    End Class

    ''' <summary>The column's PostgreSQL type, used as given when the column is created.</summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field)>
    Public Class DbTypeAttribute
        Inherits Attribute
        Public Sub New(dbColumnTypeName As String)
            Me.DbColumnTypeName = dbColumnTypeName
        End Sub
        Public ReadOnly Property DbColumnTypeName As String
    End Class

    ''' <summary>
    ''' Unlike the IndexedAttribute in XPO, which can also name additional indexed columns and mark
    ''' the index unique, this attribute has no constructor arguments or properties.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field)>
    Public Class IndexedAttribute
        Inherits Attribute
    End Class

End Namespace

Namespace DevExpress.Xpo.Metadata

    ''' <summary>The class infos of every type seen, shared by all sessions.</summary>
    Public Class XPDictionary
        Private ReadOnly _classes As New Dictionary(Of Type, XPClassInfo)

        Public Shared ReadOnly Property [Default] As New XPDictionary()

        Public Function GetClassInfo(classType As Type) As XPClassInfo
            SyncLock _classes
                Dim ci As XPClassInfo = Nothing
                If Not _classes.TryGetValue(classType, ci) Then
                    ci = New XPClassInfo(Me, classType)
                    _classes(classType) = ci
                    ci.Init()
                End If
                Return ci
            End SyncLock
        End Function

        Public ReadOnly Property Classes As ICollection
            Get
                SyncLock _classes
                    Return _classes.Values.ToList()
                End SyncLock
            End Get
        End Property
    End Class

    Public Class XPClassInfo
        Private ReadOnly _members As New List(Of XPMemberInfo)

        Friend Sub New(dictionary As XPDictionary, classType As Type)
            Me.Dictionary = dictionary
            Me.ClassType = classType
        End Sub

        Friend Sub Init()
            Dim mapTo = ClassType.GetCustomAttribute(Of PersistentAttribute)()
            TableName = If(mapTo IsNot Nothing AndAlso mapTo.MapTo IsNot Nothing, mapTo.MapTo, ClassType.Name)
            Table = New DBTable(TableName)
            IsPersistent = ClassType.GetCustomAttribute(Of NonPersistentAttribute)() Is Nothing
            ' Members in declaration order, base classes first; the stand-in's own base classes are left out.
            Dim chain As New List(Of Type)
            Dim t = ClassType
            While t IsNot Nothing AndAlso t IsNot GetType(Object) AndAlso t.Assembly IsNot GetType(XPClassInfo).Assembly
                chain.Insert(0, t)
                t = t.BaseType
            End While
            Const flags = BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly
            For Each level In chain
                For Each p In level.GetProperties(flags).OrderBy(Function(x) x.MetadataToken)
                    If p.GetIndexParameters().Length > 0 OrElse Not p.CanRead Then Continue For
                    If _members.Any(Function(m) m.Name = p.Name) Then Continue For
                    ' A collection is a member only as the list side of an association.
                    Dim isList = GetType(XPBaseCollection).IsAssignableFrom(p.PropertyType)
                    If isList AndAlso p.GetCustomAttribute(Of AssociationAttribute)() Is Nothing Then Continue For
                    If Not p.CanWrite AndAlso Not isList Then Continue For
                    _members.Add(New XPMemberInfo(Me, p, p.PropertyType, isList))
                Next
                For Each f In level.GetFields(flags).OrderBy(Function(x) x.MetadataToken)
                    If f.IsInitOnly Then Continue For
                    _members.Add(New XPMemberInfo(Me, f, f.FieldType, False))
                Next
            Next
            KeyProperty = _members.FirstOrDefault(Function(m) m.IsKey)
            _columns = _members.Where(Function(m) m.IsPersistent).ToList()
        End Sub

        Private _columns As List(Of XPMemberInfo)

        Public ReadOnly Property Dictionary As XPDictionary
        Public ReadOnly Property ClassType As Type
        Public ReadOnly Property FullName As String
            Get
                Return ClassType.FullName
            End Get
        End Property
        Public Property TableName As String
        Public Property Table As DBTable
        ''' <summary>False for a class marked NonPersistent (it only describes rows).</summary>
        Public Property IsPersistent As Boolean
        Public Property KeyProperty As XPMemberInfo

        ''' <summary>Every public read-write property and field of the class, plus association collections.</summary>
        Public ReadOnly Property Members As ICollection
            Get
                Return _members
            End Get
        End Property

        ''' <summary>The members stored in columns, in declaration order.</summary>
        Public ReadOnly Property PersistentProperties As ICollection
            Get
                Return _columns.ToList()
            End Get
        End Property

        Friend ReadOnly Property Columns As List(Of XPMemberInfo)
            Get
                Return _columns
            End Get
        End Property

        Public Function FindMember(name As String) As XPMemberInfo
            Return If(_members.FirstOrDefault(Function(m) m.Name = name),
                      _members.FirstOrDefault(Function(m) String.Equals(m.Name, name, StringComparison.OrdinalIgnoreCase) OrElse
                                                         String.Equals(m.MappingField, name, StringComparison.OrdinalIgnoreCase)))
        End Function

        Public Function GetMember(name As String) As XPMemberInfo
            Dim m = FindMember(name)
            ' A missing member raises InvalidOperationException here, whereas XPO's GetMember
            ' raises PropertyMissingException.
            If m Is Nothing Then Throw New InvalidOperationException("Class " & ClassType.Name & " has no member " & name)
            Return m
        End Function

        Public Function GetId(theObject As Object) As Object
            Return If(KeyProperty Is Nothing, Nothing, KeyProperty.GetValue(theObject))
        End Function

        ''' <summary>Quoted lower-case table name for SQL.</summary>
        Friend ReadOnly Property SqlTable As String
            Get
                Return Quote(TableName)
            End Get
        End Property

        Friend Shared Function Quote(name As String) As String
            Return """" & name.ToLowerInvariant().Replace("""", """""") & """"
        End Function

        Public Overrides Function ToString() As String
            Return ClassType.Name
        End Function
    End Class

    Public Class XPMemberInfo
        Private ReadOnly _member As MemberInfo

        Friend Sub New(owner As XPClassInfo, member As MemberInfo, declaredType As Type, isList As Boolean)
            Me.Owner = owner
            _member = member
            Name = member.Name
            Me.DeclaredType = declaredType
            MemberType = If(Nullable.GetUnderlyingType(declaredType), declaredType)
            IsAssociationList = isList
            Dim key = member.GetCustomAttribute(Of KeyAttribute)()
            IsKey = key IsNot Nothing
            IsAutoGenerate = key IsNot Nothing AndAlso key.AutoGenerate
            AssociationName = member.GetCustomAttribute(Of AssociationAttribute)()?.Name
            IsAssociation = member.GetCustomAttribute(Of AssociationAttribute)() IsNot Nothing
            Dim size = member.GetCustomAttribute(Of SizeAttribute)()
            If size IsNot Nothing Then Me.Size = size.Size
            DbTypeName = member.GetCustomAttribute(Of DbTypeAttribute)()?.DbColumnTypeName
            IsPersistent = Not isList AndAlso member.GetCustomAttribute(Of NonPersistentAttribute)() Is Nothing
            If IsPersistent Then MappingField = If(member.GetCustomAttribute(Of PersistentAttribute)()?.MapTo, Name)
            If isList AndAlso declaredType.IsGenericType Then CollectionElementType = declaredType.GetGenericArguments()(0)
        End Sub

        Public ReadOnly Property Owner As XPClassInfo
        Public ReadOnly Property Name As String
        ''' <summary>The column name; Nothing for members not stored.</summary>
        Public ReadOnly Property MappingField As String
        ''' <summary>The member's type (Nullable(Of T) is given as T).</summary>
        Public ReadOnly Property MemberType As Type
        Public ReadOnly Property DeclaredType As Type
        Public ReadOnly Property IsKey As Boolean
        Public ReadOnly Property IsAutoGenerate As Boolean
        Public ReadOnly Property IsPersistent As Boolean
        Public ReadOnly Property IsAssociation As Boolean
        Public ReadOnly Property AssociationName As String
        Public ReadOnly Property IsAssociationList As Boolean
        Public ReadOnly Property CollectionElementType As Type
        Public ReadOnly Property Size As Integer
        Public ReadOnly Property DbTypeName As String

        ''' <summary>A reference to another persistent class: the column holds that class's key.</summary>
        Public ReadOnly Property IsReference As Boolean
            Get
                Return IsPersistent AndAlso GetType(PersistentBase).IsAssignableFrom(MemberType)
            End Get
        End Property

        Public ReadOnly Property ReferenceType As XPClassInfo
            Get
                Return If(IsReference, Owner.Dictionary.GetClassInfo(MemberType), Nothing)
            End Get
        End Property

        Friend ReadOnly Property SqlColumn As String
            Get
                Return XPClassInfo.Quote(MappingField)
            End Get
        End Property

        ''' <summary>The CLR type of the stored value (a reference's key type; Boolean and enums as Integer).</summary>
        Friend ReadOnly Property StorageType As Type
            Get
                If IsReference Then
                    Dim k = ReferenceType.KeyProperty
                    Return If(k Is Nothing, GetType(Guid), k.StorageType)
                End If
                If MemberType.IsEnum OrElse MemberType Is GetType(Boolean) Then Return GetType(Integer)
                Return MemberType
            End Get
        End Property

        Public Function GetValue(theObject As Object) As Object
            If TypeOf _member Is PropertyInfo Then Return DirectCast(_member, PropertyInfo).GetValue(theObject)
            Return DirectCast(_member, FieldInfo).GetValue(theObject)
        End Function

        ''' <summary>Sets the member, converting the value to the member's type.</summary>
        Public Sub SetValue(theObject As Object, value As Object)
            Dim v = ConvertTo(value, DeclaredType)
            If TypeOf _member Is PropertyInfo Then
                DirectCast(_member, PropertyInfo).SetValue(theObject, v)
            Else
                DirectCast(_member, FieldInfo).SetValue(theObject, v)
            End If
        End Sub

        ''' <summary>Converts a stored or given value to type t (Nothing gives the type's default).</summary>
        Friend Shared Function ConvertTo(value As Object, t As Type) As Object
            If value Is DBNull.Value Then value = Nothing
            Dim u = If(Nullable.GetUnderlyingType(t), t)
            If value Is Nothing Then
                Return If(t.IsValueType AndAlso Nullable.GetUnderlyingType(t) Is Nothing, Activator.CreateInstance(t), Nothing)
            End If
            If u.IsInstanceOfType(value) Then Return value
            If u.IsEnum Then
                If TypeOf value Is String Then Return [Enum].Parse(u, CStr(value), True)
                Return [Enum].ToObject(u, Convert.ChangeType(value, [Enum].GetUnderlyingType(u)))
            End If
            If u Is GetType(Guid) Then
                If TypeOf value Is String Then Return If(CStr(value) = "", Guid.Empty, New Guid(CStr(value)))
                If TypeOf value Is Byte() Then Return New Guid(DirectCast(value, Byte()))
            End If
            If u Is GetType(Boolean) AndAlso TypeOf value Is String Then
                Dim s = CStr(value).Trim()
                Return s = "1" OrElse s.Equals("true", StringComparison.OrdinalIgnoreCase)
            End If
            If u Is GetType(String) Then Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
            If u Is GetType(Date) AndAlso TypeOf value Is DateTimeOffset Then Return DirectCast(value, DateTimeOffset).LocalDateTime
            If u Is GetType(TimeSpan) AndAlso TypeOf value Is Date Then Return CDate(value).TimeOfDay
            If TypeOf value Is IConvertible Then Return Convert.ChangeType(value, u, Globalization.CultureInfo.InvariantCulture)
            Return value
        End Function

        Public Overrides Function ToString() As String
            Return Owner.ClassType.Name & "." & Name
        End Function
    End Class

End Namespace

Namespace DevExpress.Xpo.DB

    Public Enum AutoCreateOption
        DatabaseAndSchema
        SchemaOnly
        None
        SchemaAlreadyExists
    End Enum

    Public Enum SortingDirection
        Ascending
        Descending
    End Enum

    Public Enum DBColumnType
        [Boolean]
        [Byte]
        [SByte]
        [Char]
        [Decimal]
        [Double]
        [Single]
        Int32
        UInt32
        Int16
        UInt16
        Int64
        UInt64
        [String]
        DateTime
        Guid
        TimeSpan
        ByteArray
        Unknown
    End Enum

    Public Class DBColumn
        Public Sub New(name As String, type As DBColumnType)
            Me.Name = name
            ColumnType = type
        End Sub
        Public Property Name As String
        Public Property ColumnType As DBColumnType

        Public Overloads Shared Function [GetType](type As DBColumnType) As Type
            Select Case type
                Case DBColumnType.ByteArray : Return GetType(Byte())
                Case DBColumnType.Unknown : Return GetType(Object)
                Case Else : Return System.Type.GetType("System." & type.ToString())
            End Select
        End Function

        Public Shared Function GetColumnType(type As Type) As DBColumnType
            If type Is Nothing Then Return DBColumnType.Unknown
            type = If(Nullable.GetUnderlyingType(type), type)
            If type Is GetType(Byte()) Then Return DBColumnType.ByteArray
            Dim result As DBColumnType
            If type.Namespace = "System" AndAlso [Enum].TryParse(type.Name, result) Then Return result
            Return DBColumnType.Unknown
        End Function
    End Class

    Public Class DBTable
        Public Sub New()
        End Sub
        Public Sub New(name As String)
            Me.Name = name
        End Sub
        Public Property Name As String
    End Class

    Public Class SelectStatementResultRow
        Public Sub New(values As Object())
            Me.Values = values
        End Sub
        Public ReadOnly Property Values As Object()
    End Class

    Public Class SelectStatementResult
        Public Sub New(ParamArray rows As SelectStatementResultRow())
            Me.Rows = If(rows, New SelectStatementResultRow() {})
        End Sub
        Public Sub New(rows As IEnumerable(Of SelectStatementResultRow))
            Me.Rows = rows.ToArray()
        End Sub
        Public ReadOnly Property Rows As SelectStatementResultRow()
    End Class

    Public Class SelectedData
        Public Sub New(ParamArray resultSet As SelectStatementResult())
            Me.ResultSet = If(resultSet, New SelectStatementResult() {})
        End Sub
        Public ReadOnly Property ResultSet As SelectStatementResult()
    End Class

    ''' <summary>Values bound to @p0, @p1, ... in the order given.</summary>
    Public Class QueryParameterCollection
        Inherits List(Of DevExpress.Data.Filtering.OperandValue)
        Public Sub New(ParamArray parameters As DevExpress.Data.Filtering.OperandValue())
            If parameters IsNot Nothing Then AddRange(parameters)
        End Sub
    End Class

End Namespace
