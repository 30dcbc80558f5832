Imports System.Reflection

''' <summary>
''' Answers the modal message and input boxes that the manager opens, so that no test waits on a
''' person: each message box is recorded and closed, each input box gets the next queued answer.
''' Also starts every test in an empty data folder with a fresh firewall.
''' </summary>
Public Class Dialogs
    Implements IDisposable

    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly Answers As New Queue(Of String)
    Private WithEvents Ticker As New Timer With {.Interval = 50}

    Public Sub New()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Directory.SetCurrentDirectory(folder)
        Ticker.Start()
    End Sub

    Private Sub Ticker_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Ticker.Tick
        For Each box As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If TypeOf box Is frmManager OrElse Not box.Modal Then Continue For
            Dim input As TextBox = box.Controls.OfType(Of TextBox)().FirstOrDefault()
            If input IsNot Nothing Then
                input.Text = If(Answers.Count > 0, Answers.Dequeue(), "")
            Else
                Messages.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
            End If
            box.DialogResult = DialogResult.OK
        Next
    End Sub

    Public Function Open() As frmManager
        Dim manager As New frmManager
        manager.Show()
        Application.DoEvents()
        Return manager
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Ticker.Dispose()
        For Each manager As frmManager In Application.OpenForms.OfType(Of frmManager)().ToList()
            manager.Close()
        Next
    End Sub
End Class
