''' <summary>
''' Reads places from an Access file through EzyDatabase and shows them in a TreeViewMu by key and
''' parent key, children listed before their parents.
''' </summary>
Module Program
    Sub Main()
        ' The part Access would do: a small database, here a SQLite file with a .mdb name.
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName() & ".mdb")
        Using con As New SqliteConnection("Data Source=" & path)
            con.Open()
            Call New SqliteCommand("CREATE TABLE Places (ID integer primary key, Code text, Parent text, Title text);" &
                "INSERT INTO Places (Code, Parent, Title) VALUES ('paris', 'fr', 'Paris'), ('lyon', 'fr', 'Lyon')," &
                " ('fr', 'eu', 'France'), ('eu', '', 'Europe'), ('tokyo', 'jp', 'Tokyo'), ('jp', 'as', 'Japan'), ('as', '', 'Asia')", con).ExecuteNonQuery()
        End Using

        Dim db As New Fenromex.EzyDatabase
        If Not db.ConnectToData(path) Then
            Console.WriteLine("Cannot open " & path)
            Return
        End If
        db.SortBy = "ID"
        db.Table = "Places"

        Dim form As New Form With {.Text = "Places"}
        Dim tree As New FenroLor.TreeViewMu With {.Dock = DockStyle.Fill}
        form.Controls.Add(tree)
        For row As Integer = 0 To CInt(db.RowsCount()) - 1
            If db.GetItem("Parent", row) = "" Then
                tree.Add(db.GetItem("Code", row), db.GetItem("Title", row))
            Else
                tree.Add(db.GetItem("Code", row), db.GetItem("Title", row), db.GetItem("Parent", row))
            End If
        Next
        form.Show()
        Application.DoEvents()
        Print(tree.Nodes)
        form.Close()
        IO.File.Delete(path)
    End Sub

    Private Sub Print(ByVal nodes As TreeNodeCollection)
        For Each node As TreeNode In nodes
            Console.WriteLine(New String(" "c, 2 * node.Level) & node.Text)
            Print(node.Nodes)
        Next
    End Sub
End Module
