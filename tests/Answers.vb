Imports System.Reflection

''' <summary>
''' Answers the modal dialogs that the code under test opens, in turn. Each reply is the text of
''' the button to press; for an input box, the text to type before OK; for a file dialog, the file
''' to open ("" presses Cancel on either). A dialog with no such button is closed. Said keeps what
''' each dialog showed: Mono's message box holds its text in the field msgbox_text.
''' </summary>
Public Class Answers
    Implements IDisposable

    Public ReadOnly Said As New List(Of String)
    Private ReadOnly Replies As Queue(Of String)
    Private ReadOnly Answered As New HashSet(Of Form)
    Private WithEvents Clock As New Timer With {.Interval = 20}

    Public Sub New(ByVal ParamArray Replies() As String)
        Me.Replies = New Queue(Of String)(Replies)
        Clock.Start()
    End Sub

    Private Sub Clock_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Clock.Tick
        For Each Dialog As Form In Application.OpenForms.Cast(Of Form).ToList
            If Not Dialog.Modal OrElse Not Answered.Add(Dialog) Then Continue For
            Dim MessageText As FieldInfo = Dialog.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            Said.Add(If(MessageText Is Nothing, String.Join(vbLf, From C As Control In Dialog.Controls Select C.Text), MessageText.GetValue(Dialog)))
            Dim Reply As String = If(Replies.Count > 0, Replies.Dequeue, "OK")
            Dim Entry As Control = Dialog.Controls.OfType(Of TextBox).FirstOrDefault
            If Entry Is Nothing Then Entry = Dialog.Controls.OfType(Of ComboBox).FirstOrDefault(Function(C) C.Text.EndsWith(".txt"))
            Dim Press As String = Reply
            If Entry IsNot Nothing Then
                Entry.Text = Reply
                Press = If(Reply = "", "Cancel", If(Entry.GetType Is GetType(TextBox), "OK", "Open"))
            End If
            Dim Target As Button = Dialog.Controls.OfType(Of Button).FirstOrDefault(Function(B) B.Text = Press)
            ' Pressed from the dialog's own message loop, so a dialog it opens is answered too.
            Dialog.BeginInvoke(If(Target Is Nothing, New MethodInvoker(AddressOf Dialog.Close), New MethodInvoker(AddressOf Target.PerformClick)))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Clock.Dispose()
    End Sub

End Class
