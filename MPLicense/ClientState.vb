Imports Npgsql

''' <summary>State shared by every computer that works on the database.</summary>
Public Class ClientState

    ''' <summary>
    ''' When appointments were last added, changed or deleted by anyone, as the database records it: a
    ''' trigger on the Appointments table keeps the time, and both are created here on first use, the time
    ''' starting at the present.
    ''' </summary>
    Public Shared Function getLastAppointmentUpdateTime() As Date
        Using conn As NpgsqlConnection = Config.OpenConnection()
            Try
                Return ReadTime(conn)
            Catch ex As PostgresException When ex.SqlState = "42P01" ' no table yet
            End Try
            Using cmd As New NpgsqlCommand(
                "CREATE TABLE IF NOT EXISTS appointmentupdatetime (id integer PRIMARY KEY, lastupdate timestamp NOT NULL);" &
                "INSERT INTO appointmentupdatetime (id, lastupdate) VALUES (1, date_trunc('second', localtimestamp)) ON CONFLICT (id) DO NOTHING;" &
                "CREATE OR REPLACE FUNCTION appointmentupdatetime_touch() RETURNS trigger LANGUAGE plpgsql AS $f$ BEGIN " &
                "INSERT INTO appointmentupdatetime (id, lastupdate) VALUES (1, date_trunc('second', localtimestamp)) " &
                "ON CONFLICT (id) DO UPDATE SET lastupdate = EXCLUDED.lastupdate; RETURN NULL; END $f$;" &
                "CREATE OR REPLACE TRIGGER appointmentupdatetime_touch AFTER INSERT OR UPDATE OR DELETE ON appointments " &
                "FOR EACH STATEMENT EXECUTE FUNCTION appointmentupdatetime_touch();", conn)
                cmd.ExecuteNonQuery()
            End Using
            Return ReadTime(conn)
        End Using
    End Function

    Private Shared Function ReadTime(conn As NpgsqlConnection) As Date
        Using cmd As New NpgsqlCommand("SELECT lastupdate FROM appointmentupdatetime WHERE id = 1", conn)
            Dim value As Object = cmd.ExecuteScalar()
            If value Is Nothing OrElse IsDBNull(value) Then Return Nothing
            Return CDate(value)
        End Using
    End Function

End Class
