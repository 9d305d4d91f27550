''' <summary>
''' Checks Database.Binding against a new Persons file in each test. Bound selects every Persons row
''' in ID order, so positions 0, 1 and 2 hold Cid, Ann and Bob. Some tests bind WinForms controls
''' and show the form before reading them back. Tests that change data read the file again through
''' Persons.Names or Persons.ReadBack, a separate EzyDatabase, so they check what was written to
''' disk and not only the in-memory table.
''' </summary>
Public Class BindingTests
    Private Shared Function Bound(ByVal path As String) As Database.Binding
        Dim bind As New Database.Binding(New Connection(path))
        bind.SelectSql("SELECT * FROM Persons ORDER BY ID")
        Return bind
    End Function

    <Fact>
    Public Sub FillTOShowsTheRowsInListsAndGrids()
        Dim bind As Database.Binding = Bound(Persons.NewFile())
        Dim form As New Form, list As New ListBox, combo As New ComboBox, grid As New DataGridView
        form.Controls.AddRange({list, combo, grid})
        bind.FillTO(list, "Name")
        bind.FillTO(combo, "Name")
        bind.FillTO(grid)
        form.Show()
        ' Bound list items are not plain strings, so GetItemText is used to get the "Name" value
        ' shown for each one; the order Cid, Ann, Bob comes from ORDER BY ID.
        Assert.Equal({"Cid", "Ann", "Bob"}, Enumerable.Range(0, list.Items.Count).Select(Function(i) list.GetItemText(list.Items(i))))
        Assert.Equal("Cid", combo.Text)
        ' The new-row placeholder at the foot of the grid is left out, so only the three data rows
        ' are counted.
        Assert.Equal(3, grid.Rows.Cast(Of DataGridViewRow).Count(Function(r) Not r.IsNewRow))
        form.Close()
    End Sub

    <Fact>
    Public Sub SelectSqlGivesOnlyTheMatchingRowsAndThrowsOnABadQuery()
        Dim bind As New Database.Binding(New Connection(Persons.NewFile()))
        ' The single ? is filled from the DataSel value 35, so Cid (41) is dropped and Ann (30)
        ' and Bob (25) are kept.
        bind.SelectSql("SELECT * FROM Persons WHERE Age < ? ORDER BY ID", New DataSel("Age", 35))
        Assert.Equal({"Ann", "Bob"}, bind.GetTable().Rows.Cast(Of DataRow).Select(Function(r) r("Name")))
        ' A second SelectSql on the same Binding replaces the earlier result, so Age > 0 gives all
        ' three rows.
        bind.SelectSql("SELECT * FROM Persons WHERE Age > ?", New DataSel("Age", 0))
        Assert.Equal(3, bind.GetTable().Rows.Count)
        Assert.ThrowsAny(Of Common.DbException)(Sub() bind.SelectSql("SELECT * FROM Nowhere"))
    End Sub

    <Fact>
    Public Sub AddNewSavesWhatIsTypedAsANewRow()
        Dim path As String = Persons.NewFile()
        Dim bind As Database.Binding = Bound(path)
        Dim form As New Form, text As New TextBox
        form.Controls.Add(text)
        bind.AddBindingTO(text, "Name")
        form.Show()
        ' AutoNumber comes before AddNew so the new row takes the next ID, 3 + 1 = 4.
        bind.AutoNumber("ID", "Persons")
        bind.AddNew()
        ' Text typed into the bound box becomes the new row's Name, and Save writes it to the
        ' file.
        text.Text = "Dee"
        bind.Save()
        Assert.Equal({"Cid", "Ann", "Bob", "Dee"}, Persons.Names(path))
        Assert.Equal(4L, bind.GetMaximumIndex("ID", "Persons"))
        form.Close()
    End Sub

    <Fact>
    Public Sub BoundControlsFollowTheMovesUntilCleared()
        Dim bind As Database.Binding = Bound(Persons.NewFile())
        Dim form As New Form, text As New TextBox, label As New Label
        form.Controls.AddRange({text, label})
        bind.AddBindingTO(text, "Name")
        bind.AddBindingTO(label, "Age")
        form.Show()
        ' Starting from Cid, MoveNext lands on Ann, and the label shows her integer Age as the
        ' text "30".
        bind.MoveNext()
        Assert.Equal({"Ann", "30"}, {text.Text, label.Text})
        bind.MoveLast()
        Assert.Equal({"Bob", "25"}, {text.Text, label.Text})
        bind.MovePrevious()
        Assert.Equal("Ann", text.Text)
        bind.MoveFirst()
        Assert.Equal({"Cid", "41"}, {text.Text, label.Text})
        Database.Binding.ClearBinding(text, label)
        Assert.Equal(0, text.DataBindings.Count + label.DataBindings.Count)
        form.Close()
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheCurrentRowFromTheFile()
        Dim path As String = Persons.NewFile()
        Dim bind As Database.Binding = Bound(path)
        ' Ann, at position 1, becomes the current row, so she is the one deleted.
        bind.MoveNext()
        bind.Delete()
        Assert.Equal({"Cid", "Bob"}, Persons.Names(path))
    End Sub

    <Fact>
    Public Sub InsertImageStoresJpegBytesInTheCurrentRow()
        Dim path As String = Persons.NewFile()
        Dim picture As String = IO.Path.Combine(IO.Path.GetDirectoryName(path), "face.png")
        Call New Bitmap(4, 4).Save(picture, Imaging.ImageFormat.Png)
        Dim bind As Database.Binding = Bound(path)
        bind.MoveNext()
        ' The picture goes into the Photo column of Ann's row, the current one.
        bind.InsertImage(picture, "Photo")
        Dim db As EzyDatabase = Persons.ReadBack(path)
        Dim photo As Byte() = db.GetItem("Photo", 1)
        ' FF D8 is the JPEG start-of-image marker, so the PNG was re-encoded rather than stored as
        ' it was.
        Assert.Equal({&HFF, &HD8}, photo.Take(2).Select(Function(b) CInt(b)))
        Assert.IsType(Of DBNull)(db.GetItem("Photo", 0))
    End Sub

    <Fact>
    Public Sub AutoNumberSeedsTheNextID()
        Dim bind As Database.Binding = Bound(Persons.NewFile())
        Assert.Equal(3, bind.GetMaximumIndex("ID", "Persons"))
        ' A table with no rows gives -1.
        Assert.Equal(-1, bind.GetMaximumIndex("ID", "Empty"))
        bind.AutoNumber("ID", "Persons")
        ' The seeded ID comes back as a Long, 4.
        Assert.Equal(4L, bind.GetTable().NewRow()("ID"))
    End Sub
End Class
