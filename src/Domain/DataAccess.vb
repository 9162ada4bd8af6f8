Imports System.Configuration
Imports Mono.Data.Sqlite

Namespace Cylaza.Mediware.CAS.Domain
    ' Runs the data layer's SQL on the SQLite database of the connection string "CAS".
    ' Parameters come in pairs: name, value.
    Friend Class DataAccess

        ''' <summary>
        ''' The adapter opens the connection for the fill and closes it afterwards, which is why
        ''' this method never calls Open, unlike Execute.
        ''' </summary>
        Public Shared Function GetTable(ByVal sql As String, ByVal ParamArray parameters() As Object) As DataTable
            Dim dt As New DataTable
            ' The connection is taken from the command into the Using block so it is disposed
            ' together with the command. CreateCommand makes a new connection for each call, so no
            ' two calls share one.
            Using cmd As SqliteCommand = CreateCommand(sql, parameters), con As SqliteConnection = cmd.Connection, da As New SqliteDataAdapter(cmd)
                da.Fill(dt)
            End Using
            Return dt
        End Function

        ''' <summary>
        ''' Returns the count of rows the statement changed. MarkBill reads a count above zero as
        ''' saved.
        ''' </summary>
        Public Shared Function Execute(ByVal sql As String, ByVal ParamArray parameters() As Object) As Integer
            Using cmd As SqliteCommand = CreateCommand(sql, parameters), con As SqliteConnection = cmd.Connection
                con.Open()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Private Shared Function CreateCommand(ByVal sql As String, ByVal parameters() As Object) As SqliteCommand
            Dim cmd As New SqliteCommand(sql, New SqliteConnection(ConfigurationManager.ConnectionStrings("CAS").ConnectionString))
            ' Even indexes are names and odd indexes are values. An empty array adds no parameter.
            ' With 5 elements, i runs 0 and 2, so the last element is dropped.
            For i As Integer = 0 To parameters.Length - 2 Step 2
                cmd.Parameters.AddWithValue(parameters(i), parameters(i + 1))
            Next
            Return cmd
        End Function
    End Class
End Namespace
