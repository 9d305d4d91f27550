' Holds one OleDbConnection and sets its connection string from the database file's extension. It
' checks that string by opening and closing the connection once, returning 1 on success and 0 on
' failure. The conversion operators hand out the inner connection itself, so a Binding built from
' this object shares it, and Open and Close act on that shared connection.
Imports System.IO
Namespace Database
Public Class Connection
    Dim con As OleDb.OleDbConnection
    Public Function ConnectToData(ByVal filename As String) As Integer

        ' A missing file returns 0 before the connection string is touched, so any earlier string
        ' stays in place.
        If Not File.Exists(filename) Then
            Return 0
        End If
        Try
            ' The extension test ignores case. A name ending in neither keeps the previous
            ' connection string, and with none set, Open fails and 0 is returned.
            If filename.EndsWith("mdb", StringComparison.OrdinalIgnoreCase) Then
                con.ConnectionString = "PROVIDER=Microsoft.Jet.OLEDB.4.0;Data Source= '" & filename & "' ;"
            ElseIf filename.EndsWith("accdb", StringComparison.OrdinalIgnoreCase) Then
                con.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source= '" & filename & "' ;Persist Security Info=False;"
            End If
            ' The test open is closed at once, so a successful call leaves the connection closed.
            con.Open()
            con.Close()
        Catch ex As Exception
            Return 0
        End Try
        Return 1
    End Function
    Public Function ConnectToData(ByVal filename As String, ByVal password As String) As Integer


        If Not File.Exists(filename) Then
            Return 0
        End If
        Try
            If filename.EndsWith("mdb", StringComparison.OrdinalIgnoreCase) Then
                ' Both providers take the password under the same Jet OLEDB key.
                con.ConnectionString = "PROVIDER=Microsoft.Jet.OLEDB.4.0;Data Source= '" & filename & "' ;Jet OLEDB:Database Password=" & password & ";"
            ElseIf filename.EndsWith("accdb", StringComparison.OrdinalIgnoreCase) Then
                con.ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source= '" & filename & "' ;Jet OLEDB:Database Password=" & password & ";"
            End If
            con.Open()
            con.Close()
        Catch ex As Exception
            Return 0
        End Try
        Return 1
    End Function
    ''' <summary>
    ''' Wraps the given connection without copying it, and the widening operator below returns that
    ''' same object.
    ''' </summary>
    Public Shared Narrowing Operator CType(ByVal initialData As OleDb.OleDbConnection) As Connection
        Return New Connection(initialData)
    End Operator
    Public Shared Widening Operator CType(ByVal initialData As Connection) As OleDb.OleDbConnection
        Return initialData.con
    End Operator
    Public Sub Open()
        con.Open()
    End Sub
    Public Sub Close()
        con.Close()
    End Sub
    Sub New()
        con = New OleDb.OleDbConnection
    End Sub
    Sub New(ByVal datapath As String)
        con = New OleDb.OleDbConnection
        ' The 1 or 0 result is not kept here, so a bad path shows up only when the connection is
        ' next opened.
        ConnectToData(datapath)
    End Sub
    Public Sub New(ByVal initialData As OleDb.OleDbConnection)
        con = initialData
    End Sub
End Class
End Namespace
