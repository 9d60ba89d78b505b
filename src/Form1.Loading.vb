' Loads the main form's state at startup and reloads a route's data whenever another route is
' picked. Form1_Load keeps the form disabled while it reads settings, fills the installation and
' profile lists, parses default.fbk and lightmat.pal into the filters, shaders and lightMats
' collections, and builds the route list. Choosing a route runs routechange, which re-reads the
' route's tsection.dat (skipped when the cached hash, timestamp and size still match) before the
' track and world-file lists are rebuilt. The two file parsers share one scanner that collects a
' keyword up to each opening parenthesis and then skips or records that block.
Option Explicit On

Imports System.Threading
Imports System.Globalization
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Startup sequence; the order matters because later steps read values set by earlier ones,
    ''' such as mstsPath being chosen before the MSTS files are parsed.
    ''' </summary>
    Public Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ResizeRedraw = True
        WindowState = FormWindowState.Normal
        Refresh()
        Application.DoEvents()
        ' While the form is disabled, handlers such as routeList_SelectedIndexChanged return at
        ' once, so filling the lists below does not trigger route loading.
        Enabled = False

        'set the current thread culture to en-GB
        System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-GB")
        'check that there's a profiles directory
        If Not Directory.Exists(dtxPath & "profiles") Then MkDir(dtxPath & "profiles")

        ' Settings and user data must be loaded before anything below reads settings.
        settings.load()
        userData.load()

        setDevAccess(False)

        'search and find mstspath
        fetchMstsKey()
        ' A path found by fetchMstsKey is added to the stored installation paths, so it shows up
        ' in the list built next.
        If Not mstsPath = "" Then settings.mstsPaths.add(mstsPath)

        'load all MSTS versions and pick the active one
        For i As Integer = 0 To settings.mstsPaths.count - 1
            mstsInstallationsList.Items.Add(settings.mstsPaths.path(i))
        Next
        ' The stored current index is used only if it falls inside the list; otherwise no item is
        ' selected and mstsPath keeps whatever fetchMstsKey found.
        If settings.mstsPaths.current < mstsInstallationsList.Items.Count And settings.mstsPaths.current >= 0 Then
            mstsInstallationsList.SelectedIndex = settings.mstsPaths.current
            mstsPath = mstsInstallationsList.Items(mstsInstallationsList.SelectedIndex)
        End If

        'search and find dtxPath
        fetchDynaTraxLocationKey()

        'initialize menus
        menuAutoCheck.Checked = settings.autoUpdateCheck
        menuSaveRouteCacheOnExit.Checked = settings.saveRouteCacheOnExit

        ' Each format menu item is checked only on an exact match, so an unknown wfFormat leaves
        ' all four unchecked; for shapes, any value other than "UB" checks the CB item.
        ' Compression and conversion work the same way: "H" and "S" pick one item and any other
        ' value picks the other.
        menuWfSaveUB.Checked = settings.wfFormat = "UB"
        menuWfSaveCB.Checked = settings.wfFormat = "CB"
        menuWfSaveUT.Checked = settings.wfFormat = "UT"
        menuWfSaveUnchanged.Checked = settings.wfFormat = ""

        menuShapeSaveUB.Checked = settings.shapeFormat = "UB"
        menuShapeSaveCB.Checked = Not settings.shapeFormat = "UB"

        'load settings under [state] and set menu
        If settings.compressionLevel = "H" Then
            menuCmpHigh.Checked = True
            menuCmpNorm.Checked = False
        Else
            menuCmpHigh.Checked = False
            menuCmpNorm.Checked = True
        End If

        If settings.convertMethod = "S" Then
            menuConvS.Checked = True
            menuConvT.Checked = False
        Else
            menuConvS.Checked = False
            menuConvT.Checked = True
        End If
        ' An update check runs only when enabled and more than 24 hours have passed, e.g. a last
        ' check at 10:00 yesterday and 11:00 now gives 25 hours, so it runs.
        If settings.autoUpdateCheck And settings.lastExeCheck.AddHours(24) < Now Then checkForExeUpdate(False)

        ' Falls back to a fixed install folder; if that has no profiles folder either, the sub
        ' exits and the form stays disabled.
        If Not directoryExists(dtxPath & "profiles") Then 'try with c:\program files\trainsimfiles\dynatrax\
            dtxPath = "c:\program files\trainsimfiles\dynatrax\"
            If Not directoryExists(dtxPath & "profiles") Then 'no dir
                MsgBox("No profiles directory found")
                Exit Sub
            End If
        End If

        If settings.hideNonDynamicRoutes = True Then
            menuHideNonDynRoutes.Checked = True
        End If

        ' Both parsers open files under mstsPath, so they run only after the active installation
        ' has been selected above.
        loadDefaultFbk()
        loadLightMat()

        'setup profiles / packages
        dtxProf.setup()

        'setup settings
        dtxProf.packages.loadSettings()

        'update profile ditty
        UpdateProfileSets()

        'do routes stuff
        routeList.Enabled = True
        profileSetList.Enabled = True

        ' The cache is loaded before findRoutes so the cached tsection hashes are available when
        ' routes are opened later.
        routes.loadCache()
        findRoutes()

        ' The form is re-enabled before compileRouteList, so a selection it makes reaches
        ' routeList_SelectedIndexChanged and loads that route.
        Enabled = True
        compileRouteList()

        ' The message is shown after loading completes, so the form is already filled when the
        ' lock notice appears.
        If settings.lock = True Then MsgBox("This version of DynaTrax has expired and been locked, you need to update DynaTrax to continue using it.")
    End Sub

    ''' <summary>
    ''' Rebuilds the package list from dtxProf.packages, showing only packages that are not hidden
    ''' and are unlocked, and selects the one whose id matches the default profile.
    ''' </summary>
    Public Sub UpdateProfileSets()
        ' Appending "." makes Split return at least one element, so dP is the text before the
        ' first dot, e.g. "main.set" gives "main" and "main" (becoming "main.") also gives "main".
        Dim dP As String = Split(settings.defaultProfile & ".", ".")(0)
        Dim i As Short
        Dim j As Short = 0
        Dim packageName

        profileSetList.Items.Clear()
        profileList.Items.Clear()
        profileList.Enabled = False
        packageRef.clear()

        ' i counts only the visible entries, so it matches the list position, while j is the
        ' package's real index; packageRef keeps the mapping from name to j.
        i = 0
        For j = 0 To dtxProf.packages.count - 1
            packageName = dtxProf.packages.package(j).name
            If Not dtxProf.packages.package(j).hidden And dtxProf.packages.package(j).unlocked Then
                profileSetList.Items.add(packageName)
                packageRef.add(packageName, j)
                If dtxProf.packages.package(j).id = dP Then profileSetList.SelectedIndex = i
                i += 1
            End If
        Next

        profileList.Enabled = True
    End Sub

    ''' <summary>
    ''' Finds the route whose name matches the selected text and whose installation matches the
    ''' active mstsPath, then loads it.
    ''' </summary>
    Private Sub routeList_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles routeList.SelectedIndexChanged
        Dim i As Integer = 0

        ' Ignores selection changes made while the form is disabled during startup loading.
        If Not Enabled Then Exit Sub

        currentRouteIdx = -1

        For i = 0 To routes.count - 1
            ' Two installations can contain routes with the same name, so the mstsPath check picks
            ' the one belonging to the active installation.
            If routeList.Items(routeList.SelectedIndex) = routes.route(i).name And mstsPath = routes.route(i).mstsPath Then
                currentRouteIdx = i
                settings.defaultRoute = routes.route(i).name
                ' Setting the loop variable past the upper bound ends the For loop after the first
                ' match.
                i = routes.count
            End If
        Next

        'Make sure we can find the route, fx not found if route have been deleted in another DynaTrax since this instance was opened.
        If currentRouteIdx = -1 Then
            MsgBox("Can't find selected route!")
            Exit Sub
        End If

        ' Runs only once currentRouteIdx points to a valid route, since routechange indexes routes
        ' with it.
        routechange()

    End Sub

    ''' <summary>
    ''' Resets every route-dependent control to disabled, reloads the route's section and database
    ''' data, then rebuilds and re-enables the lists.
    ''' </summary>
    Sub routechange()
        Dim cWasChanged As Boolean
        Dim dWasChanged As Boolean

        routeList.Enabled = False

        ' routepath must be set here because loadRouteTsection builds its file path from it.
        routepath = mstsPath & "routes\" & routes.route(currentRouteIdx).ID & "\"
        routeLabel.Text = "\routes\" & routes.route(currentRouteIdx).ID & "\"

        trackListView.Items.Clear()

        menuSelectAll.Enabled = False
        menuSelectDyn.Enabled = False
        menuSelectConv.Enabled = False
        menuSortByWf.Enabled = False
        menuSortByProf.Enabled = False
        menuSortByType.Enabled = False

        rebuildButton.Enabled = False
        rebuildButton.Text = "Rebuild"
        unswapButton.Enabled = False
        unswapButton.Text = "Restore"
        swapButton.Text = "Convert"
        swapButton.Enabled = False
        contxtMenuRebuild.Enabled = False
        contxtMenuRebuild.Text = "Rebuild"
        contxtMenuConvert.Enabled = False
        contxtMenuConvert.Text = "Convert"
        contxtMenuRestore.Enabled = False
        contxtMenuRestore.Text = "Restore"

        menuShowWfData.Enabled = False
        contxtMenuShowWfData.Enabled = False

        trackListView.Enabled = False
        menuRefresh.Enabled = False
        menuRefresh.Enabled = False
        worldFileList.Enabled = False

        menuFilterByProfile.Enabled = False

        worldFileList.Items.Clear()

        'load route data
        cWasChanged = loadRouteTSection()

        ' Each loader returns True only when it actually re-read its file.
        dWasChanged = loadTDB()

        compileDynTrackList()
        compileWfList()
        ' Re-sorting happens only when either file was re-read; otherwise the existing order is
        ' kept.
        If cWasChanged Or dWasChanged Then
            sortDynList()
        End If
        updateDynList()

        ' With no world files the list is left disabled with nothing selected.
        If routes.route(currentRouteIdx).worldFiles.count > 0 Then
            worldFileList.SelectedIndex = 0
            worldFileList.Enabled = True
        Else
            worldFileList.SelectedIndex = -1
            worldFileList.Enabled = False
        End If

        'route initial texture checking here
        texCheck()

        routeList.Enabled = True

    End Sub

    ''' <summary>
    ''' Parses the route's tsection.dat into section and path records and returns True only when it
    ''' re-read the file; a missing or unchanged file returns False.
    ''' </summary>
    Function loadRouteTsection() As Boolean
        Dim s As String = routepath & "tsection.dat"
        Dim l As String
        Dim isChanged As Boolean = False

        If File.Exists(s) Then
            'Detect file changes
            Dim f1 As New System.IO.FileInfo(s)
            ' The file is re-read only when its MD5 hash, last-write time text or length differs
            ' from the cached values; Exit Function then returns the Boolean default, False.
            Dim hash() As Byte = getFileMd5Hash(s)

            'If filedata haven't changed then we don't need to run the rest of the commands
            If compareBytes(hash, routes.route(currentRouteIdx).tsectionData.md5) And f1.LastWriteTime.ToString = routes.route(currentRouteIdx).tsectionData.modified.ToString And f1.Length = routes.route(currentRouteIdx).tsectionData.size Then Exit Function

            Cursor.Current = Cursors.WaitCursor

            ' The culture is set again because the cached timestamp is compared as text, which
            ' depends on the current culture's date format.
            System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-GB")

            status.Text = "Reading route tsection.dat data..."
            status.Refresh()

            ' Old records are cleared and the route collection is marked changed so the new data
            ' replaces the cache.
            routes.route(currentRouteIdx).tsectionData.paths.clear()
            routes.route(currentRouteIdx).tsectionData.sections.clear()
            routes.setChanged()

            Dim sf As StreamReader = File.OpenText(s)

            ' Maximum is set to 1 before Value is reset, then widened to the file length; Value
            ' grows by each line's characters, so it stays below Maximum since line breaks are not
            ' counted.
            progress.Minimum = 0
            progress.Maximum = 1
            progress.Value = 0
            progress.Maximum = f1.Length

            While sf.Peek <> -1
                l = sf.ReadLine
                progress.Value += Len(l)
                ' A single Replace pass only halves runs of spaces, so the token positions below
                ' assume fields are separated by at most two spaces.
                l = l.Replace(vbTab, " ")
                l = l.Replace("  ", " ")
                l = Trim(l)

                If LCase(l).StartsWith("sectioncurve") Then
                    'If they begin with "SectionCurve"
                    Dim t() As String = Split(l, " ")
                    Dim retired As Boolean = False
                    ' A value of 1 in the third token marks the section retired.
                    If t(2) = 1 Then
                        retired = True
                    End If

                    Dim radius As Single
                    Dim length As Single
                    Dim sectionIdx As Integer

                    sectionIdx = CType(t(4), Integer) ' 4 = Section Index
                    radius = Val(t(5))                ' 5 = radius
                    length = Val(t(6))                ' 6 = Length
                    Dim angle As Single = 0

                    ' For a non-retired curve the sixth token is stored as the angle with radius
                    ' 0; for a retired one it stays as radius with angle 0.
                    If retired = False Then
                        angle = radius
                        radius = 0
                    End If

                    ' The last three arguments are filled with Single.MaxValue for every section
                    ' read here.
                    routes.route(currentRouteIdx).tsectionData.sections.add(sectionIdx, angle, length, radius, retired, Single.MaxValue, Single.MaxValue, Single.MaxValue)
                End If



                If LCase(l).StartsWith("trackpath") Then
                    Dim s2() As String = Split(l, " ")

                    Dim pathId, sectionCount, section2, section3, section4, section5 As Integer
                    Dim section1 As String
                    Dim tokenCount As Object = s2.Length

                    ' Tokens 2 to 4 are required; a shorter line throws an index error.
                    pathId = s2(2)
                    sectionCount = s2(3)
                    section1 = s2(4)

                    section2 = -1
                    section3 = -1
                    section4 = -1

                    section5 = -1

                    ' Optional fields are read only when a later token exists, so the last token
                    ' is never used as a value. For example, with 8 tokens, section2 and section3
                    ' are read while section4 and section5 stay -1.
                    If tokenCount > 6 Then section2 = s2(5)
                    If tokenCount > 7 Then section3 = s2(6)
                    If tokenCount > 8 Then section4 = s2(7)
                    If tokenCount > 9 Then section5 = s2(8)

                    routes.route(currentRouteIdx).tsectionData.paths.add(pathId, sectionCount, section1, section2, section3, section4, section5, False, ChrW(0))
                End If
            End While
            ' The cached time, size and hash are updated only after a full read, so the next call
            ' can skip an unchanged file.
            sf.Close()

            routes.route(currentRouteIdx).tsectionData.modified = f1.LastWriteTime
            routes.route(currentRouteIdx).tsectionData.size = f1.Length
            routes.route(currentRouteIdx).tsectionData.md5 = hash
            isChanged = True
            progress.Visible = False
            Cursor.Current = Cursors.Default
            status.Text = ""
            status.Refresh()
        End If

        Return isChanged
    End Function

    ''' <summary>
    ''' Reads default.fbk into memory and collects the names of named filter modes and named
    ''' shaders, skipping the bodies of the other known blocks.
    ''' </summary>
    Function loadDefaultFbk()
        Dim f1 As FileStream = File.Open(mstsPath & "\default.fbk", FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Dim f2 As MemoryStream = New MemoryStream()
        Dim data() As Byte
        ' The whole file is copied into a MemoryStream; FileShare.ReadWrite lets the file open
        ' even while another process has it open for writing.
        data = New Byte(f1.Length - 1) {}
        f1.Read(data, 0, f1.Length)
        f2.Write(data, 0, f1.Length)
        f1.Close()
        data = Nothing

        Dim b As Byte
        Dim p As Byte
        Dim name As String = ""
        Dim depth As Integer = 0

        Dim inString As Boolean = False

        Dim lastByte As Byte = 0

        Dim key As String = ""

        ' Scanning starts at byte 64.
        f2.Position() = 64

        Dim i As Integer
        i = 0

        While f2.Position() < f2.Length
            ' ReadByte advances by one and the extra increment skips the next byte, so only bytes
            ' at even offsets are ever examined.
            b = f2.ReadByte() : f2.Position += 1
            ' An opening parenthesis ends the collected name, which is split at its first space,
            ' e.g. "named_shader Tex" gives key1 "named_shader" and value "Tex".
            If b = Asc("(") And Not name = "" Then
                '[done] Perform key/value separation here
                name = Trim(name)
                Dim tmp1 As Integer = InStr(name, " ")
                Dim key1 As String = name
                Dim value As String = ""

                If tmp1 > 0 Then
                    key1 = Mid(name, 1, tmp1 - 1)
                    value = Mid(name, tmp1 + 1)
                End If

                Select Case LCase(key1)

                    Case "blend_config"

                    Case "blend_config_header"
                        ' Skips to the first closing parenthesis, ending the header block.
                        While Not b = Asc(")") And f2.Position < f2.Length
                            b = f2.ReadByte() : f2.Position += 1

                        End While

                    Case "filtermode_cfgs"
                        ' The depth starts at 1 because the block's opening parenthesis has
                        ' already been read; a quote toggles inString so parentheses inside quoted
                        ' text are not counted, and the loop ends when the matching close brings
                        ' the depth to 0.
                        Dim LastDepth As Byte = 1
                        inString = False
                        Dim complete As Boolean = False
                        While Not complete And f2.Position < f2.Length
                            b = f2.ReadByte() : f2.Position += 1
                            If b = Asc(Chr(34)) Then inString = Not inString

                            If Not inString Then
                                If b = Asc("(") Then LastDepth += 1
                                If b = Asc(")") Then
                                    LastDepth -= 1
                                    If LastDepth = 0 Then complete = True
                                End If
                            End If
                        End While

                    Case "blend_mode_cfgs"
                        Dim LastDepth As Byte = 1
                        Dim complete As Boolean = False
                        inString = False
                        While Not complete And f2.Position < f2.Length
                            b = f2.ReadByte() : f2.Position += 1
                            If b = Asc(Chr(34)) Then inString = Not inString
                            If Not inString Then
                                If b = Asc("(") Then LastDepth += 1
                                If b = Asc(")") Then
                                    LastDepth -= 1
                                    If LastDepth = 0 Then complete = True
                                End If
                            End If
                        End While


                    Case "shader_cfgs"
                        Dim LastDepth As Byte = 1
                        Dim complete As Boolean = False
                        inString = False
                        While Not complete And f2.Position < f2.Length
                            b = f2.ReadByte() : f2.Position += 1
                            If b = Asc(Chr(34)) Then inString = Not inString
                            If Not inString Then
                                If b = Asc("(") Then LastDepth += 1
                                If b = Asc(")") Then
                                    LastDepth -= 1
                                    If LastDepth = 0 Then complete = True
                                End If
                            End If
                        End While

                    Case "named_filter_modes"

                    Case "named_shaders"

                    ' The value is recorded first, then the scan passes the first closing
                    ' parenthesis and consumes until one further level of nesting closes.
                    Case "named_filter_mode"
                        filters.add(value)
                        While Not b = Asc(")") And f2.Position < f2.Length
                            b = f2.ReadByte() : f2.Position += 1
                        End While
                        Dim LastDepth As Byte = 1
                        Dim complete As Boolean = False
                        inString = False
                        While Not complete And f2.Position < f2.Length
                            b = f2.ReadByte() : f2.Position += 1
                            If b = Asc(Chr(34)) Then inString = Not inString
                            If Not inString Then
                                If b = Asc("(") Then LastDepth += 1
                                If b = Asc(")") Then
                                    LastDepth -= 1
                                    If LastDepth = 0 Then complete = True
                                End If
                            End If
                        End While

                    Case "named_shader"
                        shaders.add(value)
                        Dim LastDepth As Byte = 1
                        Dim complete As Boolean = False
                        inString = False
                        While Not complete And f2.Position < f2.Length
                            b = f2.ReadByte() : f2.Position += 1
                            If b = Asc(Chr(34)) Then inString = Not inString
                            If Not inString Then
                                If b = Asc("(") Then LastDepth += 1
                                If b = Asc(")") Then
                                    LastDepth -= 1
                                    If LastDepth = 0 Then complete = True
                                End If
                            End If
                        End While

                    ' Any keyword not listed calls Debugger.Break, which pauses only when a
                    ' debugger is attached; scanning then continues.
                    Case Else
                        Debugger.Break()

                End Select
                name = ""
            End If

            ' Names collect letters, underscores and single spaces, so runs of spaces become one;
            ' b may be the last byte a skip loop read, and parentheses are never appended.
            If (b >= Asc("A") And b <= Asc("Z")) Or (b >= Asc("a") And b <= Asc("z")) Or (b = Asc(" ") And Not p = Asc(" ")) Or b = Asc("_") Then name &= Chr(b)
            p = b

        End While
        f2.Close()
    End Function

    ''' <summary>
    ''' Reads lightmat.pal with the same scanner as loadDefaultFbk and collects the names of light
    ''' materials, skipping the colours block.
    ''' </summary>
    Function loadLightMat()
        Dim f1 As FileStream = File.Open(mstsPath & "\global\shapes\lightmat.pal", FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Dim f2 As MemoryStream = New MemoryStream()
        Dim data() As Byte
        data = New Byte(f1.Length - 1) {}
        f1.Read(data, 0, f1.Length)
        f2.Write(data, 0, f1.Length)
        f1.Close()
        data = Nothing

        Dim b As Byte
        Dim p As Byte
        Dim name As String = ""
        Dim depth As Integer = 0

        Dim inString As Boolean = False

        Dim lastByte As Byte = 0

        Dim key As String = ""

        ' The same 64-byte start and every-other-byte reading as loadDefaultFbk apply here.
        f2.Position() = 64

        Dim i As Integer
        i = 0

        While f2.Position() < f2.Length
            b = f2.ReadByte() : f2.Position += 1
            If b = Asc("(") And Not name = "" Then
                '[done] Perform key/value separation here
                name = Trim(name)
                Dim tmp1 As Integer = InStr(name, " ")
                Dim key1 As String = name
                Dim value As String = ""

                If tmp1 > 0 Then
                    key1 = Mid(name, 1, tmp1 - 1)
                    value = Mid(name, tmp1 + 1)
                End If

                Select Case LCase(key1)

                    Case "material_palette"

                    Case "colours"
                        Dim LastDepth As Byte = 1
                        Dim complete As Boolean = False
                        inString = False
                        While Not complete And f2.Position < f2.Length
                            b = f2.ReadByte() : f2.Position += 1
                            If b = Asc(Chr(34)) Then inString = Not inString
                            If Not inString Then
                                If b = Asc("(") Then LastDepth += 1
                                If b = Asc(")") Then
                                    LastDepth -= 1
                                    If LastDepth = 0 Then complete = True
                                End If
                            End If
                        End While

                    Case "light_materials"
                        ' Skips to the next space, then past the run of digits after it; the first
                        ' non-digit byte is left in b and may start the next name.
                        While Not b = Asc(" ") And f2.Position < f2.Length
                            b = f2.ReadByte() : f2.Position += 1
                        End While
                        While b < Asc(":") And b > Asc("/") And f2.Position < f2.Length
                            b = f2.ReadByte() : f2.Position += 1
                        End While

                    Case "light_material"
                        ' The name is recorded and the rest of the entry up to its closing
                        ' parenthesis is skipped.
                        lightMats.add(value)
                        While Not b = Asc(")") And f2.Position < f2.Length
                            b = f2.ReadByte() : f2.Position += 1
                        End While

                    Case Else
                        Debugger.Break()

                End Select
                name = ""
            End If

            ' Unlike loadDefaultFbk, digits are accepted here, but only after the name has
            ' started, so a name never begins with a digit.
            If (b >= Asc("A") And b <= Asc("Z")) Or (b >= Asc("0") And b <= Asc("9") And Not name = "") Or (b >= Asc("a") And b <= Asc("z")) Or (b = Asc(" ") And Not p = Asc(" ")) Or b = Asc("_") Then name &= Chr(b)
            p = b
        End While
        f2.Close()
    End Function


End Class
