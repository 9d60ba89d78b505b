Option Strict On

Public Class regForm
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#End Region

    Private Sub okButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles okButton.Click
        submit()
    End Sub

    ''' <summary>
    ''' Sends the escaped name and email to the server and expects a reply of the form
    ''' "code|hexkey".
    ''' </summary>
    Public Sub submit()

        Dim resp As String
        Dim response As Long
        Dim theKey As String
        Dim req As String
        Dim b As Byte
        Dim d As Byte
        Dim newKey As Byte()

        ' Set regional settings to UK (for date format etc)
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-GB")

        req = "http://dynatrax.registration.example/register/index.php?name=" & Uri.EscapeDataString(userName.Text) & "&email=" & Uri.EscapeDataString(userEmail.Text)
        resp = httpFetchLine(req)
        ' A reply is only used when it is non-empty and holds a "|". Any other reply goes to the
        ' error branch.
        If resp <> "" And InStr(resp, "|") > 0 Then
            ' Val turns a non-numeric code into 0. GetBytes on the Long stores the code as 8
            ' bytes.
            response = CLng(Val(Split(resp, "|")(0)))
            theKey = Split(resp, "|")(1)
            ' Store the response values
            userData.regCode = BitConverter.GetBytes(response)
            ' Convert the hex string to bytes
            newKey = New Byte(15) {}
            ' Reads two hex characters per byte: b=0 takes characters 1-2 and b=15 takes
            ' characters 31-32. The "&h" prefix makes Val read them as hex, so "1F" gives 31.
            For b = 0 To 15
                d = CByte(Val("&h" & Mid(theKey, (b * 2) + 1, 2)))
                newKey(b) = d
            Next
            ' Validate the key
            If verifyKey(newKey, userName.Text, response) = False Then
                MsgBox("Error: The received key is invalid, registration aborted.")
                Exit Sub
            Else
                ' The confirmation request repeats the original query with conf=Y added.
                req = req & "&conf=Y"
                resp = httpFetchLine(req)
                If resp <> "OK" Then
                    MsgBox("Error: Unable to confirm key with server, registration aborted.")
                End If
                ' Store the new values
                userData.name = userName.Text
                userData.regKey = newKey
                userData.save()
                setDevAccess(False)
                Me.Close()
            End If
        Else
            ' Show the error message
            If resp = "ERR" Then
                MsgBox("Error: A registration already exists with the details you entered.")
            End If
            MsgBox("Error - Unable to register, make sure you are connected to the internet and the DynaTrax " & _
                "is not blocked by your firewall.  If you can't " & _
                "manually check for updates either, then DynaTrax cannot currently access the website - try again later. " & _
                " If you continue to have problems, then email support@registration.example for support.")
        End If

    End Sub

    Private Sub regForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        userName.Text = ""
        Me.Refresh()
        ' OK stays disabled until a text-change handler finds both fields acceptable.
        okButton.Enabled = False
    End Sub

    Private Sub userName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles userName.TextChanged
        ' OK is enabled only when a name is present and "@" appears after the first character. For
        ' example "a@b" gives InStr 2 and enables OK, while "@b" gives 1 and keeps it disabled.
        If userName.Text = "" Or InStr(userEmail.Text, "@") <= 1 Then
            okButton.Enabled = False
        Else
            okButton.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Closing here stores nothing.
    ''' </summary>
    Private Sub cancButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cancButton.Click
        Me.Close()
    End Sub

    Private Sub userEmail_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles userEmail.TextChanged
        ' This is the same test as for the name box, so editing either field re-evaluates OK.
        If userName.Text = "" Or InStr(userEmail.Text, "@") <= 1 Then
            okButton.Enabled = False
        Else
            okButton.Enabled = True
        End If
    End Sub
End Class
