Imports System.Data.OleDb
Imports System.Windows.Forms
Imports System.Collections.Generic

Namespace Database
''' <summary>
''' Wraps one OLE DB connection and one data adapter, and serves every read from a single cached
''' DataSet table named "Fenromex", so only the rows of the latest SelectSql are held at a time.
''' </summary>
Public Class OleDbAdaptor
    Public con As OleDbConnection
    Public sa As OleDbDataAdapter
    Private ds As New DataSet
    ''' <summary>
    ''' Starts True so the first read after construction or after any SelectSql fills the cache; the
    ''' row-based UPDATE and DELETE set it again so the next read refetches.
    ''' </summary>
    Dim changed As Boolean = True
    Public Sub New(ByVal Connection As Connection)
        Me.con = Connection

    End Sub
    ''' <summary>
    ''' Only replaces the adapter, and no query runs until a read calls CheckData. It must be called
    ''' before any read or row-based change, because otherwise sa is Nothing and CheckData returns
    ''' 0.
    ''' </summary>
    Public Sub SelectSql(ByVal Sql As String)
        sa = New OleDbDataAdapter(Sql, con)
        changed = True
    End Sub
    ''' <summary>
    ''' Parameters are added in the order given, and a Nothing ColValue is sent as DBNull. OLE DB
    ''' binds by position, so the order of Data must match the placeholders in Sql.
    ''' </summary>
    Public Sub SelectSql(ByVal Sql As String, ByVal ParamArray Data() As DataSel)
        Dim BSQL As New OleDbCommand
        BSQL.Connection = con
        BSQL.CommandType = CommandType.Text
        BSQL.CommandText = Sql
        For Each d In Data
            Dim value
            If d.ColValue Is Nothing Then
                value = System.DBNull.Value
            Else
                value = d.ColValue
            End If
            BSQL.Parameters.AddWithValue(d.VariableName, value)
        Next
        ' The result is ignored: if the connection is already open, Open throws and CheckOpen
        ' returns 0, so this call only makes sure the connection ends up open.
        CheckOpen()
        sa = New OleDbDataAdapter(BSQL)
        changed = True
    End Sub
    ''' <summary>
    ''' Returns 1 when Open succeeds and 0 on any exception, including when the connection is
    ''' already open, so 0 alone does not mean the connection is unusable.
    ''' </summary>
    Private Function CheckOpen() As Integer
        Try
            con.Open()
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Refills the cache when RefreshDataEveryGet is set or a new query or change is pending. It
    ''' returns 0 on any exception, for instance when no query has been set and sa is Nothing.
    ''' Clearing first keeps old rows from staying next to the new ones.
    ''' </summary>
    Private Function CheckData() As Integer
        Try
            If RefreshDataEveryGet = True Or changed = True Then
                ds.Clear()
                sa.Fill(ds, "Fenromex")
                changed = False
            End If
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function
    Private _refreshDataEveryGet As Boolean
    ''' <summary>
    ''' When True, every read refetches from the database instead of serving the cached rows.
    ''' Setting it also loads the data at once, and load failures are swallowed because CheckData
    ''' returns 0 instead of throwing.
    ''' </summary>
    Public Property RefreshDataEveryGet() As Boolean
        Get
            Return _refreshDataEveryGet
        End Get
        Set(ByVal value As Boolean)
            _refreshDataEveryGet = value
            If CheckData() = 1 Then
                ds.Clear()
                sa.Fill(ds, "Fenromex")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Unlike the reads, this refills without any condition and catches no errors, so it throws if
    ''' no query was set or the query fails.
    ''' </summary>
    Public Sub RefreshData()
        ds.Clear()
        sa.Fill(ds, "Fenromex")
    End Sub
    ''' <summary>
    ''' Returns Nothing when loading fails, so callers must check the result before using the table.
    ''' </summary>
    Public Function GetTable() As DataTable
        If CheckData() = 1 Then
            Return ds.Tables("Fenromex")
        Else
            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' The return type is Object, and a load failure returns an empty string rather than Nothing. A
    ''' missing row or column throws, because the lookup is outside CheckData's Try. A database NULL
    ''' comes back as DBNull.Value.
    ''' </summary>
    Public Function GetItem(ByVal col As String, ByVal row As Long)
        If CheckData() = 1 Then
            Return ds.Tables("Fenromex").Rows(row)(col)
        Else
            Return ""
        End If

    End Function
    Public Function RowsCount() As Long
        If CheckData() = 1 Then
            Return ds.Tables("Fenromex").Rows.Count
        Else
            Return 0
        End If

    End Function
    ''' <summary>
    ''' Appends to the existing items without clearing them, so calling it twice lists each row
    ''' twice.
    ''' </summary>
    Public Sub Fill(ByRef ListBox As ListBox, ByVal col As String)
        If CheckData() = 1 Then
            For Each oRow As DataRow In ds.Tables("Fenromex").Rows
                ListBox.Items.Add(oRow.Item(col))
            Next
        End If
    End Sub
    Public Sub Fill(ByRef ComboBox As ComboBox, ByVal col As String)
        If CheckData() = 1 Then
            For Each oRow As DataRow In ds.Tables("Fenromex").Rows
                ComboBox.Items.Add(oRow.Item(col))

            Next
        End If
    End Sub
    ''' <summary>
    ''' DBNull values become Nothing in the list, and every other value is converted with CStr.
    ''' </summary>
    Public Sub Fill(ByRef stringList As List(Of String), ByVal col As String)
        If CheckData() = 1 Then
            For Each oRow As DataRow In ds.Tables("Fenromex").Rows
                stringList.Add(If(IsDBNull(oRow.Item(col)), Nothing, CStr(oRow.Item(col))))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Joins bracketed column names with " ,". For ColNames A, B and C, UBound is 2 and the result
    ''' is "[A] ,[B] ,[C]". The counter reaches UBound on the last item, which leaves out the
    ''' trailing separator. An empty array gives "".
    ''' </summary>
    Private Function InsertColumns(ByVal Data() As DataInner)
        Dim itemCount As Integer
        Dim result As String = ""
        For Each d In Data
            result += "[" & d.ColName & "]"
            If itemCount = UBound(Data) Then
                GoTo Completed
            Else
                result += " ,"
                itemCount += 1
            End If
        Next
Completed:
        Return result
    End Function
    ''' <summary>
    ''' Uses the same join without brackets, writing ColName itself as each VALUES entry.
    ''' </summary>
    Private Function InsertValues(ByVal Data() As DataInner)
        Dim itemCount As Integer
        Dim result As String = ""
        For Each d As DataInner In Data
            result += d.ColName
            If itemCount = UBound(Data) Then
                GoTo Completed
            Else
                result += " ,"
                itemCount += 1
            End If
        Next
