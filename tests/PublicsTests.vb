''' <summary>
''' Checks the Publics helpers with round trips: raw bytes through a file, a bitmap through GIF
''' bytes, text through Encrypt and Decrypt, and values quoted into SQL by CommandBuilder.
''' </summary>
Public Class PublicsTests
    <Fact>
    Public Sub ImageFileBytesRoundTrip()
        ' These bytes are not an image, so passing the round trip shows the bytes are copied as
        ' they are, not decoded.
        Dim bytes As Byte() = {0, 1, 2, 255, 128, 7}
        Dim path As String = IO.Path.GetTempFileName()
        Publics.BytestoImageFile(path, bytes)
        Assert.Equal(bytes, Publics.ImageFiletoBytes(path))
        File.Delete(path)
    End Sub

    <Fact>
    Public Sub ImagetoBytesGivesGifThatReadsBack()
        Dim bmp As New Bitmap(3, 2)
        Dim colors As Color() = {Color.Red, Color.Blue, Color.White, Color.Black, Color.Lime, Color.Red}
        For i As Integer = 0 To 5
            bmp.SetPixel(i Mod 3, i \ 3, colors(i))
        Next
        ' GIF keeps a palette, so the pixels are compared from the second round trip on.
        Dim gif As Bitmap = Publics.BytestoImage(Publics.ImagetoBytes(bmp))
        Dim bytes As Byte() = Publics.ImagetoBytes(gif)
        ' The first three bytes are the GIF signature.
        Assert.Equal("GIF", Text.Encoding.ASCII.GetString(bytes, 0, 3))
        Dim back As Bitmap = Publics.BytestoImage(bytes)
        Assert.Equal(bmp.Size, back.Size)
        For i As Integer = 0 To 5
            Assert.Equal(gif.GetPixel(i Mod 3, i \ 3), back.GetPixel(i Mod 3, i \ 3))
        Next
        ' Red and blue stay distinct colours after the palette reduction.
        Assert.NotEqual(back.GetPixel(0, 0), back.GetPixel(1, 0))
    End Sub

    <Fact>
    Public Sub DecryptGivesBackWhatEncryptHid()
        ' The ö checks that text beyond ASCII comes back whole.
        Dim cipher As String = Publics.Encrypt("Hello, wörld", "pass phrase")
        Assert.NotEqual("Hello, wörld", cipher)
        Assert.Equal("Hello, wörld", Publics.Decrypt(cipher, "pass phrase"))
    End Sub

    <Fact>
    Public Sub CommandBuilderQuotesEachValueInOrder()
        ' Each %P takes the next value in order, wrapped in single quotes, with a quote inside the
        ' value doubled.
        Assert.Equal("SELECT * FROM T WHERE A = 'x' AND B = 'O''Neil'",
                     Publics.CommandBuilder("SELECT * FROM T WHERE A = %P AND B = %P", "x", "O'Neil"))
        ' A %P inside an inserted value is not replaced again.
        Assert.Equal("A = '50%P' AND B = 'x'", Publics.CommandBuilder("A = %P AND B = %P", "50%P", "x"))
    End Sub
End Class
