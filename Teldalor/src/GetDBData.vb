Imports Mono.Data.Sqlite

''' <summary>
''' The program's database: an SQLite file, made from Teldalor.sql (schema and seed, beside the
''' program) when it is missing.
''' </summary>
Public Class GetDBData
    ''' <summary>
    ''' The kinds of readings, one per meter kind of the library.
    ''' </summary>
    Public Enum MeasureType
        BGandBP
        BG
        BP
        IRT
        SPO2
    End Enum

    Friend Shared DBFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Teldalor.db3")

    Private Shared Function Open() As SqliteConnection
        Dim isNew As Boolean = Not File.Exists(DBFile)
        Dim conn As New SqliteConnection("Data Source=" & DBFile)
        conn.Open()
        If isNew Then
            Using cmd As New SqliteCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Teldalor.sql")), conn)
                cmd.ExecuteNonQuery()
            End Using
        End If
        Return conn
    End Function

    Friend Shared Function Query(ByVal sql As String) As DataTable
        Dim dt As New DataTable
        Using conn As SqliteConnection = Open(), adapter As New SqliteDataAdapter(sql, conn)
            adapter.Fill(dt)
        End Using
        Return dt
    End Function

    Friend Shared Sub Update(ByVal sql As String, ByVal parameters As Dictionary(Of String, Object))
        Using conn As SqliteConnection = Open(), cmd As New SqliteCommand(sql, conn)
            For Each p In parameters
                cmd.Parameters.AddWithValue(p.Key, p.Value)
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Class
