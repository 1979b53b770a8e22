' Stand-in for mpnetworkdbupdater.exe, the database tool that Options_DatabaseBackupPresenter.NetworkVersionRestore
' starts from the program's folder as "mpnetworkdbupdater.exe /R /BUF <file> /I <server> /D <database>". /R restores
' the backup file, the pg_dump archive that the BACKUP DATABASE stand-in (MPLicense.DatabaseBackupCommand) writes,
' into the database with pg_restore, on the local PostgreSQL that the program's settings name (<server> is that
' same server) and as their user. Exit code 5: restored, as the caller expects; 1: not restored. Our own plain code.
Imports System.IO
Imports System.Reflection
Imports Npgsql

Module Program

    Function Main(args As String()) As Integer
        ' The program names this file <its folder>\mpnetworkdbupdater.exe; where "\" separates no folders (Mono), the
        ' folder above becomes the application's base, so the assemblies beside this file are loaded from its folder.
        Dim folder = Path.GetDirectoryName(Assembly.GetEntryAssembly().Location.Replace("\"c, Path.DirectorySeparatorChar))
        AddHandler AppDomain.CurrentDomain.AssemblyResolve,
            Function(sender, e)
                Dim file = Path.Combine(folder, New AssemblyName(e.Name).Name & ".dll")
                Return If(IO.File.Exists(file), Assembly.LoadFrom(file), Nothing)
            End Function
        Return Restore(args)
    End Function

    Private Function Restore(args As String()) As Integer
        Dim value = Function(name As String) args(Array.IndexOf(args, name) + 1)
        Try
            If Not args.Contains("/R") Then Throw New ArgumentException("Only /R (restore) is supported.")
            MPLicense.DatabaseBackupCommand.RunTool("pg_restore", String.Format("--clean --if-exists -d ""{0}"" ""{1}""", value("/D"), value("/BUF")),
                                                    New NpgsqlConnectionStringBuilder(MPLicense.Config.GetConnectionString()))
            Return 5
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function

End Module
