Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32
Imports Npgsql

''' <summary>
''' The program's configuration: settings in the registry (HKEY_CURRENT_USER\Software\vellaLix; Mono keeps
''' the registry on disk), the database connection and commands, options kept in the database, the
''' logged-in user and the next client, invoice, payment and refund numbers.
''' </summary>
Public Class Config

    Private Const RegistryKeyPath As String = "Software\vellaLix"
    Private Const OptionsTable As String = "dboptions"

    ' Numbers per transaction type, as GLTransactionTypeID stores them (see vellaLix.Data.TransactionType).
    Private Const PaymentType As Integer = 1
    Private Const InvoiceType As Integer = 2
    Private Const RefundType As Integer = 3
    Private Const CreditType As Integer = 4
    ' The location key that GeneralLedgerNextID uses for numbering shared by all locations.
    Private Const AllLocations As Integer = -1

#Region "Registry"

    ''' <summary>The stored text, or Nothing when the value is not set.</summary>
    Public Shared Function GetRegistryValue(keyName As String) As String
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(RegistryKeyPath)
            If key Is Nothing Then Return Nothing
            Dim value As Object = key.GetValue(keyName)
            If value Is Nothing Then Return Nothing
            Return value.ToString()
        End Using
    End Function

    Public Shared Sub SetRegistryValue(keyName As String, value As String)
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(RegistryKeyPath)
            key.SetValue(keyName, If(value, String.Empty))
        End Using
    End Sub

    Private Shared Function GetSetting(keyName As String, defaultValue As String) As String
        Dim value As String = GetRegistryValue(keyName)
        If String.IsNullOrEmpty(value) Then Return defaultValue
        Return value
    End Function

    Private Shared Function GetBooleanSetting(keyName As String) As Boolean
        Select Case GetSetting(keyName, "").ToLower()
            Case "true", "yes", "1"
                Return True
            Case Else
                Return False
        End Select
    End Function

#End Region

#Region "Encryption"

    ''' <summary>
    ''' Encrypts text for storing (passwords, settings). With comparable = True the same text always gives
    ''' the same result, so a stored value can be compared with a freshly encrypted one (the login does
    ''' this); with False each call gives a different result.
    ''' </summary>
    Public Shared Function Encrypt(value As String, comparable As Boolean) As String
        Using aes As Aes = CreateAes()
            Dim iv As Byte() = If(comparable, FixedIV(), aes.IV)
            Dim plain As Byte() = Encoding.UTF8.GetBytes(If(value, String.Empty))
            Dim cipher As Byte()
            Using enc As ICryptoTransform = aes.CreateEncryptor(aes.Key, iv)
                cipher = enc.TransformFinalBlock(plain, 0, plain.Length)
            End Using
            If comparable Then Return Convert.ToBase64String(cipher)
            Return Convert.ToBase64String(iv.Concat(cipher).ToArray())
        End Using
    End Function

    ''' <summary>Gives back the text that Encrypt was given; comparable must be the value Encrypt had.</summary>
    Public Shared Function Decrypt(value As String, comparable As Boolean) As String
        Dim data As Byte() = Convert.FromBase64String(value)
        Using aes As Aes = CreateAes()
            Dim iv As Byte() = FixedIV()
            Dim offset As Integer = 0
            If Not comparable Then
                iv = data.Take(16).ToArray()
                offset = 16
            End If
            Using dec As ICryptoTransform = aes.CreateDecryptor(aes.Key, iv)
                Return Encoding.UTF8.GetString(dec.TransformFinalBlock(data, offset, data.Length - offset))
            End Using
        End Using
    End Function

    Private Shared Function CreateAes() As Aes
        Dim aes As Aes = Aes.Create()
        Using sha As SHA256 = SHA256.Create()
            aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes("vellaLix settings"))
        End Using
        Return aes
    End Function

    Private Shared Function FixedIV() As Byte()
        Using md5 As MD5 = MD5.Create()
            Return md5.ComputeHash(Encoding.UTF8.GetBytes("vellaLix settings"))
        End Using
    End Function

