' Stand-in for DevExpress.Xpo core types (XpoDefault, data layer, persistent base classes, sorting, locking
' enums): our own code on PostgreSQL through Npgsql, shaped after the members the program calls.
Imports System.ComponentModel
Imports System.Reflection
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpo.DB
Imports DevExpress.Xpo.Metadata
Imports Npgsql

Namespace DevExpress.Xpo

    ''' <summary>
    ''' IDataLayer declares only these three properties here. XPO's IDataLayer also declares
    ''' data-access members such as SelectData and ModifyData, which code written against this stub
    ''' cannot call.
    ''' </summary>
    Public Interface IDataLayer
        ReadOnly Property ConnectionString As String
        ReadOnly Property AutoCreateOption As AutoCreateOption
        ReadOnly Property Dictionary As XPDictionary
    End Interface

    Public NotInheritable Class XpoDefault
        Private Sub New()
        End Sub

        Public Shared Property DataLayer As IDataLayer

        ''' <summary>
        ''' A data layer on the PostgreSQL database of the connection string (Npgsql keywords). With
        ''' DatabaseAndSchema the database is created when missing and tables are created on first use.
        ''' The embedded TSqlBuiltins.sql, when present, runs once per data layer.
        ''' </summary>
        Public Shared Function GetDataLayer(connectionString As String, autoCreateOption As AutoCreateOption) As IDataLayer
            Return New PgDataLayer(connectionString, autoCreateOption)
        End Function
    End Class

    Friend Class PgDataLayer
        Implements IDataLayer

        Private ReadOnly _checkedTables As New HashSet(Of String)

        ''' <summary>
        ''' AppContext switches apply to the whole process, so this turns on legacy timestamp
        ''' handling for every Npgsql connection in the application, not just for this data layer.
        ''' XPO's own data layer sets no such switch.
        ''' </summary>
        Shared Sub New()
            ' Dates go to "timestamp" columns whatever their Kind.
            AppContext.SetSwitch("Npgsql.EnableLegacyTimestampBehavior", True)
        End Sub

        Public Sub New(connectionString As String, autoCreateOption As AutoCreateOption)
            Dim b As New NpgsqlConnectionStringBuilder()
            For Each part In connectionString.Split(";"c)
                Dim eq = part.IndexOf("="c)
                If eq <= 0 Then Continue For
                Dim k = part.Substring(0, eq).Trim()
                ' The XpoProvider key is dropped, and every connection goes to PostgreSQL through
                ' Npgsql. In XPO that key selects the connection provider, so here a string naming
                ' another provider still opens PostgreSQL and may fail on that provider's
                ' keywords.
                If k.Equals("XpoProvider", StringComparison.OrdinalIgnoreCase) Then Continue For
                b(k) = part.Substring(eq + 1).Trim()
            Next
            Me.ConnectionString = b.ConnectionString
            Me.AutoCreateOption = autoCreateOption
            If autoCreateOption = AutoCreateOption.DatabaseAndSchema Then CreateDatabaseIfMissing(b)
            ' Each construction, and so each GetDataLayer call, runs the embedded script again,
            ' whatever the AutoCreateOption. XPO's GetDataLayer runs no such script.
            RunBuiltins()
        End Sub

        Public ReadOnly Property ConnectionString As String Implements IDataLayer.ConnectionString
        Public ReadOnly Property AutoCreateOption As AutoCreateOption Implements IDataLayer.AutoCreateOption
        Public ReadOnly Property Dictionary As XPDictionary Implements IDataLayer.Dictionary
            Get
                Return XPDictionary.Default
            End Get
        End Property

        Friend Function Open() As NpgsqlConnection
            Dim c As New NpgsqlConnection(ConnectionString)
            c.Open()
            Return c
        End Function

        Private Shared Sub CreateDatabaseIfMissing(b As NpgsqlConnectionStringBuilder)
            Dim name = b.Database
            If String.IsNullOrEmpty(name) Then Return
            Dim admin As New NpgsqlConnectionStringBuilder(b.ConnectionString) With {.Database = "postgres", .Pooling = False}
            Using c As New NpgsqlConnection(admin.ConnectionString)
                c.Open()
                Using cmd As New NpgsqlCommand("SELECT 1 FROM pg_database WHERE datname = @p0", c)
                    cmd.Parameters.AddWithValue("p0", name)
                    If cmd.ExecuteScalar() IsNot Nothing Then Return
                End Using
                Try
                    Using cmd As New NpgsqlCommand("CREATE DATABASE """ & name.Replace("""", """""") & """", c)
                        cmd.ExecuteNonQuery()
                    End Using
                Catch ex As PostgresException When ex.SqlState = "42P04" ' created meanwhile by another process
                End Try
            End Using
        End Sub

        Private Sub RunBuiltins()
            Dim asm = GetType(PgDataLayer).Assembly
            Dim res = asm.GetManifestResourceNames().FirstOrDefault(Function(n) n.EndsWith("TSqlBuiltins.sql", StringComparison.OrdinalIgnoreCase))
            If res Is Nothing Then Return
            Dim script As String
            Using s = asm.GetManifestResourceStream(res), r As New IO.StreamReader(s)
                script = r.ReadToEnd()
            End Using
            If script.Trim() = "" Then Return
            Using c = Open(), cmd As New NpgsqlCommand(script, c)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>Creates the class's table, or its missing columns, once per data layer.</summary>
        Friend Sub EnsureTable(ci As XPClassInfo, force As Boolean)
            If Not ci.IsPersistent Then Return
            If Not force AndAlso AutoCreateOption <> AutoCreateOption.DatabaseAndSchema AndAlso AutoCreateOption <> AutoCreateOption.SchemaOnly Then Return
            SyncLock _checkedTables
                If _checkedTables.Contains(ci.TableName.ToLowerInvariant()) Then Return
                Using c = Open()
                    SchemaBuilder.Update(c, ci)
                End Using
                _checkedTables.Add(ci.TableName.ToLowerInvariant())
            End SyncLock
        End Sub
    End Class

    ''' <summary>Creates tables and missing columns from class metadata (identifiers quoted lower case).</summary>
    Friend NotInheritable Class SchemaBuilder
        Private Sub New()
        End Sub

        Public Shared Sub Update(c As NpgsqlConnection, ci As XPClassInfo)
            Dim kind As Object
            Using cmd As New NpgsqlCommand("SELECT c.relkind::text FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace WHERE n.nspname = current_schema() AND c.relname = @p0", c)
                cmd.Parameters.AddWithValue("p0", ci.TableName.ToLowerInvariant())
                kind = cmd.ExecuteScalar()
            End Using
            Dim cols = ci.Columns
            If kind Is Nothing Then
                Dim defs = cols.Select(Function(m) m.SqlColumn & " " & ColumnType(m) &
                                           If(m.IsKey AndAlso m.IsAutoGenerate AndAlso IsInteger(m.MemberType), " GENERATED BY DEFAULT AS IDENTITY", "") &
                                           If(m.IsKey, " PRIMARY KEY", "")).ToList()
                If defs.Count = 0 Then Return
                Exec(c, "CREATE TABLE IF NOT EXISTS " & ci.SqlTable & " (" & String.Join(", ", defs) & ")")
            ElseIf CStr(kind) = "r" Then
                Dim existing As New HashSet(Of String)
                Using cmd As New NpgsqlCommand("SELECT column_name FROM information_schema.columns WHERE table_schema = current_schema() AND table_name = @p0", c)
                    cmd.Parameters.AddWithValue("p0", ci.TableName.ToLowerInvariant())
                    Using r = cmd.ExecuteReader()
                        While r.Read()
                            existing.Add(r.GetString(0))
                        End While
                    End Using
                End Using
                For Each m In cols.Where(Function(x) Not existing.Contains(x.MappingField.ToLowerInvariant()))
                    Exec(c, "ALTER TABLE " & ci.SqlTable & " ADD COLUMN IF NOT EXISTS " & m.SqlColumn & " " & ColumnType(m))
                Next
            End If
        End Sub

        Private Shared Sub Exec(c As NpgsqlConnection, sql As String)
            Using cmd As New NpgsqlCommand(sql, c)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Private Shared Function IsInteger(t As Type) As Boolean
            Return t Is GetType(Integer) OrElse t Is GetType(Long) OrElse t Is GetType(Short)
        End Function

        Public Shared Function ColumnType(m As XPMemberInfo) As String
            If Not String.IsNullOrEmpty(m.DbTypeName) Then Return m.DbTypeName
            Return PgType(m.StorageType)
        End Function

        Public Shared Function PgType(t As Type) As String
            Select Case t
                Case GetType(String), GetType(Char) : Return "text"
                Case GetType(Integer), GetType(Boolean), GetType(UInteger), GetType(UShort) : Return "integer"
                Case GetType(Long), GetType(ULong) : Return "bigint"
                Case GetType(Short), GetType(Byte), GetType(SByte) : Return "smallint"
                Case GetType(Decimal) : Return "numeric"
                Case GetType(Double) : Return "double precision"
                Case GetType(Single) : Return "real"
                Case GetType(Date) : Return "timestamp"
                Case GetType(Guid) : Return "uuid"
                Case GetType(Byte()) : Return "bytea"
                Case GetType(TimeSpan) : Return "interval"
            End Select
            If t.IsEnum Then Return "integer"
            Return "text"
        End Function
    End Class

    ''' <summary>Base of persistent classes: the session link and per-object association collections.</summary>
    Public MustInherit Class PersistentBase
        Implements ICustomTypeDescriptor

        Private _session As Session
        Friend ReadOnly AssociationCollections As New Dictionary(Of String, XPBaseCollection)

        Protected Sub New()
        End Sub

        Protected Sub New(session As Session)
            _session = session
            If session IsNot Nothing Then session.RegisterConstructed(Me)
        End Sub

        <Browsable(False)>
        Public ReadOnly Property Session As Session
            Get
                Return _session
            End Get
        End Property

        Friend Sub SetSession(session As Session)
            _session = session
        End Sub

        <Browsable(False)>
        Public ReadOnly Property ClassInfo As XPClassInfo
            Get
                Return XPDictionary.Default.GetClassInfo(Me.GetType())
            End Get
        End Property

        ''' <summary>Criteria helper: entities' FieldsClass inherits this; GetNestedName gives "Parent.Child".</summary>
        Public Class FieldsClass
            Inherits OperandProperty

            Public Sub New()
                MyBase.New("")
            End Sub

            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub

            Protected Function GetNestedName(propertyName As String) As String
                Return If(String.IsNullOrEmpty(Me.PropertyName), propertyName, Me.PropertyName & "." & propertyName)
            End Function
        End Class

