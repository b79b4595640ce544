' Answers the dialogs that Form1 opens while a test clicks its buttons: the file dialog gets
' the given names and Open, a message box is read off and closed.
Public Class DialogAnswerer
    Implements IDisposable

    Private ReadOnly timer As New Timer()
    Private ReadOnly fileNames As String
    Public ReadOnly Boxes As New List(Of Form)

    Public Sub New(ByVal fileNames As String)
        Me.fileNames = fileNames
        timer.Interval = 100
        AddHandler timer.Tick, AddressOf Answer
        timer.Start()
    End Sub

    Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            If f.GetType().Name = "DialogForm" Then
                f.Controls.OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = fileNames
                f.Controls.OfType(Of Button)().First(Function(b) b.Text = "Open").PerformClick()
            ElseIf f.Modal Then
                Boxes.Add(f)
                f.Close()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub
End Class
