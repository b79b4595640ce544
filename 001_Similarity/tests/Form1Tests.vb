''' <summary>
''' Tests drive Form1 through its buttons and call its compareArray2 method directly. OpenSix writes
''' six files into a temporary folder, then clicks Button1 while a DialogAnswerer types their quoted
''' names into the file dialog and closes the message box that follows. The tests then check the
''' list, the summary label and the clipboard.
''' </summary>
Public Class Form1Tests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test writes into its own random folder.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    ' Tile t of a graphics file holds t + 1 in every byte, so no tile is empty.
    Private Function GraphicsFile(ByVal name As String, ByVal firstByte As Integer) As String
        Dim data(4095) As Byte
        For i As Integer = 0 To data.Length - 1
            ' 4096 bytes make 128 tiles of 32 bytes; byte 40 lies in tile 1 (40 \ 32), so it holds
            ' 2.
            data(i) = CByte(i \ 32 + 1)
            ' With 255, the first byte of every tile differs from a.bin; -1 leaves the tiles
            ' alone.
            If i Mod 32 = 0 AndAlso firstByte >= 0 Then data(i) = CByte(firstByte)
        Next
        Return WriteFile(name, data)
    End Function

    Private Function WriteFile(ByVal name As String, ByVal data() As Byte) As String
        Directory.CreateDirectory(folder)
        File.WriteAllBytes(Path.Combine(folder, name), data)
        ' The quoted path with a trailing space lets the names be joined into one string for the
        ' dialog's name box.
        Return """" + Path.Combine(folder, name) + """ "
    End Function

    ' Clicks Open with two alike files, one that differs in every tile, two blank ones and one
    ' of another size, the way a user picks them in the file dialog.
    Private Function OpenSix() As Form1
        Dim form As New Form1()
        form.Show()
        Dim names As String = GraphicsFile("a.bin", -1) + GraphicsFile("b.bin", -1) + GraphicsFile("c.bin", 255) +
            WriteFile("e1.bin", New Byte(4095) {}) + WriteFile("e2.bin", New Byte(4095) {}) + WriteFile("odd.bin", New Byte(99) {})
        Using answerer As New DialogAnswerer(names)
            form.Button1.PerformClick()
            ' Exactly one message box must have appeared and been closed.
            Assert.Single(answerer.Boxes)
        End Using
        Return form
    End Function

    <Fact>
    Public Sub OpenListsTheAlikePairAndCountsOnlyThePairsCompared()
        Dim form As Form1 = OpenSix()
        Dim item As String = Assert.Single(form.ListBox1.Items.Cast(Of String)())
        Assert.StartsWith((1.0).ToString("P") + ":", item)
        Assert.EndsWith("a.bin, " + Path.Combine(folder, "b.bin"), item)
        ' Six files make fifteen pairs; the blank pair scores 0 rather than NaN.
        Assert.Contains("15 comparisons were made and 1 similar files were found.", form.Label3.Text)
        Assert.Contains(String.Format("{0:P}", 1 / 15), form.Label3.Text)
        form.Close()
    End Sub

    <Fact>
    Public Sub ClipboardCopiesTheList()
        Dim form As Form1 = OpenSix()
        form.Button2.PerformClick()
        Assert.Equal(form.ListBox1.Items(0).ToString() + vbCrLf, Clipboard.GetText())
        form.Close()
    End Sub

    <Fact>
    Public Sub CompareLeavesMatchingEmptyTilesOutOfTheShare()
        Dim form As New Form1()
        Dim one(127)() As Integer, other(127)() As Integer
        For t As Integer = 0 To 127
            one(t) = Enumerable.Repeat(t + 1, 32).ToArray()
            other(t) = If(t < 10, one(t), Enumerable.Repeat(200, 32).ToArray())
        Next
        one(0) = New Integer(31) {}
        other(0) = New Integer(31) {}
        ' Tiles 0 and 1 are now all-zero on both sides.
        one(1) = other(0)
        other(1) = other(0)
        ' Leaving out the two empty tiles leaves 126; tiles 2 to 9 match, so 8 / 126.
        Assert.Equal(8 / 126, form.compareArray2(one, other, 0.5), 10)
        Dim blank(127)() As Integer
        For t As Integer = 0 To 127
            blank(t) = New Integer(31) {}
        Next
        Assert.Equal(0.0, form.compareArray2(blank, blank, 0.5))
        Assert.Equal(0.0, form.compareArray2(one, Nothing, 0.5))
        ' A missing array or one with only 64 tiles scores 0.
        Assert.Equal(0.0, form.compareArray2(one, other.Take(64).ToArray(), 0.5))
    End Sub
End Class
