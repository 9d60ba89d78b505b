Public Class batchfindrep

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles matchCaseTick.CheckedChanged

    End Sub

    Private Sub batchfindrep_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Keeps the dialog above other windows, including the document being searched.
        TopMost = True
    End Sub
End Class
