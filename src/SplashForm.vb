''' <summary>
''' Shows the splash form and repaints its picture immediately when it loads.
''' </summary>
Public Class SplashForm

    Private Sub SplashForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        PictureBox1.Refresh()
        Show()
        Refresh()
    End Sub

End Class
