Partial Public Class dataviewer

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private Sub dataviewer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub dataviewer_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Resize

    End Sub

    Private Sub dataText_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dataText.TextChanged

    End Sub

    Private Sub dataviewer_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        ' When closed, the dataviewer shouldn't just quit...
        ' Instead of unloading the form, it should uncheck the menuitem and stuff.
        ' Then #he user can use the menuItem to unload it, or justread it... instead of clicking away a dialog each time.
        frm.menuShowWfData.Checked = False
        ' The menu and context-menu items mirror one state, so both are unchecked; clearing only
        ' one leaves them out of step.
        frm.contxtMenuShowWfData.Checked = False
        ' Clearing the flag records on the main window that this viewer is no longer open.
        frm.dvOpen = False

    End Sub
End Class
