' Runs SELECT queries into a single DataSet table and exposes the rows through a BindingSource
' that forms bind to, navigate, edit and write back. SelectSql must run first: it creates the data
' adapter, the command builder that lets Update write changes, and the BindingSource used by the
' fill, binding, navigation, Save, Delete and InsertImage members. The connection is the inner one
' of the Connection object passed in, so both share it. Each new query replaces the adapter and
' BindingSource, so controls should be bound again after it.
Imports System.IO
Imports System.Drawing

Namespace Database
''' <summary>
''' All queries fill one DataSet table named "Fenromex", so only one result set is held at a time.
''' </summary>
Public Class Binding
    Dim Bind_Source As BindingSource
    Dim con As OleDb.OleDbConnection
    Dim sa As OleDb.OleDbDataAdapter
    Dim ds As New DataSet
    ''' <summary>
    ''' The Connection turns into its inner OleDbConnection through its widening operator, so this
    ''' class holds that same connection object.
    ''' </summary>
    Sub New(ByVal Connection As Database.Connection)
        con = Connection
    End Sub
    Public Sub SelectSql(ByVal Sql As String)
        CheckOpen()
        sa = New OleDb.OleDbDataAdapter(Sql, con)
        CheckData()
        ' The adapter keeps this builder, which derives INSERT, UPDATE and DELETE commands from
        ' the SELECT when Update runs. For that, the result must include a primary key or unique
        ' column.
        Dim CB As New OleDb.OleDbCommandBuilder(sa)
        Bind_Source = New BindingSource(ds, "Fenromex")
    End Sub
    ''' <summary>
    ''' Parameters are added in array order. OLE DB text commands bind them by position to ?
    ''' markers, so the order must match the SQL, whatever the names are.
    ''' </summary>
    Public Sub SelectSql(ByVal Sql As String, ByVal ParamArray Data() As DataSel)

        Dim com As New OleDb.OleDbCommand
        com.CommandType = CommandType.Text
        com.Connection = con
        com.CommandText = Sql

        For Each item As DataSel In Data
            Dim ob As Object
            ' Nothing is sent as DBNull.Value so that the parameter carries a SQL NULL.
            If item.ColValue Is Nothing Then
                ob = DBNull.Value
            Else
                ob = item.ColValue
            End If
            com.Parameters.AddWithValue(item.VariableName, ob)
        Next
        CheckOpen()
        sa = New OleDb.OleDbDataAdapter(com)
        CheckData()
        Dim CB As New OleDb.OleDbCommandBuilder(sa)
        Bind_Source = New BindingSource(ds, "Fenromex")
    End Sub
    Public Function GetTable() As DataTable
        Return ds.Tables("Fenromex")
    End Function
    Public Function GetBind_Source() As BindingSource
        Return Bind_Source
    End Function
    ''' <summary>
    ''' Any exception gives 0 instead of propagating, including the one thrown when the connection
    ''' is already open, so every query can call this. Once opened, the connection stays open,
    ''' because Fill and Update close only connections they opened themselves.
    ''' </summary>
    Private Function CheckOpen() As Integer
        Try
            con.Open()
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function
    Private Function CheckData() As Integer
        ds.Clear()
        ' Rows are cleared first so they don't pile up across queries. If Fill fails, the
        ' table is left empty and the error goes on to the caller of SelectSql.
        sa.Fill(ds, "Fenromex")
        Return 1
    End Function
    ''' <summary>
    ''' Lists the chosen column of the current result, and typed text is completed from those list
    ''' items.
    ''' </summary>
    Public Sub FillTO(ByVal Cmo As ComboBox, ByVal ColumnName As String)
        Cmo.DataSource = Bind_Source
        Cmo.DisplayMember = ColumnName
        Cmo.AutoCompleteMode = Windows.Forms.AutoCompleteMode.SuggestAppend
        Cmo.AutoCompleteSource = Windows.Forms.AutoCompleteSource.ListItems
    End Sub
    Public Sub FillTO(ByVal lst As ListBox, ByVal ColumnName As String)
        lst.DataSource = Bind_Source
        lst.DisplayMember = ColumnName
    End Sub
    Public Sub FillTO(ByVal dgv As DataGridView)
        dgv.DataSource = Bind_Source
    End Sub
    ''' <summary>
    ''' Bindings are removed only from TextBox, Label, PictureBox, DateTimePicker and ComboBox.
    ''' Other controls passed in are left as they are.
    ''' </summary>
    Public Shared Sub ClearBinding(ByVal ParamArray cnl() As Control)
        For Each item As Control In cnl
            If TypeOf item Is TextBox Then
                item.DataBindings.Clear()
            ElseIf TypeOf item Is Label Then
                item.DataBindings.Clear()
            ElseIf TypeOf item Is PictureBox Then
                item.DataBindings.Clear()
            ElseIf TypeOf item Is DateTimePicker Then
                item.DataBindings.Clear()
            ElseIf TypeOf item Is ComboBox Then
                item.DataBindings.Clear()

            End If
        Next
    End Sub
    ''' <summary>
    ''' OnPropertyChanged writes the row value on each change of Text rather than on leaving the
    ''' control. A null value shows as an empty string.
    ''' </summary>
    Public Sub AddBindingTO(ByVal Cmo As ComboBox, ByVal ColumnName As String)
        Cmo.DataBindings.Add("Text", Bind_Source, ColumnName, True, _
                             DataSourceUpdateMode.OnPropertyChanged, "")
    End Sub
    Public Sub AddBindingTO(ByVal Txt As Windows.Forms.TextBox, ByVal ColumnName As String)
        Txt.DataBindings.Add("Text", Bind_Source, ColumnName, True, _
                             DataSourceUpdateMode.OnPropertyChanged, "")
    End Sub
    Public Sub AddBindingTO(ByVal lbl As Windows.Forms.Label, ByVal ColumnName As String)
        lbl.DataBindings.Add("Text", Bind_Source, ColumnName, True, _
                             DataSourceUpdateMode.OnPropertyChanged, "")
    End Sub
    ''' <summary>
    ''' Formatting is on so the binding can turn the column's stored bytes into an Image. Updates
    ''' use the default mode and are written on validation.
    ''' </summary>
    Public Sub AddBindingTO(ByVal pic As Windows.Forms.PictureBox, ByVal ColumnName As String)
        pic.DataBindings.Add("Image", Bind_Source, ColumnName, True)
    End Sub
    Public Sub AddBindingTO(ByVal pic As Windows.Forms.DateTimePicker, ByVal ColumnName As String)
        pic.DataBindings.Add("Value", Bind_Source, ColumnName, True)
    End Sub
    ''' <summary>
    ''' CancelEdit drops unsaved changes to the current row before the blank row is added. Nothing
    ''' reaches the database until Save.
    ''' </summary>
    Public Sub AddNew()
        Bind_Source.CancelEdit()
        Bind_Source.AddNew()
        ' Makes the new row current, as .NET does by itself and Mono does not.
        Bind_Source.MoveLast()

    End Sub
    Public Sub Save()
        ' EndEdit commits the row being edited into the DataTable first, or Update would not see
        ' that edit.
        Bind_Source.EndEdit()
        sa.Update(ds, "Fenromex")
    End Sub
    Public Sub Delete()
        ' Pending window messages are handled first. RemoveCurrent only marks the row deleted in
        ' the table, and Update then deletes it in the database.
        Application.DoEvents()
        Bind_Source.RemoveCurrent()
        Bind_Source.EndEdit()
        sa.Update(ds.Tables("Fenromex"))
    End Sub
    ''' <summary>
    ''' Re-encodes the file as JPEG in memory, then writes any pending row so that a newly added row
    ''' is inserted first. It stores the bytes in the given column of the row at the current
    ''' position and updates again.
    ''' </summary>
    Public Sub InsertImage(ByVal FileName As String, ByVal ColumnName As String)
        Dim ms As IO.MemoryStream = New MemoryStream
        ' The image reads from the file until it is saved, so both stay open until then.
        Using fsr As New FileStream(FileName, FileMode.Open, FileAccess.Read), img As Image = Image.FromStream(fsr)
            img.Save(ms, System.Drawing.Imaging.ImageFormat.Jpeg)
        End Using
        Bind_Source.EndEdit()
        sa.Update(ds.Tables("Fenromex"))
        ds.Tables("Fenromex").Rows(Bind_Source.Position)(ColumnName) = ms.ToArray
        ms.Close()
        Bind_Source.EndEdit()
        sa.Update(ds.Tables("Fenromex"))
    End Sub
    Public Sub MoveNext()
        Bind_Source.MoveNext()
    End Sub
    Public Sub MoveFirst()
        Bind_Source.MoveFirst()
    End Sub
    Public Sub MovePrevious()
        Bind_Source.MovePrevious()
    End Sub
    Public Sub MoveLast()
        Bind_Source.MoveLast()
    End Sub
    ''' <summary>
    ''' New rows in the DataTable then number themselves from one past the database maximum. A
    ''' maximum of 41 gives 42, 43 and so on, and an empty table (-1) starts at 0. Only the
    ''' in-memory column changes.
    ''' </summary>
    Public Sub AutoNumber(ByVal ColumnName As String, ByVal Table As String)
        ds.Tables("Fenromex").Columns(ColumnName).AutoIncrement = True
        ds.Tables("Fenromex").Columns(ColumnName).AutoIncrementSeed = GetMaximumIndex(ColumnName, Table) + 1
        ds.Tables("Fenromex").Columns(ColumnName).AutoIncrementStep = 1
    End Sub
    ''' <summary>
    ''' Opens the connection only if it is not open, and closes it again only if it was closed
    ''' before, so a connection left open by SelectSql stays open. On an empty table MAX returns
    ''' DBNull, which is reported as -1.
    ''' </summary>
    Public Function GetMaximumIndex(ByVal ColumnName As String, ByVal Table As String) As Integer
        Dim CMD As OleDb.OleDbCommand = New OleDb.OleDbCommand("SELECT MAX(" & QuoteName(ColumnName) & ") FROM " & QuoteName(Table), con)
        Dim state As ConnectionState = CMD.Connection.State

        If (CMD.Connection.State And ConnectionState.Open) <> ConnectionState.Open Then
            CMD.Connection.Open()
        End If
        Dim maxRows As Object
        Try
            maxRows = CMD.ExecuteScalar()
        Finally
            If state = ConnectionState.Closed Then CMD.Connection.Close()
        End Try

        If maxRows Is Nothing OrElse maxRows.GetType() Is GetType(DBNull) Then
            GetMaximumIndex = -1
        Else
            GetMaximumIndex = CType(maxRows, Integer)
        End If
    End Function
    ''' <summary>
    ''' Strips one pair of outer brackets, rejects any bracket left inside, and wraps the name in
    ''' brackets. " [Order Details] " gives [Order Details], "a]b" throws, and Nothing or blank
    ''' gives [].
    ''' </summary>
    Private Shared Function QuoteName(ByVal name As String) As String
        Dim n As String = If(name, "").Trim()
        If n.Length >= 2 AndAlso n.StartsWith("[") AndAlso n.EndsWith("]") Then
            n = n.Substring(1, n.Length - 2)
        End If
        If n.IndexOfAny(New Char() {"["c, "]"c}) >= 0 Then
            Throw New ArgumentException("Invalid object name: " & name)
        End If
        Return "[" & n & "]"
    End Function
End Class
End Namespace
