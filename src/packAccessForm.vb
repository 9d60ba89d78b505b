''' <summary>
''' Prompts for an access code and leaves the result in accessCode, which gets the typed text on OK
''' and an empty string on Cancel, with both buttons closing the form; OnLoad clears the field and
''' textbox each time the form loads.
''' </summary>
Public Class packAccessForm
    Inherits System.Windows.Forms.Form

    Public accessCode As String

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub buttonOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonOk.Click
        accessCode = codeTextBox.Text
        Me.Close()
    End Sub
    Private Sub buttonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonCancel.Click
        accessCode = ""
        Me.Close()
    End Sub


    Private Sub codeTextBox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles codeTextBox.TextChanged
        ' OK stays disabled until at least four characters are typed, so a shorter code can't be
        ' submitted.
        buttonOk.Enabled = (codeTextBox.Text.Length >= 4)
    End Sub

    Private Sub packAccessForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)

        accessCode = ""
        codeTextBox.Text = ""
        MyBase.OnLoad(e)

    End Sub
End Class
