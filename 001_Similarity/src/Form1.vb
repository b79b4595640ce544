''' <summary>
''' Finds pairs of selected 4096-byte files whose contents largely match, reporting each pair's
''' share of identical non-empty 32-byte tiles. Button1 reads every chosen file into the shared
''' jagged field arr (file, tile, byte), then scores each pair of differently named files through
''' compareArray2. compareArray2 relies on compareArray for tile equality and tileIsEmpty to leave
''' out all-zero tiles. Pairs scoring at or above the NumericUpDown threshold are listed, and the
''' summary reports the mean score over all compared pairs. Button2 copies the listed results to the
''' clipboard.
''' </summary>
Public Class Form1
    Public arr()()() As Integer
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim threshold As Double = Convert.ToDouble(NumericUpDown1.Value)
        If OpenFileDialog1.ShowDialog <> Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If
        Dim timerStart As Double = Microsoft.VisualBasic.Timer
        ' Clearing sets every entry to Nothing before the resize keeps the surviving ones, so a
        ' file skipped in this run cannot inherit tiles loaded in an earlier run.
        If arr IsNot Nothing Then
            Array.Clear(arr, 0, arr.Length)
        End If
        Array.Resize(arr, OpenFileDialog1.FileNames.Length)
        For i As Integer = 0 To OpenFileDialog1.FileNames.Length - 1
            Dim tmp() As Byte = My.Computer.FileSystem.ReadAllBytes(OpenFileDialog1.FileNames(i))
            ' Any file of another size leaves its arr entry as Nothing; compareArray2 then scores
            ' its pairs as 0, yet they are still counted below.
            If tmp.Length <> 4096 Then
                Continue For
            End If
            'a 4096-byte file is split into 32-byte tiles.
            Array.Resize(arr(i), (tmp.Length \ 32))
            For j As Integer = 0 To tmp.Length - 1 Step 32
                Array.Resize(arr(i)(j \ 32), 32)
                For k As Integer = 0 To 31
                    arr(i)(j \ 32)(k) = tmp(k + j)
                Next
            Next
        Next
        Dim count As Integer = 0
        Dim filesThatChange As Integer = 0
        Dim comparisonsMade As Double = 0
        Dim temp1 As String = ""
        Dim temp2 As String = ""
        Me.ListBox1.Items.Clear()
        For i As Integer = 0 To arr.Length - 1
            Dim comp As Double
            ' Starting at i visits each unordered pair once, and the same-name check below skips
            ' the self pair. Only the pairs that are compared are counted.
            For j As Integer = i To arr.Length - 1
                temp1 = OpenFileDialog1.FileNames(i)
                temp2 = OpenFileDialog1.FileNames(j)
                ' Only the part after the last backslash is compared, so two same-named files in
                ' different folders are skipped just like the self pair.
                temp1 = temp1.Substring(temp1.LastIndexOf("\") + 1)
                temp2 = temp2.Substring(temp2.LastIndexOf("\") + 1)
                If (temp1 = temp2) Then
                    Continue For
                End If
                count += 1
                comp = compareArray2(arr(i), arr(j), threshold)
                If comp >= threshold Then
                    Me.ListBox1.Items.Add(comp.ToString("P") + ":" + vbTab + vbTab + temp1 + ", " + temp2)
                    filesThatChange += 1
                End If
                ' Every compared pair adds its score, whether or not it reached the threshold, so
                ' the summary's percentage is the mean over all compared pairs.
                comparisonsMade += comp
            Next
        Next
        Dim timerStop As Double = Microsoft.VisualBasic.Timer
        Dim msg As String = "Process completed in " + (timerStop - timerStart).ToString("N") + " seconds.  " + count.ToString() + " comparisons were made and " + filesThatChange.ToString() + " similar files were found.  Roughly " + String.Format("{0:P}", comparisonsMade / count) + " of the graphical data are duplicates."
        MessageBox.Show(msg)
        Me.Label3.Text = msg
    End Sub

    ''' <summary>
    ''' Tiles are equal only when both exist, have the same length and match element by element; a
    ''' Nothing on either side counts as unequal.
    ''' </summary>
    Public Function compareArray(ByRef array1() As Integer, ByRef array2() As Integer) As Boolean
        If (array1 Is Nothing) Or (array2 Is Nothing) Then
            Return False
        ElseIf array1.Length <> array2.Length Then
            Return False
        End If
        For i As Integer = 0 To array1.Length - 1
            If array1(i) <> array2(i) Then
                Return False
            End If
        Next
        Return True
    End Function
    Public Function compareArray2(ByRef array1()() As Integer, ByRef array2()() As Integer, ByVal threshold As Double) As Double
        If (array1 Is Nothing) Or (array2 Is Nothing) Then
            Return 0
        ElseIf array1.Length <> array2.Length Then
            Return 0
        End If
        Dim sims As Integer = 0
        Dim emptys As Integer = 0
        Dim count As Integer = array1.Length
        For i As Integer = 0 To array1.Length - 1
            If compareArray(array1(i), array2(i)) Then
                ' Both tiles are identical at this point, so either check finding zeros means both
                ' are empty.
                If tileIsEmpty(array1(i)) Or tileIsEmpty(array2(i)) Then
                    count -= 1
                    Continue For
                Else
                    sims += 1
                End If
            End If
        Next
        ' Tiles that match and are zero are dropped from the denominator, but tiles that differ
        ' stay in it. For example, 128 tiles with 10 matching, 2 of them empty, give 8 / 126,
        ' about 0.063. If every tile matches and is empty, no graphical data is shared: 0.
        If count = 0 Then
            Return 0
        End If
        Return sims / count
    End Function

    ''' <summary>
    ''' Returns True when every value is zero, and also for a zero-length tile because the loop
    ''' never runs.
    ''' </summary>
    Public Function tileIsEmpty(ByRef arr() As Integer) As Boolean
        For i As Integer = 0 To arr.Length - 1
            If arr(i) <> 0 Then
                Return False
            End If
        Next
        Return True
    End Function

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim str As String = ""
        ' Each list entry becomes one CRLF-terminated line, in the order it was added.
        For i As Integer = 0 To Me.ListBox1.Items.Count - 1
            str += Me.ListBox1.Items(i).ToString() + vbCrLf
        Next
        Clipboard.SetText(str)
    End Sub

    Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs)

    End Sub
End Class
