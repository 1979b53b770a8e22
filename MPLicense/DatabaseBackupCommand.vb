Imports System.Diagnostics
Imports System.IO
Imports Npgsql

''' <summary>
''' The command Config.getNetworkDBCommandForRestore gives. PostgreSQL has no BACKUP DATABASE statement,
''' so that text (with parameters @DatabaseName and @BackupFile) runs pg_dump into the file; any other
''' text runs on the database as T-SQL turned into PostgreSQL.
''' </summary>
Public Class DatabaseBackupCommand
    Implements IDisposable

    ''' <summary>
    ''' Parsed once from the connection string, so Backup can hand pg_dump the same host, user and
    ''' password the command's own connection uses.
    ''' </summary>
    Private ReadOnly _builder As NpgsqlConnectionStringBuilder
    Private ReadOnly _command As NpgsqlCommand

    Public Sub New(connectionString As String)
        _builder = New NpgsqlConnectionStringBuilder(connectionString)
        ' The command owns this connection and Dispose disposes it; it is never opened here, so a
        ' caller must open Connection before running any text other than a backup.
        _command = New NpgsqlCommand() With {.Connection = New NpgsqlConnection(connectionString)}
    End Sub

    Public Property CommandText As String
    Public Property CommandType As CommandType = CommandType.Text
    ''' <summary>
    ''' Copied onto the inner command only when the text runs on the database; the pg_dump path does
    ''' not use it.
    ''' </summary>
    Public Property CommandTimeout As Integer = 30

    Public ReadOnly Property Parameters As NpgsqlParameterCollection
        Get
            Return _command.Parameters
        End Get
    End Property

    Public ReadOnly Property Connection As NpgsqlConnection
        Get
            Return _command.Connection
        End Get
    End Property

    Public Function ExecuteNonQuery() As Integer
        ' Leading spaces and letter case are ignored, so "  backup database x" also runs pg_dump;
        ' the rest of the text is not read, since the names come from the parameters, and -1 comes
        ' back without using the connection.
        If CommandText.TrimStart().StartsWith("BACKUP DATABASE", StringComparison.OrdinalIgnoreCase) Then
            Backup(CStr(ParameterValue("DatabaseName")), CStr(ParameterValue("BackupFile")))
            Return -1
        End If
        _command.CommandText = SqlServerStandIn.TSql.Rewrite(CommandText)
        _command.CommandTimeout = CommandTimeout
        Return _command.ExecuteNonQuery()
    End Function

    Private Function ParameterValue(name As String) As Object
        For Each p As NpgsqlParameter In _command.Parameters
            ' Names match with or without the leading "@" and in any case, so "@BackupFile" and
            ' "backupfile" both count; the first match wins.
            If String.Equals(p.ParameterName.TrimStart("@"c), name, StringComparison.OrdinalIgnoreCase) Then Return p.Value
        Next
        Throw New ArgumentException("Parameter @" & name & " is missing.")
    End Function

    Private Sub Backup(databaseName As String, backupFile As String)
        ' Where the separator is "/", the path "backups\vellaLix.backup" becomes
        ' "backups/vellaLix.backup".
        If Path.DirectorySeparatorChar <> "\"c Then backupFile = backupFile.Replace("\"c, Path.DirectorySeparatorChar)
        RunTool("pg_dump", String.Format("-F c -f ""{0}"" ""{1}""", backupFile, databaseName), _builder)
    End Sub

    ''' <summary>Runs a PostgreSQL program (pg_dump, pg_restore) on the connection's server as its user; a failure throws.</summary>
    Public Shared Sub RunTool(program As String, arguments As String, connection As NpgsqlConnectionStringBuilder)
        Dim info As New ProcessStartInfo(program) With {
            .Arguments = String.Format("-h ""{0}"" -U ""{1}"" ", connection.Host, connection.Username) & arguments,
            .UseShellExecute = False,
            .RedirectStandardError = True,
            .CreateNoWindow = True}
        ' The password goes in the environment variable the PostgreSQL tools read, not on the
        ' command line.
        info.EnvironmentVariables("PGPASSWORD") = connection.Password
        Using p As Process = Process.Start(info)
            ' Standard error is read to its end before waiting, so the tool cannot stall on a full
            ' error pipe; standard output is not redirected.
            Dim errors As String = p.StandardError.ReadToEnd()
            p.WaitForExit()
            ' A non-zero exit code becomes an IOException carrying the tool's error text.
            If p.ExitCode <> 0 Then Throw New IOException(program & " failed: " & errors)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _command.Connection.Dispose()
        _command.Dispose()
    End Sub

End Class
