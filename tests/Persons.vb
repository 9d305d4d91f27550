Module Persons
    ''' <summary>
    ''' Makes the database Access would hold, as a SQLite file with a .mdb name in a new folder
    ''' whose name has a space: table Persons, rows Cid (ID 1), Ann (ID 2) and Bob (ID 3), and an empty table Empty.
    ''' </summary>
    Function NewFile() As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName() & " db", "Persons.mdb")
        Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        Using con As New SqliteConnection("Data Source=" & path)
            con.Open()
            Call New SqliteCommand("CREATE TABLE Persons (ID integer primary key, Name text, Age integer, Born datetime, Photo blob); CREATE TABLE Empty (ID integer primary key);" &
                "INSERT INTO Persons (ID, Name, Age, Born) VALUES (1, 'Cid', 41, '1985-03-01 00:00:00'), (2, 'Ann', 30, '1996-05-02 00:00:00'), (3, 'Bob', 25, '2001-07-03 00:00:00')", con).ExecuteNonQuery()
        End Using
        Return path
    End Function

    ''' <summary>
    ''' The file's Persons rows in ID order, read back through a new EzyDatabase.
    ''' </summary>
    Function ReadBack(ByVal path As String) As EzyDatabase
        Dim db As New EzyDatabase
        db.ConnectToData(path)
        db.SortBy = "ID"
        db.Table = "Persons"
        Return db
    End Function

    Function Names(ByVal path As String) As String()
        Dim list As New List(Of String)
        ReadBack(path).Fill(list, "Name")
        Return list.ToArray()
    End Function
End Module