#Region "ICustomTypeDescriptor (by type, so grids and DataTableBuilder read the properties)"
        Private Function GetAttributes() As AttributeCollection Implements ICustomTypeDescriptor.GetAttributes
            Return TypeDescriptor.GetAttributes(Me.GetType())
        End Function
        Private Function GetClassName() As String Implements ICustomTypeDescriptor.GetClassName
            Return Me.GetType().FullName
        End Function
        Private Function GetComponentName() As String Implements ICustomTypeDescriptor.GetComponentName
            Return Nothing
        End Function
        Private Function GetConverter() As TypeConverter Implements ICustomTypeDescriptor.GetConverter
            Return TypeDescriptor.GetConverter(Me.GetType())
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
            Return TypeDescriptor.GetEvents(Me.GetType())
        End Function
        Private Function GetEvents(attributes() As Attribute) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
            Return TypeDescriptor.GetEvents(Me.GetType(), attributes)
        End Function
        Private Function GetProperties() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
            Return TypeDescriptor.GetProperties(Me.GetType())
        End Function
        Private Function GetProperties(attributes() As Attribute) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
            Return TypeDescriptor.GetProperties(Me.GetType(), attributes)
        End Function
        Private Function GetPropertyOwner(pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
            Return Me
        End Function
#End Region
    End Class

    Public MustInherit Class XPBaseObject
        Inherits PersistentBase

        Protected Sub New()
        End Sub

        Protected Sub New(session As Session)
            MyBase.New(session)
        End Sub

        ''' <summary>Unit of work: kept for CommitChanges. Plain session: written now.</summary>
        Public Overridable Sub Save()
            Session.Save(Me)
        End Sub

        Public Overridable Sub Delete()
            Session.Delete(Me)
        End Sub

        ''' <summary>Reads the object's values again from the database.</summary>
        Public Overridable Sub Reload()
            Session.Reload(Me)
        End Sub

        <Browsable(False)>
        Public ReadOnly Property IsDeleted As Boolean
            Get
                Return Session IsNot Nothing AndAlso Session.IsObjectMarkedDeleted(Me)
            End Get
        End Property

        Public Function GetMemberValue(propertyName As String) As Object
            Return ClassInfo.GetMember(propertyName).GetValue(Me)
        End Function

        Public Sub SetMemberValue(propertyName As String, newValue As Object)
            ClassInfo.GetMember(propertyName).SetValue(Me, newValue)
        End Sub

        ''' <summary>The association collection of the member propertyName (loaded once, kept per object).</summary>
        Protected Function GetCollection(Of T)(propertyName As String) As XPCollection(Of T)
            Dim existing As XPBaseCollection = Nothing
            If Not AssociationCollections.TryGetValue(propertyName, existing) Then
                existing = New XPCollection(Of T)(Session, Me, ClassInfo.GetMember(propertyName))
                AssociationCollections(propertyName) = existing
            End If
            Return DirectCast(existing, XPCollection(Of T))
        End Function
    End Class

    Public MustInherit Class XPLiteObject
        Inherits XPBaseObject

        Protected Sub New()
        End Sub

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub
    End Class

    Public Enum LockingOption
        None
        Optimistic
    End Enum

    Public Enum OptimisticLockingReadBehavior
        [Default]
        Ignore
        ReloadObject
        ThrowException
        Mixed
    End Enum

    Public Enum SortDirection
        None
        Ascending
        Descending
    End Enum

    Public Class SortProperty
        Public Sub New()
        End Sub

        Public Sub New(propertyName As String, sortingDirection As SortingDirection)
            Me.New(New OperandProperty(propertyName), sortingDirection)
        End Sub

        Public Sub New([property] As CriteriaOperator, sortingDirection As SortingDirection)
            Me.Property = [property]
            Direction = sortingDirection
        End Sub

        Public Property [Property] As CriteriaOperator
        Public Property Direction As SortingDirection

        Public ReadOnly Property PropertyName As String
            Get
                Dim p = TryCast([Property], OperandProperty)
                Return If(p Is Nothing, CriteriaParser.ToText([Property]), p.PropertyName)
            End Get
        End Property
    End Class

    Public Class SortingCollection
        Inherits List(Of SortProperty)

        Public Sub New()
        End Sub

        Public Sub New(ParamArray sortProperties As SortProperty())
            If sortProperties IsNot Nothing Then AddRange(sortProperties.Where(Function(s) s IsNot Nothing))
        End Sub

        ''' <summary>Raised when a sort property is added, so that a loaded collection sorts itself again.</summary>
        Friend Event Changed As EventHandler

        Public Overloads Sub Add(sortProperty As SortProperty)
            MyBase.Add(sortProperty)
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
    End Class

End Namespace
