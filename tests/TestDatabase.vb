Imports Npgsql

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Base of the tests that use the database: each test starts from an empty database of its own on the
''' local PostgreSQL (a copy of a template that holds the schema), reached through the program's settings, with no user logged in.
''' </summary>
Public MustInherit Class DatabaseTest

    Private Shared ReadOnly DatabaseName As String = If(Environment.GetEnvironmentVariable("VELLALIX_TEST_DB"), "vellalix_test")
    Protected Shared ReadOnly TemplateName As String = DatabaseName & "_template"
    Private Shared _templateReady As Boolean

    Protected Sub New()
        MPLicense.Config.SetRegistryValue("LocalSQLServer", "127.0.0.1")
        MPLicense.Config.SetRegistryValue("LocalDBUsername", "postgres")
        MPLicense.Config.SetRegistryValue("LocalDBPassword", MPLicense.Config.Encrypt("postgres", True))
        MPLicense.Config.SetRegistryValue("UserID", "0")
        If Not _templateReady Then
            Recreate(TemplateName, "")
            MPLicense.Config.SetRegistryValue("LocalDBName", TemplateName)
            vellaLix.Data.Database.Connect()
            _templateReady = True
        End If
        Recreate(DatabaseName, " TEMPLATE " & TemplateName)
        MPLicense.Config.SetRegistryValue("LocalDBName", DatabaseName)
        vellaLix.Data.Database.Connect()
    End Sub

    Private Shared Sub Recreate(name As String, template As String)
        NpgsqlConnection.ClearAllPools()
        Using cn As New NpgsqlConnection("Host=127.0.0.1;Username=postgres;Password=postgres;Database=postgres;Pooling=false")
            cn.Open()
            For Each statement In {"DROP DATABASE IF EXISTS " & name & " WITH (FORCE)", "CREATE DATABASE " & name & template}
                Using cmd As New NpgsqlCommand(statement, cn)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>A new unit of work on the test database, for arranging rows and reading results back.</summary>
    Protected Shared Function NewUow() As UnitOfWork
        Return New UnitOfWork(XpoDefault.DataLayer)
    End Function

End Class