Completed:
        Return result
    End Function
    Private Function UpdateAssignments(ByVal Data() As DataInner)
        Dim itemCount As Integer
        Dim result As String = ""
        For Each d As DataInner In Data
            result += "[" & d.ColName & "] = @" & d.ColName
            If itemCount = UBound(Data) Then
                GoTo Completed
            Else
                result += " ,"
                itemCount += 1
            End If
        Next
Completed:
        Return result
    End Function
    ''' <summary>
    ''' Returns 1 when the statement runs, and 0 if the connection cannot be opened or execution
    ''' throws; errors are not reported in any other way.
    ''' </summary>
    Public Function INSERT(ByVal TableName As String, ByVal ParamArray Data() As DataInner) As Integer
        Dim BSQL As New OleDbCommand
        BSQL.CommandType = CommandType.Text
        BSQL.Connection = con
        For Each d In Data
            ' Parameters are created empty here and given their values by name further down.
            BSQL.Parameters.Add(BSQL.CreateParameter).ParameterName = d.ColName

        Next
        BSQL.CommandText = "INSERT INTO " & TableName & " (" & InsertColumns(Data) & ") VALUES (" & InsertValues(Data) & ")"
        For Each d In Data
            Dim value
            ' Nothing is sent as DBNull, so the column is stored as NULL.
            If d.ColValue Is Nothing Then
                value = System.DBNull.Value
            Else
                value = d.ColValue
            End If
            BSQL.Parameters(d.ColName).Value = value
        Next
        ' The connection is opened only if it is closed, so an open connection is reused and is
        ' left open after the call.
        If con.State = ConnectionState.Closed Then
            If CheckOpen() = 0 Then
                Return 0
            End If
        End If
        Try
            BSQL.ExecuteNonQuery()
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' The SET parameters are added first and the key parameter last. OLE DB binds by position, so
    ''' this order must match the statement, where the WHERE placeholder follows every SET
    ''' placeholder.
    ''' </summary>
    Public Function UPDATE(ByVal TableName As String, ByVal ID_Row As DataInner, ByVal ParamArray Data() As DataInner) As Integer
        Dim BSQL As New OleDbCommand
        BSQL.CommandType = CommandType.Text
        BSQL.Connection = con
        For Each d As DataInner In Data
            BSQL.Parameters.Add(BSQL.CreateParameter).ParameterName = "@" & d.ColName
        Next
        BSQL.CommandText = "UPDATE " + TableName & " set " & UpdateAssignments(Data) & " where [" & ID_Row.ColName & "] = @" & ID_Row.ColName
        For Each d In Data
            Dim value
            If d.ColValue Is Nothing Then
                value = System.DBNull.Value
            Else
                value = d.ColValue
            End If
            BSQL.Parameters("@" & d.ColName).Value = value
        Next
        ' Unlike the SET values, a Nothing key is passed as it is and not converted to DBNull.
        BSQL.Parameters.AddWithValue("@" & ID_Row.ColName, ID_Row.ColValue)
        If con.State = ConnectionState.Closed Then
            If CheckOpen() = 0 Then
                Return 0
            End If
        End If
        Try
            BSQL.ExecuteNonQuery()
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Edits the cached row at the given zero-based index and writes it back through an
    ''' OleDbCommandBuilder, which derives the UPDATE command from the adapter's select. That
    ''' requires the select to return a primary key or unique column. Exceptions from the write are
    ''' not caught.
    ''' </summary>
    Public Function UPDATE(ByVal rownumber As Integer, ByVal ParamArray Data() As DataInner) As Integer
        If CheckData() = 0 Then Return 0
        Dim builder As New OleDbCommandBuilder(sa)
        For Each d In Data
            ds.Tables("Fenromex").Rows(rownumber)(d.ColName) = d.ColValue
        Next
        sa.Update(ds, "Fenromex")
        ' Forces a refetch on the next read so the cache matches the database.
        changed = True
        Return 1
    End Function
    ''' <summary>
    ''' Deletes every row whose key column equals ID_Row.ColValue. It returns 1 even when no row
    ''' matched, because the affected count is not checked.
    ''' </summary>
    Public Function DELETE(ByVal TableName As String, ByVal ID_Row As DataInner) As Integer
        Dim BSQL As New OleDbCommand
        BSQL.CommandType = CommandType.Text
        BSQL.Connection = con
        BSQL.CommandText = "Delete from " + TableName & " where [" & ID_Row.ColName & "] = @" & ID_Row.ColName
        BSQL.Parameters.AddWithValue("@" & ID_Row.ColName, ID_Row.ColValue)
        If con.State = ConnectionState.Closed Then
            If CheckOpen() = 0 Then
                Return 0
            End If
        End If
        Try
            BSQL.ExecuteNonQuery()
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Marks the cached row as deleted and lets the command builder generate and run the DELETE.
    ''' Nothing is returned, so a failed load exits silently while a failed write throws.
    ''' </summary>
    Public Sub DELETE(ByVal TableName As String, ByVal rownumber As Integer)
        If CheckData() = 0 Then Exit Sub
        Dim builder As New OleDbCommandBuilder(sa)
        ds.Tables("Fenromex").Rows(rownumber).Delete()
        sa.Update(ds, "Fenromex")
        changed = True
    End Sub

End Class
End Namespace
