Public Class Smoke
    <Fact>
    Public Sub DatabaseIsReachable()
        Using cn As New Npgsql.NpgsqlConnection("Host=127.0.0.1;Username=postgres;Password=postgres;Database=postgres")
            cn.Open()
            Using cmd As New Npgsql.NpgsqlCommand("select 1", cn)
                Assert.Equal(1, CInt(cmd.ExecuteScalar()))
            End Using
        End Using
    End Sub
End Class
