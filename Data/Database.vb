Imports System.IO
Imports DevExpress.Xpo.DB
Imports Npgsql

Namespace vellaLix.Data

    ''' <summary>Starts the data layer on the database of MPLicense.Config's settings.</summary>
    Public Class Database

        ''' <summary>
        ''' Sets XpoDefault.DataLayer (creating the database when missing), creates the tables of every
        ''' persistent class of vellaLix.Data, then runs the schema scripts (embedded *.sql, in name order).
        ''' </summary>
        Public Shared Sub Connect()
            Dim connectionString As String = MPLicense.Config.GetConnectionString()
            XpoDefault.DataLayer = XpoDefault.GetDataLayer(connectionString, AutoCreateOption.DatabaseAndSchema)

            Dim assembly = GetType(Database).Assembly
            Dim types As Type() = assembly.GetTypes().Where(Function(t) t.IsClass AndAlso Not t.IsAbstract AndAlso GetType(XPBaseObject).IsAssignableFrom(t)).ToArray()
            Using session As New Session(XpoDefault.DataLayer)
                session.UpdateSchema(types)
            End Using

            Using connection As New NpgsqlConnection(connectionString)
                connection.Open()
                For Each name In assembly.GetManifestResourceNames().Where(Function(n) n.EndsWith(".sql", StringComparison.OrdinalIgnoreCase)).OrderBy(Function(n) n, StringComparer.Ordinal)
                    Using reader As New StreamReader(assembly.GetManifestResourceStream(name)), command As New NpgsqlCommand(reader.ReadToEnd(), connection)
                        command.ExecuteNonQuery()
                    End Using
                Next
            End Using
        End Sub

    End Class

End Namespace
