Imports System.IO
Imports System.Net

Partial Public Module common
    ''' <summary>
    ''' The first line of the answer to url; "" when there is none.
    ''' </summary>
    Public Function httpFetchLine(ByVal url As String) As String
        Try
            Using w As New WebClient
                Return If(New StringReader(w.DownloadString(url)).ReadLine(), "")
            End Using
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Downloads url into filename; False when that fails.
    ''' </summary>
    Public Function httpFetchBinary(ByVal url As String, ByVal filename As String) As Boolean
        Try
            Using w As New WebClient
                w.DownloadFile(url, filename)
            End Using
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Asks the program's site for its newest version and says when that is newer than this
    ''' one; when interactive, also when it is not or when the check failed.
    ''' </summary>
    Public Sub checkForExeUpdate(ByVal interactive As Boolean)
        Dim latest As Version = Nothing
        settings.lastExeCheck = Now
        If Not Version.TryParse(httpFetchLine("http://dynatrax.registration.example/version.txt"), latest) Then
            If interactive Then MsgBox("Unable to check for a DynaTrax update, try again later.", MsgBoxStyle.Exclamation)
        ElseIf latest > Reflection.Assembly.GetExecutingAssembly().GetName().Version Then
            MsgBox("DynaTrax " & latest.ToString & " is available from http://dynatrax.registration.example/", MsgBoxStyle.Information)
        ElseIf interactive Then
            MsgBox("You have the current version of DynaTrax.", MsgBoxStyle.Information)
        End If
    End Sub

    Public Function verifyKey(ByVal key As Byte(), ByVal name As String, ByVal code As Long) As Boolean
        ' The key scheme is not in these files, so no key is accepted.
        Return False
    End Function

    ''' <summary>
    ''' Shows whether this copy is registered and the menu items that go with that; access
    ''' shows the developer tools.
    ''' </summary>
    Public Sub setDevAccess(ByVal access As Boolean)
        Dim code As Long = 0
        If userData.regCode IsNot Nothing Then code = BitConverter.ToInt64(userData.regCode, 0)
        Dim registered As Boolean = verifyKey(userData.regKey, userData.name, code)
        frm.regLabel.Text = If(registered, "Registered to: " & userData.name, "Unregistered")
        frm.menuRegCode.Visible = Not registered
        frm.menuCheckForExeUpdate.Visible = True
        frm.menuAutoCheck.Visible = True
        frm.menuToolsBatch.Visible = access
    End Sub
End Module
