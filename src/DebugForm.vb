''' <summary>
''' Restores the form to the stored Debug_Window_Location on load, and prints its current location
''' to the console on each mouse press.
''' </summary>
Public Class DebugForm

    Private Sub DebugForm_Load(ByVal sender As System.Object, ByVal e As _
     System.EventArgs) Handles MyBase.Load
        Me.Location = Debug_Window_Location
    End Sub

    Private Sub DebugForm_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        Console.WriteLine(Me.Location)
    End Sub
End Class
