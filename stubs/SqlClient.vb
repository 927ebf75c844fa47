' Stand-in for System.Data.SqlClient (SQL Server), which this machine does not have: the members
' the project calls, over a SQLite file (Microsoft.Data.Sqlite). The connection string's
' "data source" names the file; its other keys are ignored. T-SQL the project sends is taken as
' SQLite reads it, with GETDATE() registered on open and "SELECT TOP n" turned into LIMIT n.

Namespace System.Data.SqlClient

    Public Class SqlConnection
        Implements IDisposable

        Friend ReadOnly Sqlite As SqliteConnection

        Public Sub New(connectionString As String)
            Dim ficheiro As String = ""
            For Each par As String In connectionString.Split(";"c)
                Dim kv As String() = par.Split("="c)
                If kv.Length = 2 AndAlso kv(0).Trim().ToLowerInvariant() = "data source" Then ficheiro = kv(1).Trim()
            Next
            Sqlite = New SqliteConnection("Data Source=" & ficheiro)
        End Sub

        Public Sub Open()
            Sqlite.Open()
            Sqlite.CreateFunction("GETDATE", Function() DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
        End Sub

        Public Sub Close()
            Sqlite.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Sqlite.Dispose()
        End Sub
    End Class

    Public Class SqlCommand
        Implements IDisposable

        Friend ReadOnly Comando As SqliteCommand
        Public ReadOnly Property Connection As SqlConnection

        Public Sub New(sql As String, cn As SqlConnection)
            Connection = cn
            Comando = cn.Sqlite.CreateCommand()
            ' SELECT TOP n ... becomes SELECT ... LIMIT n
            Dim m As Match = Regex.Match(sql, "^\s*SELECT\s+TOP\s*\(?\s*(@?\w+)\s*\)?", RegexOptions.IgnoreCase)
            If m.Success Then sql = "SELECT " & sql.Substring(m.Length) & " LIMIT " & m.Groups(1).Value
            Comando.CommandText = sql
        End Sub

        Public ReadOnly Property Parameters As SqliteParameterCollection
            Get
                Return Comando.Parameters
            End Get
        End Property

        Public Function ExecuteNonQuery() As Integer
            Return Comando.ExecuteNonQuery()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Comando.Dispose()
        End Sub
    End Class

    Public Class SqlDataAdapter
        Implements IDisposable

        Public ReadOnly Property SelectCommand As SqlCommand

        Public Sub New(sql As String, cn As SqlConnection)
            SelectCommand = New SqlCommand(sql, cn)
        End Sub

        ''' <summary>
        ''' Adds the rows of the query to table. As SQL Server does, a BIT column comes back as Boolean
        ''' and a DATETIME column as DateTime; other values come as SQLite stores them.
        ''' </summary>
        Public Function Fill(table As DataTable) As Integer
            Dim n As Integer = 0
            Using rd As SqliteDataReader = SelectCommand.Comando.ExecuteReader()
                For i As Integer = 0 To rd.FieldCount - 1
                    If Not table.Columns.Contains(rd.GetName(i)) Then table.Columns.Add(rd.GetName(i), GetType(Object))
                Next
                While rd.Read()
                    Dim row As DataRow = table.NewRow()
                    For i As Integer = 0 To rd.FieldCount - 1
                        If rd.IsDBNull(i) Then
                            row(rd.GetName(i)) = DBNull.Value
                        Else
                            Select Case rd.GetDataTypeName(i).ToUpperInvariant()
                                Case "BIT" : row(rd.GetName(i)) = rd.GetInt64(i) <> 0
                                Case "DATETIME" : row(rd.GetName(i)) = rd.GetDateTime(i)
                                Case Else : row(rd.GetName(i)) = rd.GetValue(i)
                            End Select
                        End If
                    Next
                    table.Rows.Add(row)
                    n += 1
                End While
            End Using
            Return n
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            SelectCommand.Dispose()
        End Sub
    End Class

End Namespace