#End Region

#Region "User, country, paths and list options"

    ''' <summary>The UserID of the logged-in user (registry value "UserID", written at login); 0 when none.</summary>
    Public Shared Function GetUserID() As Integer
        Dim value As Integer
        If Integer.TryParse(GetRegistryValue("UserID"), value) Then Return value
        Return 0
    End Function

    ''' <summary>The practice's country as a two-letter code (database option "Country", default AU).</summary>
    Public Shared Function GetCountry() As String
        Return getDBOptionValue("Country", "AU")
    End Function

    ''' <summary>Folder where client documents are stored on this computer (registry value "LocalDocumentFolder").</summary>
    Public Shared Function getDocumentStorageLocal() As String
        Return GetSetting("LocalDocumentFolder", Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "vellaLix", "Documents"))
    End Function

    ''' <summary>Shared network folder for client documents (registry value "RemoteDocumentPath"); empty when none.</summary>
    Public Shared Function getDocumentStorageNetwork() As String
        Return GetSetting("RemoteDocumentPath", String.Empty)
    End Function

    ''' <summary>Whether deceased (inactive) clients appear in client lists (registry value of the same name).</summary>
    Public Shared Function IncludeInactiveClientsInClientList() As Boolean
        Return GetBooleanSetting("IncludeInactiveClientsInClientList")
    End Function

    ''' <summary>Whether invoice, payment and refund numbers run per location (database option "InvoiceNumberingPerLocation").</summary>
    Public Shared Function GetInvoiceNumberingPerLocation() As Boolean
        Return getDBOptionValue("InvoiceNumberingPerLocation", "False").ToLower() = "true"
    End Function

#End Region

