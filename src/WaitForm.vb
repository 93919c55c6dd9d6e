Public Class WaitForm

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' InitializeComponent must run before any control, such as ProgressBar1, is used.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#End Region

End Class
