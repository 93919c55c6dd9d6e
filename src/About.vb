''' <summary>
''' The About dialog: MenuItem6_Click sets its title and the lines RichTextBox1 shows.
''' </summary>
Public Class About

End Class
