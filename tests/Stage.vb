Imports Microsoft.Win32

''' <summary>
''' Points the program at a fresh copy of the stand-in installation and a fresh program folder,
''' through the same registry values that a real installation sets, then opens the main window.
''' </summary>
Public Module Stage
    Public ReadOnly Root As String = FindRoot()

    Private Function FindRoot() As String
        Dim d As String = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
        Do Until Directory.Exists(Path.Combine(d, "stubs"))
            d = Path.GetDirectoryName(d.TrimEnd("/"c, "\"c))
        Loop
        Return d
    End Function

    Private Sub CopyTree(ByVal src As String, ByVal dst As String)
        Directory.CreateDirectory(dst)
        For Each f As String In Directory.GetFiles(src)
            File.Copy(f, Path.Combine(dst, Path.GetFileName(f)))
        Next
        For Each d As String In Directory.GetDirectories(src)
            CopyTree(d, Path.Combine(dst, Path.GetFileName(d)))
        Next
    End Sub

    ''' <summary>
    ''' A new program folder (with the shipped profiles) and a new copy of the installation.
    ''' </summary>
    Public Function Prepare() As String
        Dim t As String = Path.Combine(Path.GetTempPath(), "dtx-" & Guid.NewGuid.ToString("N"))
        CopyTree(Path.Combine(Root, "stubs", "msts"), Path.Combine(t, "msts"))
        Directory.CreateDirectory(Path.Combine(t, "dtx", "profiles"))
        Dim shipped As String = Path.Combine(Root, "src", "profiles")
        If Directory.Exists(shipped) Then CopyTree(shipped, Path.Combine(t, "dtx", "profiles"))
        Registry.SetValue("HKEY_CURRENT_USER\Software\DynaTrax", "Path", Path.Combine(t, "dtx") & "/")
        Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Microsoft Games\Train Simulator\1.0", "Path", Path.Combine(t, "msts") & "/")
        Return t
    End Function

    ''' <summary>
    ''' Starts the program as its start does: the program folder, then the main window.
    ''' </summary>
    Public Function Start() As Form1
        common.routes = New common.routesStructure
        common.settings = New common.settingsClass
        common.dtxProf = New dtxProfileClass
        common.userData = New common.userDataClass
        common.fetchDynaTraxLocationKey()
        Dim f As New Form1
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    ''' <summary>
    ''' Runs the action and answers the dialogs that it opens, in order: a DialogResult closes a
    ''' message box with that button; a string is typed into the dialog's text or file-name box,
    ''' then its Ok, Open or Save button is clicked. Returns the text of each dialog answered.
    ''' </summary>
    Public Function Dialogs(ByVal action As Action, ByVal ParamArray answers() As Object) As List(Of String)
        Dim texts As New List(Of String)
        Dim seen As New List(Of Form)
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
                                   If Not f.Modal OrElse seen.Contains(f) OrElse texts.Count = answers.Length Then Continue For
                                   seen.Add(f)
                                   Dim all As New List(Of Control)
                                   Dim walk As Action(Of Control) = Sub(c)
                                                                        all.Add(c)
                                                                        For Each k As Control In c.Controls : walk(k) : Next
                                                                    End Sub
                                   walk(f)
                                   Dim message As Reflection.FieldInfo = f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                   texts.Add(String.Join(" ", all.Select(Function(c) c.Text)) & If(message Is Nothing, "", ": " & CStr(message.GetValue(f))))
                                   Dim a As Object = answers(texts.Count - 1)
                                   If TypeOf a Is DialogResult Then
                                       f.DialogResult = CType(a, DialogResult)
                                   Else
                                       all.First(Function(c) TypeOf c Is TextBox OrElse TypeOf c Is ComboBox AndAlso CType(c, ComboBox).DropDownStyle = ComboBoxStyle.DropDown).Text = CStr(a)
                                       all.OfType(Of Button).First(Function(b) {"Open", "Save", "&Ok"}.Contains(b.Text)).PerformClick()
                                   End If
                               Next
                           End Sub
        t.Start()
        action()
        t.Stop()
        Return texts
    End Function
End Module

''' <summary>
''' Removes the program-folder registry value that the tests set, once they are done, so that a
''' later start uses the program's own folder again.
''' </summary>
<CollectionDefinition("program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of RegistryCleanup)
End Class

Public Class RegistryCleanup
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.CurrentUser.DeleteSubKeyTree("Software\DynaTrax", False)
    End Sub
End Class
