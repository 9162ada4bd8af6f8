Imports System.IO
Imports Mono.Data.Sqlite

' The databases that the tests fill: one of a test's own from the shipped schema, or the running site's.
Public Module TestDb
    Public ReadOnly RepoRoot As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", ".."))

    ' A new database from src/App_Data/schema.sql, in a new folder that becomes the data layer's DataDirectory.
    Public Sub Create(ByVal rows As String)
        Dim folder As String = Path.Combine(Path.GetTempPath(), "cas-test-" + Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        AppDomain.CurrentDomain.SetData("DataDirectory", folder)
        Run(Path.Combine(folder, "cas.db"), File.ReadAllText(Path.Combine(RepoRoot, "src", "App_Data", "schema.sql")) + rows)
    End Sub

    Public Sub Run(ByVal dbFile As String, ByVal sql As String)
        Using con As New SqliteConnection("Data Source=" + dbFile), cmd As New SqliteCommand(sql, con)
            con.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub
End Module
