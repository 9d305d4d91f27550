' Gives forms one object for opening an Access file and running table-level reads and writes.
' ConnectToData must be called first, because it creates the adaptor that the data members forward
' to, and it creates it even when the connection check then fails. Setting Table loads the whole
' table, ordered by SortBy when that is set. The delete calls act on the table named last.
Imports Fenromex.Database
Public Class EzyDatabase
    Dim con As Connection = New Connection()
    Dim OleDbdata As OleDbAdaptor
    Public Function ConnectToData(ByVal filename As String) As Boolean
        OleDbdata = New OleDbAdaptor(con)
        Return con.ConnectToData(filename) = 1
    End Function
    Public Function ConnectToData(ByVal filename As String, ByVal password As String) As Boolean
        OleDbdata = New OleDbAdaptor(con)
        Return con.ConnectToData(filename, password) = 1
    End Function
    Dim _table As String
    Public Property SortBy As String
    Public Property Table() As Object
        Get
            Return _table
        End Get
        Set(ByVal value As Object)
            ' Set SortBy before Table, since SortBy is read only here. With Table "Orders" and
            ' SortBy "Date" this runs select * from [Orders] order by [Date] ASC, and an empty
            ' SortBy adds no ordering. IIf evaluates both branches, so QuoteName(SortBy) runs even
            ' then and gives [] for an empty name.
            OleDbdata.SelectSql("select * from " & QuoteName(CStr(value)) & _
                                IIf(SortBy <> "", " order by " & QuoteName(SortBy) & " ASC", ""))
            ' The name is stored only after the query succeeds, so a failed load keeps the
            ' previous name.
            _table = value
        End Set
    End Property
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
    Public Function RowsCount() As Long
        Return OleDbdata.RowsCount()
    End Function
    Public Function GetItem(ByVal col As String, _
                       ByVal row As Integer) As Object
        Return OleDbdata.GetItem(col, row)

    End Function
    Public Sub Fill(ByRef ListBox As Windows.Forms.ListBox, _
                      ByVal col As String)
        OleDbdata.Fill(ListBox, col)
    End Sub
    Public Sub Fill(ByRef stringList As Collections.Generic.List(Of String), _
                     ByVal col As String)
        OleDbdata.Fill(stringList, col)
    End Sub
    Public Function INSERT(ByVal TableName As String, _
                           ByVal ParamArray Data() As DataInner) As Boolean
        Return OleDbdata.INSERT(TableName, Data) = 1
    End Function
    Public Function UPDATE(ByVal TableName As String, _
                            ByVal ID_Row As DataInner, _
                            ByVal ParamArray Data() As DataInner) As Integer
        Return OleDbdata.UPDATE(TableName, ID_Row, Data)
    End Function
    Public Function UPDATE(ByVal rownumber As Integer, _
                           ByVal ParamArray Data() As Database.DataInner)
        Return OleDbdata.UPDATE(rownumber, Data) = 1
    End Function
    Public Sub DELETE(ByVal ID_Row As DataInner)
        OleDbdata.DELETE(Table, ID_Row)
    End Sub

    Public Sub DELETE(ByVal rownumber As Integer)
        OleDbdata.DELETE(Table, rownumber)
    End Sub
End Class