#Region "Database"

    ''' <summary>
    ''' The database server's name: the registry value "LocalSQLServer" (default .\MP), or this computer's
    ''' name when that value is this computer's loopback address or "." (".\instance").
    ''' </summary>
    Public Shared Function getLocalSQLServer() As String
        Dim host As String = DatabaseHost()
        If host = "127.0.0.1" OrElse host = "::1" OrElse host.ToLower() = "localhost" Then Return Environment.MachineName
        Return host
    End Function

    ''' <summary>"." or ".\instance" (this computer, as SQL Server names it) is the local PostgreSQL.</summary>
    Private Shared Function DatabaseHost() As String
        ' The defaults of LocalSQLServer, LocalDBName, LocalDBUsername and LocalDBPassword are MPSettings.LoadSettings' built-in values.
        Dim server As String = GetSetting("LocalSQLServer", ".\MP")
        If server = "." OrElse server.StartsWith(".\") Then Return "127.0.0.1"
        Return server
    End Function

    ''' <summary>The database name (registry value "LocalDBName", default vellaLix).</summary>
    Public Shared Function getLocalDBName() As String
        Return GetSetting("LocalDBName", "vellaLix")
    End Function

    ''' <summary>The name of the database service (registry value "InstanceName", default postgresql).</summary>
    Public Shared Function getInstanceName() As String
        Return GetSetting("InstanceName", "postgresql")
    End Function

    ''' <summary>Whether this computer works with a database shared over the network (registry value "NetworkVersion").</summary>
    Public Shared Function getIsNetworkVersion() As Boolean
        Return GetBooleanSetting("NetworkVersion")
    End Function

    Public Shared Function GetConnectionString() As String
        Dim builder As New NpgsqlConnectionStringBuilder()
        builder.Host = DatabaseHost()
        builder.Database = getLocalDBName()
        builder.Username = GetSetting("LocalDBUsername", "vellaLixApp")
        Dim password As String = GetSetting("LocalDBPassword", "")
        builder.Password = If(password = "", "DB_PASSWORD_PLACEHOLDER", Decrypt(password, True))
        Return builder.ConnectionString
    End Function

    ''' <summary>A command on the database; its T-SQL text is turned into PostgreSQL when it runs. The caller opens the connection.</summary>
    Public Shared Function getDBCommand() As IDbCommand
        Return SqlServerStandIn.TSql.CreateCommand(GetConnectionString())
    End Function

    ''' <summary>A command for reports, on the same database as getDBCommand.</summary>
    Public Shared Function getDBReportCommand() As IDbCommand
        Return SqlServerStandIn.TSql.CreateCommand(GetConnectionString())
    End Function

    ''' <summary>A command for backing up the database: its BACKUP DATABASE text runs as pg_dump.</summary>
    Public Shared Function getNetworkDBCommandForRestore() As DatabaseBackupCommand
        Return New DatabaseBackupCommand(GetConnectionString())
    End Function

    ''' <summary>An option kept in the database, or defaultValue when it has not been set.</summary>
    Public Shared Function getDBOptionValue(optionName As String, defaultValue As String) As String
        Using conn As NpgsqlConnection = OpenOptionsConnection()
            Using cmd As New NpgsqlCommand("SELECT optionvalue FROM " & OptionsTable & " WHERE optionname = @name", conn)
                cmd.Parameters.AddWithValue("name", optionName)
                Dim value As Object = cmd.ExecuteScalar()
                If value Is Nothing OrElse IsDBNull(value) Then Return defaultValue
                Return CStr(value)
            End Using
        End Using
    End Function

    Public Shared Sub setDBOptionValue(optionName As String, value As String)
        Using conn As NpgsqlConnection = OpenOptionsConnection()
            StoreOption(conn, optionName, value)
        End Using
    End Sub

    Private Shared Sub StoreOption(conn As NpgsqlConnection, optionName As String, value As String)
        Using cmd As New NpgsqlCommand("INSERT INTO " & OptionsTable & " (optionname, optionvalue) VALUES (@name, @value) " &
                                       "ON CONFLICT (optionname) DO UPDATE SET optionvalue = EXCLUDED.optionvalue", conn)
            cmd.Parameters.AddWithValue("name", optionName)
            cmd.Parameters.AddWithValue("value", If(CObj(value), DBNull.Value))
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Friend Shared Function OpenConnection() As NpgsqlConnection
        Dim conn As New NpgsqlConnection(GetConnectionString())
        conn.Open()
        Return conn
    End Function

    ''' <summary>Opens a connection; the options table is created when missing.</summary>
    Private Shared Function OpenOptionsConnection() As NpgsqlConnection
        Dim conn As NpgsqlConnection = OpenConnection()
        Using cmd As New NpgsqlCommand("CREATE TABLE IF NOT EXISTS " & OptionsTable & " (optionname text PRIMARY KEY, optionvalue text)", conn)
            Try
                cmd.ExecuteNonQuery()
            Catch ex As PostgresException When ex.SqlState = "23505" OrElse ex.SqlState = "42P07" ' created meanwhile by another connection
            End Try
        End Using
        Return conn
    End Function

#End Region

#Region "Next numbers"

    ''' <summary>
    ''' The next client ID, six digits with leading zeros. Each call takes a new number (database option
    ''' "NextClientID"), so two calls never give the same ID.
    ''' </summary>
    Public Shared Function GetNextFormattedClientID() As String
        Using conn As NpgsqlConnection = OpenOptionsConnection()
            Using tx As NpgsqlTransaction = conn.BeginTransaction()
                Lock(conn, OptionsTable)
                Dim nextID As Long = 1
                Using cmd As New NpgsqlCommand("SELECT optionvalue FROM " & OptionsTable & " WHERE optionname = 'NextClientID'", conn)
                    Dim value As Object = cmd.ExecuteScalar()
                    If value IsNot Nothing AndAlso Not IsDBNull(value) Then Long.TryParse(CStr(value), nextID)
                End Using
                StoreOption(conn, "NextClientID", (nextID + 1).ToString())
                tx.Commit()
                Return nextID.ToString("000000")
            End Using
        End Using
    End Function

    ''' <summary>Sets the next client ID to one more than the highest numeric client ID in use (1 when none).</summary>
    Public Shared Sub ResetNextClientID()
        Using conn As NpgsqlConnection = OpenOptionsConnection()
            Using tx As NpgsqlTransaction = conn.BeginTransaction()
                Lock(conn, OptionsTable)
                Dim highest As Long = 0
                Using cmd As New NpgsqlCommand("SELECT friendlyclientid FROM client WHERE friendlyclientid IS NOT NULL", conn)
                    Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                        While reader.Read()
                            Dim id As Long
                            If Long.TryParse(reader.GetString(0).Trim(), id) AndAlso id > highest Then highest = id
                        End While
                    End Using
                End Using
                StoreOption(conn, "NextClientID", (highest + 1).ToString())
                tx.Commit()
            End Using
        End Using
    End Sub

    Public Shared Function GetNextInvoiceID() As Integer
        Return NextNumber(InvoiceType, AllLocations)
    End Function

    Public Shared Function GetNextInvoiceIDByLocationID(locationID As Integer) As Integer
        Return NextNumber(InvoiceType, locationID)
    End Function

    Public Shared Function GetNextPaymentID() As Integer
        Return NextNumber(PaymentType, AllLocations)
    End Function

    Public Shared Function GetNextPaymentIDByLocationID(locationID As Integer) As Integer
        Return NextNumber(PaymentType, locationID)
    End Function

    Public Shared Function GetNextRefundID() As Integer
        Return NextNumber(RefundType, AllLocations)
    End Function

    Public Shared Function GetNextRefundIDByLocationID(locationID As Integer) As Integer
        Return NextNumber(RefundType, locationID)
    End Function

    Public Shared Function GetNextCreditID() As Integer
        Return NextNumber(CreditType, AllLocations)
    End Function

    Public Shared Function GetNextCreditIDByLocationID(locationID As Integer) As Integer
        Return NextNumber(CreditType, locationID)
    End Function

    ''' <summary>
    ''' The next number for the type and location (-1: all locations): the one stored in GeneralLedgerNextID,
    ''' or, with no row yet, one after the highest GLID of that type (and location) in GeneralLedger. It only
    ''' reads: the caller reserves the number by storing the one after it (GeneralLedgerNextIDUpdater), and
    ''' reads it to wind the counter back after deleting the last one issued.
    ''' </summary>
    Private Shared Function NextNumber(transactionTypeID As Integer, locationID As Integer) As Integer
        Using conn As NpgsqlConnection = OpenConnection()
            Using cmd As New NpgsqlCommand("SELECT glnextid FROM generalledgernextid WHERE glnextidtransactiontypeid = @type AND glnextidlocationid = @location LIMIT 1", conn)
                cmd.Parameters.AddWithValue("type", transactionTypeID)
                cmd.Parameters.AddWithValue("location", locationID)
                Dim current As Object = cmd.ExecuteScalar()
                If current IsNot Nothing AndAlso Not IsDBNull(current) Then Return CInt(current)
            End Using
            Dim sql As String = "SELECT COALESCE(MAX(glid), 0) + 1 FROM generalledger WHERE gltransactiontypeid = @type"
            If locationID <> AllLocations Then sql &= " AND gllocationid = @location"
            Using cmd As New NpgsqlCommand(sql, conn)
                cmd.Parameters.AddWithValue("type", transactionTypeID)
                cmd.Parameters.AddWithValue("location", locationID)
                Return CInt(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    Private Shared Sub Lock(conn As NpgsqlConnection, table As String)
        Using cmd As New NpgsqlCommand("LOCK TABLE " & table & " IN EXCLUSIVE MODE", conn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

#End Region

End Class
