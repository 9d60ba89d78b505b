Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        frm = Me

        'Add any initialization after the InitializeComponent() call

    End Sub

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Components are released only on an explicit Dispose, not during finalization.
        If disposing Then
            ' components can be Nothing, so it is checked before use.
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' Runs in both cases so the base form always cleans up.
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer

#End Region

    Public dvOpen As Boolean = False
    Private selectMode As Boolean = False

End Class
