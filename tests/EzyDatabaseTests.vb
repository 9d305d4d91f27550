''' <summary>
''' Checks EzyDatabase and OleDbAdaptor against a new Persons file in each test: opening files,
''' reading rows in SortBy order, filling lists and controls, and writing with INSERT, UPDATE and
''' DELETE. Every write is checked by reading the file again through Persons.Names.
''' </summary>
Public Class EzyDatabaseTests
    <Fact>
    Public Sub ConnectToDataOpensOnlyADatabaseFile()
        Dim path As String = Persons.NewFile()
        Assert.True(New EzyDatabase().ConnectToData(path))
        ' A password is accepted even though only the Data Source is passed on to SQLite.
        Assert.True(New EzyDatabase().ConnectToData(path, "secret"))
        Assert.False(New EzyDatabase().ConnectToData(path & ".missing.mdb"))
        File.Copy(path, path & ".COPY.MDB")
        Assert.True(New EzyDatabase().ConnectToData(path & ".COPY.MDB"))
        Dim text As String = IO.Path.Combine(IO.Path.GetDirectoryName(path), "Notes.mdb")
        File.WriteAllText(text, "This is not a database, only some text to fill the header page.")
        ' Text in a .mdb file fails, because Open runs a query on sqlite_master, and that query
        ' fails on a file that is not a database.
        Assert.False(New EzyDatabase().ConnectToData(text))
    End Sub

    <Fact>
    Public Sub TableGivesTheRowsInSortByOrder()
        Dim db As New EzyDatabase
        db.ConnectToData(Persons.NewFile())
        db.SortBy = "Name"
        db.Table = "Persons"
        Assert.Equal(3L, db.RowsCount())
        ' In Name order the rows are Ann, Bob and Cid, so position 1 is Bob.
        Assert.Equal("Bob", db.GetItem("Name", 1))
        Dim list As New List(Of String)
        db.Fill(list, "Name")
        Assert.Equal({"Ann", "Bob", "Cid"}, list)
        Dim photos As New List(Of String)
        db.Fill(photos, "Photo")
        ' All three Photo values are null, so the list matches an array of three Nothing entries.
        Assert.Equal(New String(2) {}, photos)
        Dim box As New ListBox
        db.Fill(box, "Age")
        ' Ages come back as Long in Name order: Ann 30, Bob 25, Cid 41.
        Assert.Equal({30L, 25L, 41L}, box.Items.Cast(Of Long))
        Assert.Throws(Of ArgumentException)(Sub() db.Table = "Per]sons")
    End Sub

    <Fact>
    Public Sub InsertUpdateAndDeleteReachTheFile()
        Dim path As String = Persons.NewFile()
        Dim db As New EzyDatabase
        db.ConnectToData(path)
        db.SortBy = "ID"
        db.Table = "Persons"
        Assert.True(db.INSERT("Persons", New DataInner("ID", 4), New DataInner("Name", "Dee"), New DataInner("Age", 19)))
        Assert.Equal(1, db.UPDATE("Persons", New DataInner("ID", 2), New DataInner("Name", "Anna"), New DataInner("Age", 31)))
        Assert.Equal({"Cid", "Anna", "Bob", "Dee"}, Persons.Names(path))
        ' Position 2 in ID order is Bob (ID 3), who becomes Bo.
        Assert.True(db.UPDATE(2, New DataInner("Name", "Bo")))
        Assert.Equal({"Cid", "Anna", "Bo", "Dee"}, Persons.Names(path))
        db.DELETE(New DataInner("ID", 1))
        Assert.Equal({"Anna", "Bo", "Dee"}, Persons.Names(path))
        ' Table is set again before deleting by position; with Cid gone, position 1 is Bo.
        db.Table = "Persons"
        db.DELETE(1)
        Assert.Equal({"Anna", "Dee"}, Persons.Names(path))
    End Sub

    <Fact>
    Public Sub SelectSqlWithDataSelGivesOnlyTheMatchingRows()
        Dim con As New Connection(Persons.NewFile())
        Dim adaptor As New OleDbAdaptor(con)
        adaptor.SelectSql("SELECT * FROM Persons WHERE Age < ? ORDER BY ID", New DataSel("Age", 35, DbType.Int32))
        Dim box As New ComboBox
        adaptor.Fill(box, "Name")
        Assert.Equal({"Ann", "Bob"}, box.Items.Cast(Of String))
        ' Every non-empty name is greater than "", so all three rows match.
        adaptor.SelectSql("SELECT * FROM Persons WHERE Name > ? ORDER BY ID", New DataSel("Name", ""))
        Assert.Equal(3L, adaptor.RowsCount())
    End Sub
End Class
