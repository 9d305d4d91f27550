' Stand-in for the Microsoft Jet/ACE OLE DB provider, compiled into Fenromex only off Windows.
' Mono throws NotImplementedException for every System.Data.OleDb class and the Jet/ACE engine
' exists only on Windows, so these classes, with only the members that Fenromex calls, hand the
' work on to Mono.Data.Sqlite: the file named by Data Source is opened as a SQLite database.
' No engine here holds a database password, so the password key is read past.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb
    Public Class OleDbConnection
        Friend ReadOnly Sqlite As New SqliteConnection
        Private _connectionString As String
        Public Property ConnectionString As String
            Get
                Return _connectionString
            End Get
            Set(ByVal value As String)
                Dim jet As New DbConnectionStringBuilder With {.ConnectionString = value}
                Dim file As New SqliteConnectionStringBuilder With {.DataSource = CStr(jet("Data Source")), .FailIfMissing = True}
                Sqlite.ConnectionString = file.ConnectionString
                _connectionString = value
            End Set
        End Property
        Public ReadOnly Property State As ConnectionState
            Get
                Return Sqlite.State
            End Get
        End Property
        Public Sub Open()
            Sqlite.Open()
            ' SQLite reads the file only on the first query, so a file that is not a database
            ' fails here, at Open, as a bad .mdb does.
            Try
                Using check As New SqliteCommand("SELECT COUNT(*) FROM sqlite_master", Sqlite)
                    check.ExecuteScalar()
                End Using
            Catch
                Sqlite.Close()
                Throw
            End Try
        End Sub
        Public Sub Close()
            Sqlite.Close()
        End Sub
    End Class

    Public Class OleDbParameter
        Public Property ParameterName As String
        Public Property Value As Object
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Items As New List(Of OleDbParameter)
        Public Function Add(ByVal value As OleDbParameter) As OleDbParameter
            Items.Add(value)
            Return value
        End Function
        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As OleDbParameter
            Return Add(New OleDbParameter With {.ParameterName = parameterName, .Value = value})
        End Function
        Default Public ReadOnly Property Item(ByVal parameterName As String) As OleDbParameter
            Get
                Dim found As OleDbParameter = Items.Find(Function(p) p.ParameterName = parameterName)
                If found Is Nothing Then Throw New IndexOutOfRangeException("No parameter named " & parameterName)
                Return found
            End Get
        End Property
    End Class

    Public Class OleDbCommand
        Public Property Connection As OleDbConnection
        Public Property CommandType As CommandType = CommandType.Text
        Public Property CommandText As String
        Public ReadOnly Property Parameters As New OleDbParameterCollection
        Public Sub New()
        End Sub
        Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
            CommandText = sql
            Me.Connection = connection
        End Sub
        Public Function CreateParameter() As OleDbParameter
            Return New OleDbParameter
        End Function
        Public Function ExecuteNonQuery() As Integer
            Using command As SqliteCommand = ToSqlite()
                Return command.ExecuteNonQuery()
            End Using
        End Function
        Public Function ExecuteScalar() As Object
            Using command As SqliteCommand = ToSqlite()
                Return command.ExecuteScalar()
            End Using
        End Function
        ''' <summary>
        ''' Jet takes ?, @name and a bare name inside VALUES (...) as parameter markers and binds
        ''' the parameters by position; each marker becomes SQLite's ?, text in quotes or brackets
        ''' is left alone.
        ''' </summary>
        Friend Function ToSqlite() As SqliteCommand
            Dim inValues As Boolean = False
            Dim sql As String = Regex.Replace(If(CommandText, ""),
                "('[^']*'|""[^""]*""|\[[^\]]*\])|(\bVALUES\s*\()|(\))|@\w+|\?|\b[^\W\d]\w*",
                Function(m As Match) As String
                    If m.Groups(1).Success Then Return m.Value
                    If m.Groups(2).Success Then inValues = True : Return m.Value
                    If m.Groups(3).Success Then inValues = False : Return m.Value
                    If inValues OrElse m.Value.StartsWith("@") OrElse m.Value = "?" Then Return "?"
                    Return m.Value
                End Function, RegexOptions.IgnoreCase)
            Dim command As New SqliteCommand(sql, Connection.Sqlite)
            For Each p As OleDbParameter In Parameters.Items
                command.Parameters.Add(New SqliteParameter With {.Value = If(p.Value, DBNull.Value)})
            Next
            Return command
        End Function
    End Class

    Public Class OleDbDataAdapter
        Friend ReadOnly Sqlite As SqliteDataAdapter
        Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
            Me.New(New OleDbCommand(sql, connection))
        End Sub
        Public Sub New(ByVal command As OleDbCommand)
            Sqlite = New SqliteDataAdapter(command.ToSqlite())
        End Sub
        Public Function Fill(ByVal dataSet As DataSet, ByVal srcTable As String) As Integer
            Return Sqlite.Fill(dataSet, srcTable)
        End Function
        Public Function Update(ByVal dataSet As DataSet, ByVal srcTable As String) As Integer
            Return Sqlite.Update(dataSet, srcTable)
        End Function
        Public Function Update(ByVal dataTable As DataTable) As Integer
            Return Sqlite.Update(dataTable)
        End Function
    End Class

    ''' <summary>
    ''' Gives the adapter the insert, update and delete commands that Update uses.
    ''' </summary>
    Public Class OleDbCommandBuilder
        Public Sub New(ByVal adapter As OleDbDataAdapter)
            Dim builder As New SqliteCommandBuilder(adapter.Sqlite)
        End Sub
    End Class
End Namespace
