''' <summary>
''' Fetches the location key through common, then creates and shows a new Form1 window.
''' </summary>
Friend Module commandline

    Public Sub startMainWindow()
        common.fetchDynaTraxLocationKey()
        Dim f As New Form1
        f.Visible = True
        f.Show()
    End Sub

End Module
