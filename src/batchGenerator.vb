' Provides a form for editing, saving and loading text batch files, and for running each batch
' line as a shape-build command. batchRunner splits the editor text into lines and passes each
' non-blank line to parseBatchLine. parseBatchLine reads space-separated name=value tokens into up
' to five path sections, then either only checks them (verify) or builds them through
' common.makeShape. The profile, output folder and sd settings stay in fields, so they carry from
' one line to later lines. batchEdited, batchFile, batchReadOnly and dontquit tie the editor, the
' save prompts and form closing together.
Option Strict Off
Option Explicit On 
Public Class batchGenerator
	Inherits System.Windows.Forms.Form
	
	''' <summary>
	''' Running total of build seconds for the current batch; reset by batchRunner and menuRun_Click
	''' and added to by parseBatchLine after each build.
	''' </summary>
	Public totSecs As Single = 0
	
	''' <summary>
	''' Set by "sd=on" or "sd=off" and passed to makeShape; it is never reset, so it persists across
	''' lines and across runs.
	''' </summary>
	Private shapeDataFlag As Boolean = True
	''' <summary>
	''' Set by an Abort click or by Escape in the status box; batchRunner checks it once per line.
	''' </summary>
	Private batchRunAbort As Boolean = False
	Private batchFile As String = ""
	''' <summary>
	''' Set on every text change and cleared after a save or load; exitsave and menuRun_Click use it
	''' to decide whether to prompt.
	''' </summary>
	Private batchEdited As Boolean = False
	''' <summary>
	''' Reset to dtxPath &amp; "batch\shapes" at the start of each run; an "output=" line changes it
	''' for the lines after it in the same run.
	''' </summary>
	Private batchOutputFolder As String = ""
	''' <summary>
	''' Taken from the file's ReadOnly attribute on load; it keeps Save disabled and makes exitsave
	''' ask for a new file name.
	''' </summary>
	Private batchReadOnly As Boolean = False
	
	''' <summary>
	''' Holds the text as it was last loaded from a file.
	''' </summary>
	Private batchUndo As String
	
	''' <summary>
	''' Set when the user cancels the save dialog or the exit prompt; the Closing handler reads it
	''' to keep the form open, then clears it.
	''' </summary>
	Private dontquit As Boolean = False
	Public findrepform As New batchfindrep
	
	''' <summary>
	''' Count of shapes built in the current run, shown in the completion line.
	''' </summary>
	Private totBuild As Integer = 0
	
	''' <summary>
	''' Set by "profile=package.profile" and kept across lines, so lines without a profile token
	''' build with the last profile given.
	''' </summary>
	Private profileId As String = ""
	Private packageId As String = ""
	

	Public Sub New()
		MyBase.New()
		
		'This call is required by the Windows Form Designer.
		InitializeComponent()
		
		'Add any initialization after the InitializeComponent() call
		
	End Sub
	
	''' <summary>
	''' An empty filename opens the save dialog in dtxPath\batch, creating that folder if needed;
	''' any other name is written directly. Cancel sets dontquit so that a pending close is stopped.
	''' A successful save clears batchEdited and puts the file's last path part in the title.
	''' </summary>
	Public Sub batchSaver(ByVal filename As Object)
		Dim strppath As Object
		Dim saveResult As Object
		
		If filename = "" Then
			fileSaveDialog.FileName = batchFile
			fileSaveDialog.Filter = "Text Files (*.txt)|*.txt"
			If Not (System.IO.Directory.Exists(dtxPath & "batch")) Then
				MkDir(dtxPath & "batch")
			End If
			fileSaveDialog.DefaultExt = "*.txt"
			fileSaveDialog.InitialDirectory = dtxPath & "batch\"
			saveResult = fileSaveDialog.ShowDialog
			If saveResult = System.Windows.Forms.DialogResult.Cancel Then
				dontquit = True
				Exit Sub
			End If
			' Dialog results other than OK and Cancel exit without setting dontquit.
			If saveResult <> System.Windows.Forms.DialogResult.OK Then
				Exit Sub
			End If
			filename = fileSaveDialog.FileName
		End If
		
		If filename <> "" Then
			Dim savestream
			' False means any existing file is overwritten, not appended to.
			savestream = New System.IO.StreamWriter(filename, False)
			savestream.Write(batchText.Text)
			savestream.Close()
			batchEdited = False
			batchFile = filename
			
			' Example: "C:\x\batch\run1.txt" splits on "\" and gives the title "Batch Generator -
			' run1.txt".
			strppath = Split(batchFile, "\")
			Me.Text = "Batch Generator - " & strppath(strppath.length - 1)
		End If
		
	End Sub
	
	''' <summary>
	''' Recomputes which menu items are enabled from the text and the read-only state. A read-only
	''' file keeps Save disabled but still allows Save As. Empty text disables run, verify, save and
	''' the copy items.
	''' </summary>
	Private Sub batchText_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles batchText.TextChanged
		batchEdited = True
		
		If batchText.Text <> "" Then
			
			If batchReadOnly = False Then
				menuSave.Enabled = True
				menuSaveAs.Enabled = True
			Else
				menuSave.Enabled = False
				menuSaveAs.Enabled = True
				menuDelete.Enabled = False
			End If
			If batchText.SelectionLength > 0 Then
				menuCopy.Enabled = True
				menuCut.Enabled = True
				menuDelete.Enabled = True
			End If
			
			menuPaste.Enabled = True
			menuGoto.Enabled = True
			menuSelectAll.Enabled = True
			menuRun.Enabled = True
			menuVerify.Enabled = True
			menuNew.Enabled = True
			
		Else
			
			menuCopy.Enabled = False
			menuCut.Enabled = False
			menuSelectAll.Enabled = False
			menuGoto.Enabled = False
			menuSelectAll.Enabled = False
			menuSaveAs.Enabled = False
			menuSave.Enabled = False
			menuRun.Enabled = False
			menuVerify.Enabled = False
			menuNew.Enabled = True
			
		End If
	End Sub
	
	''' <summary>
	''' Makes the editor read-only and parses each line in order, with generate choosing between
	''' building and verifying. It stops at the first line that does not return "Ok" and selects
	''' that line in the editor so it can be corrected.
	''' </summary>
	Public Sub batchRunner(ByVal generate As Boolean)
		Dim i As Object
		Dim parseResult As String
		Dim testline As String
		
		batchText.ReadOnly = True
		System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
		
		Dim parmLine As String
		Dim currentPos, lineCounter As Object
		
		' The appended vbCr ends the last line even when the text has no trailing newline, so that
		' line is still processed.
		parmLine = batchText.Text & vbCr
		currentPos = 1
		totSecs = 0
		totBuild = 0
		batchStatus.Text = "Batch generator started..." & vbCrLf
		If Not generate Then batchStatus.Text &= "VERIFY MODE" & vbCrLf
		batchStatus.Text &= vbCrLf
		
		'Init overrides for this batch
		ovrMinSegAngle = 0.0#
		ovrMinSegLength = 0.0#
		ovrMaxSegLength = 0.0#
		
		batchOutputFolder = dtxPath & "batch\shapes"
		testline = ""
		parseResult = ""
		
		' The progress range is measured in characters; its Value moves to the end position of
		' each processed line.
		batchProgressBar.Maximum = parmLine.Length
		batchProgressBar.Minimum = 1
		
		lineCounter = 0
		' currentPos is the 1-based start of the current line, as Mid needs, and i scans for the
		' vbCr that ends it.
		For i = 1 To parmLine.Length
			If Mid(parmLine, i, 1) = vbCr Or Mid(parmLine, i, 1) = vbCr Or i = parmLine.Length + 1 Then
				
				' Example: for "a=1" & vbCrLf & "b" & vbCr, at i=4 this gives "a=1". currentPos
				' then becomes 5, which is vbLf, so it steps to 6, and i=7 gives "b".
				testline = Mid(parmLine, currentPos, i - currentPos)
				lineCounter += 1
				
				batchStatus.Text = batchStatus.Text & lineCounter.ToString.PadLeft(4, "0"c) & ": " & testline & vbCrLf
				
				'Remove tabs
				testline = testline.Replace(vbTab, " ")
				
				' An abort request is only seen here, between lines; the DoEvents call in
				' parseBatchLine lets the Abort click or Escape key be processed.
				If batchRunAbort Then
					batchStatus.Text = batchStatus.Text & "Batch generation aborted." & vbCrLf
					batchStatus.Focus()
					batchStatus.SelectionStart = batchStatus.TextLength
					batchStatus.ScrollToCaret()
					GoTo endOfSub
				End If
				
				If Not testline.Trim = "" Then
					parseResult = parseBatchLine(testline, currentPos, i, generate)
					If parseResult <> "Ok" Then
						batchStatus.Text = batchStatus.Text & "Aborted due to error." & vbCrLf
						batchStatus.SelectionStart = batchStatus.Text.Length
						batchStatus.SelectionLength = 0
						batchStatus.ScrollToCaret()
						batchStatus.Refresh()
						
						' SelectionStart is 0-based while currentPos is 1-based, hence the -1; the
						' length i - currentPos covers the line without its terminator.
						batchText.SelectionStart = currentPos - 1
						batchText.SelectionLength = i - currentPos
						batchText.Select()
						batchText.ScrollToCaret()
						batchText.Refresh()
						
						GoTo endOfSub
					End If
				End If
				
				batchProgressBar.Value = i
				
				currentPos = i + 1
				' Skips the second character of a vbCr/vbLf pair so that the next line does not
				' start with a line-feed.
				If (Mid(parmLine, currentPos, 1) = vbCr Or Mid(parmLine, currentPos, 1) = vbLf) And currentPos < parmLine.Length Then currentPos += 1
				
				
			End If
		Next 
		
		If generate Then
			batchStatus.Text &= vbCrLf & "Completed: " & totBuild & " shapes built" & " in " & Math.Round(totSecs, 1) & " seconds." & vbCrLf & vbCrLf
		Else
			batchStatus.Text &= vbCrLf & ">All lines verified Ok." & vbCrLf & vbCrLf
		End If
		
		batchStatus.Focus()
		batchStatus.SelectionStart = batchStatus.TextLength
		batchStatus.SelectionLength = 0
		batchStatus.ScrollToCaret()
		
' Normal completion, abort and error all reach this point, which restores the progress bar, the
' cursor and editing.
endOfSub: 
		
		batchProgressBar.Value = 1
		
		System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
		batchText.ReadOnly = False
	End Sub
	
	''' <summary>
	''' Returns "Ok" or "Err"; each error appends a message starting with "&gt;" to the status box.
	''' l1–l5, r1–r5 and a1–a5 give the length, radius and angle of up to five sections. lastseg
	''' takes the number of the most recently read segment token, and sections 1 to lastseg are
	''' built.
	''' </summary>
	Public Function parseBatchLine(ByVal parmLine As String, ByVal startPos As Long, ByVal endPos As Long, ByVal generate As Boolean) As String
		' Any runtime error, such as a non-numeric value or a failed lookup, jumps to exitonerror
		' and returns "Err" without a message.
		On Error GoTo exitonerror
		
		System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
		
		batchStatus.Focus()
		batchStatus.SelectionStart = batchStatus.TextLength
		batchStatus.ScrollToCaret()
		
		' Section values start at zero on every line, so sections never carry over from one line
		' to the next, unlike the profile and output settings.
		Dim r1 As Object = 0
		Dim r2 As Object = 0
		Dim r3 As Object = 0
		Dim r4 As Object = 0
		Dim r5 As Object = 0
		Dim a1 As Object = 0
		Dim a2 As Object = 0
		Dim a3 As Object = 0
		Dim a4 As Object = 0
		Dim a5 As Object = 0
		Dim l1Length As Object = 0
		Dim l2Length As Object = 0
		Dim l3Length As Object = 0
		Dim l4Length As Object = 0
		Dim l5Length As Object = 0
		Dim lastseg As Object = 0
		
		Dim shapeName As String = ""
		
		Dim shapeExists As Object = False
		
		Dim strParms As Object
		' Repeated spaces create empty tokens; these, and tokens with no "=" or more than one "=",
		' fail the Length = 2 test and are skipped silently.
		strParms = Split(parmLine, " ")
		
		Dim i As Object = 0
		
		' Split parameter to LCase(variable) (for case insensitivity), and value
		For i = 0 To strParms.length - 1
			Dim varArr As Array = Split(strParms(i), "=")
			
			If varArr.Length = 2 Then
				' Each recognised Case sets this back to True; it stays False only for unknown
				' names, which are rejected below.
				shapeExists = False
				
				Dim varName As Object = LCase(varArr(0)).trim
				
				Dim varVal As Object = varArr(1).trim
				
				If varName = "l" Then varName = "l1"
				If varName = "r" Then varName = "r1"
				If varName = "a" Then varName = "a1"
				If varName = "f" Then varName = "filename"
				
				Select Case LCase(varName)
					
					Case "profile"
						
						shapeExists = True
						
						' Example: "pk.pr" gives packageId "pk" and profileId "pr"; anything after
						' a second dot is ignored.
						If InStr(varVal, ".") = 0 Then
							batchStatus.Text = batchStatus.Text & ">Invalid profile ID " & "'" & varVal & "'" & vbCrLf
							parseBatchLine = "Err"
							Exit Function
						End If
						
						packageId = Split(varVal, ".")(0)
						profileId = Split(varVal, ".")(1)
						
						Dim pack As dtxProfileClass.dtxPrfPackage = dtxProf.packages.getById(packageId)
						
						Dim profPath As dtxProfileClass.dtxPrfProfile = pack.profiles.getById(profileId)
						
						' The line is rejected when the looked-up profile's id does not match the
						' one requested.
						If profPath.id <> profileId Then
							batchStatus.Text = batchStatus.Text & ">Error - Unknown profile '" & packageId & "." & profileId & "'" & vbCrLf
							parseBatchLine = "Err"
							Exit Function
						End If
						
						batchStatus.Text = batchStatus.Text & ">Profile '" & packageId & "." & profileId & "' verified OK" & vbCrLf
						
					Case "output"
						shapeExists = True
						
						' A value starting with "\" is taken as relative to dtxPath\batch, so
						' "\fred" gives dtxPath & "batch\fred". A value containing ":" is used as
						' an absolute path. Any other value is accepted but changes nothing.
						If Mid(varVal, 1, 1) = "\" Then
							batchOutputFolder = dtxPath & "batch" & varVal
							batchStatus.Text &= ">Output path set to " & batchOutputFolder & vbCrLf
						End If
						If InStr(varVal, ":") > 0 Then
							batchOutputFolder = varVal
							batchStatus.Text &= ">Output path set to " & batchOutputFolder & vbCrLf
						End If
						
					Case "l1"
						shapeExists = True
						
						lastseg = 1
						' Multiplying by 1 forces a numeric conversion under Option Strict Off; a
						' non-numeric value raises an error that goes to exitonerror.
						l1Length = varVal * 1
						
						If l1Length < 0.2 Then
							batchStatus.Text = batchStatus.Text & ">Error - " & UCase(varName) & " must be at least 0.2m" & vbCrLf
							parseBatchLine = "Err"
							Exit Function
						End If
						
					Case "l2"
						shapeExists = True
						lastseg = 2
						l2Length = varVal * 1
						
						' A positive length is rejected unless the previous section already has a
						' length, radius or angle from an earlier token on the same line, so token
						' order matters: "l2=5 l1=3" fails.
						If l2Length > 0 And l1Length = 0 And r1 = 0 And a1 = 0 Then
							batchStatus.Text = batchStatus.Text & ">Error - " & UCase(varName) & " cannot be defined without a preceeding straight/curve" & vbCrLf
							parseBatchLine = "Err"
							Exit Function
						End If
						
					Case "l3"
						shapeExists = True
						lastseg = 3
						l3Length = varVal * 1
						
						If l3Length > 0 And l2Length = 0 And r2 = 0 And a2 = 0 Then
							batchStatus.Text = batchStatus.Text & ">Error - " & UCase(varName) & " cannot be defined without a preceeding straight/curve" & vbCrLf
							parseBatchLine = "Err"
							Exit Function
						End If
						
					Case "l4"
						shapeExists = True
						lastseg = 4
						l4Length = varVal
						
						If l4Length > 0 And l3Length = 0 And r3 = 0 And a3 = 0 Then
							batchStatus.Text = batchStatus.Text & ">Error - " & UCase(varName) & " cannot be defined without a preceeding straight/curve" & vbCrLf
							parseBatchLine = "Err"
							Exit Function
						End If
						
					Case "l5"
						shapeExists = True
						lastseg = 5
						l5Length = varVal * 1
						
						If l5Length > 0 And l4Length = 0 And r4 = 0 And a4 = 0 Then
							batchStatus.Text = batchStatus.Text & ">Error - " & UCase(varName) & " cannot be defined without a preceeding straight/curve" & vbCrLf
							parseBatchLine = "Err"
							Exit Function
						End If
						
					Case "r1"
						shapeExists = True
						lastseg = 1
						r1 = varVal * 1
						' Only zero is rejected; the code accepts negative radii.
						If r1 = 0 Then
							batchStatus.Text = batchStatus.Text & ">Error - " & UCase(varName) & " cannot be zero" & vbCrLf
							parseBatchLine = "Err"
							Exit Function
						End If
						
					Case "r2"
						shapeExists = True
						lastseg = 2
						r2 = varVal * 1
						If r2 = 0 Then
							batchStatus.Text = batchStatus.Text & ">Error - " & UCase(varName) & " cannot be zero" & vbCrLf
							parseBatchLine = "Err"
							Exit Function
						End If
						
					Case "r3"
						shapeExists = True
						lastseg = 3
						r3 = varVal * 1
						If r3 = 0 Then
							batchStatus.Text = batchStatus.Text & ">Error - " & UCase(varName) & " cannot be zero" & vbCrLf
							parseBatchLine = "Err"
							Exit Function
						End If
						
					Case "r4"
						shapeExists = True
						lastseg = 4
						r4 = varVal * 1
						If r4 = 0 Then
							batchStatus.Text = batchStatus.Text & ">Error - " & UCase(varName) & " cannot be zero" & vbCrLf
							parseBatchLine = "Err"
							Exit Function
						End If
						
					Case "r5"
						shapeExists = True
						lastseg = 5
						r5 = varVal * 1
						If r5 = 0 Then
							batchStatus.Text = batchStatus.Text & ">Error - " & UCase(varName) & " cannot be zero" & vbCrLf
							parseBatchLine = "Err"
							Exit Function
						End If
						
					Case "a1"
						shapeExists = True
						lastseg = 1
						' Angles are entered in degrees and stored in radians; 90 becomes about
						' 1.5708.
						a1 = varVal * Math.PI / 180
						If a1 = 0 Then
							batchStatus.Text = batchStatus.Text & ">Error - " & UCase(varName) & " cannot be zero" & vbCrLf
							parseBatchLine = "Err"
							Exit Function
						End If
						
					Case "a2"
						shapeExists = True
						lastseg = 2
						a2 = varVal * Math.PI / 180
						If a2 = 0 Then
							batchStatus.Text = batchStatus.Text & ">Error - " & UCase(varName) & " cannot be zero" & vbCrLf
							parseBatchLine = "Err"
							Exit Function
						End If
						
					Case "a3"
						shapeExists = True
						lastseg = 3
						a3 = varVal * Math.PI / 180
						If a3 = 0 Then
							batchStatus.Text = batchStatus.Text & ">Error - " & UCase(varName) & " cannot be zero" & vbCrLf
							parseBatchLine = "Err"
							Exit Function
						End If
						
					Case "a4"
						shapeExists = True
						lastseg = 4
						a4 = varVal * Math.PI / 180
						If a4 = 0 Then
							batchStatus.Text = batchStatus.Text & ">Error - " & UCase(varName) & " cannot be zero" & vbCrLf
							parseBatchLine = "Err"
							Exit Function
						End If
						
					Case "a5"
						shapeExists = True
						lastseg = 5
						a5 = varVal * Math.PI / 180
						If a5 = 0 Then
							batchStatus.Text = batchStatus.Text & ">Error - " & UCase(varName) & " cannot be zero" & vbCrLf
							parseBatchLine = "Err"
							Exit Function
						End If
						
					Case "minsegangle"
						shapeExists = True
						' The overrides live in the common module and stay set for the rest of the
						' run, until the next batchRunner call resets them.
						common.ovrMinSegAngle = CSng(varVal)
						
					Case "minseglength"
						shapeExists = True
						common.ovrMinSegLength = CSng(varVal * 1)
						
					Case "maxseglength"
						shapeExists = True
						common.ovrMaxSegLength = CSng(varVal * 1)
						
					Case "filename"
						shapeExists = True
						shapeName = varVal
						' Adds the ".s" extension when it is missing; "track1" becomes "track1.s".
						If shapeName.EndsWith(".s") = False Then shapeName &= ".s"
						
						Dim validfilename As Boolean = True
						
						For i2 As Object = 1 To shapeName.Length
							' Each character is checked against \ / " + & ? * < >; the quote is
							' written doubled inside the literal.
							If InStr("\/""+&?*<>", Mid(shapeName, i2, 1)) > 0 Then
								validfilename = False
							End If
						Next
						
						If validfilename = False Then
							batchStatus.Text = batchStatus.Text & ">Error - Filename " & shapeName & " contains invalid characters" & vbCrLf
							parseBatchLine = "Err"
							Exit Function
						End If
						
					Case "sd"
						shapeExists = True
						' Values other than on or off leave the flag unchanged.
						If LCase(varVal) = "off" Then shapeDataFlag = False
						If LCase(varVal) = "on" Then shapeDataFlag = True
						
				End Select
				
				If shapeExists = False Then
					batchStatus.Text = batchStatus.Text & ">Error - Unknown parameter " & varName & vbCrLf
					parseBatchLine = "Err"
					Exit Function
				End If
				
			End If
		Next 
		
		' A line with sections must name a file. A line holding only settings, such as profile,
		' output or sd, passes without building anything.
		If shapeName = "" And lastseg > 0 Then
			batchStatus.Text = batchStatus.Text & ">Error - No filename parameter found" & vbCrLf
			parseBatchLine = "Err"
			Exit Function
		End If
		
		Dim r1arc = r1 * a1
		Dim r2arc = (r2 / (2 * Math.PI)) * a2
		Dim r3arc = (r3 / (2 * Math.PI)) * a2
		Dim r4arc = (r4 / (2 * Math.PI)) * a4
		Dim r5arc = (r5 / (2 * Math.PI)) * a5
		
		' Nothing is built or checked below when there are no sections or when the file name is
		' "-1".
		If lastseg > 0 And shapeName <> "" And shapeName <> "-1" Then
			' r1arc is r1 times a1 in radians. Example: r1=0.1 with a1=90 gives 0.157m, which is
			' rejected. The check runs only when the last section token was number 1 and a1 is
			' positive.
			If lastseg = 1 And a1 > 0 Then
				If r1arc < 0.2 Then
					batchStatus.Text &= ">Error - Radius1 at Angle1 must make an arc longer than 0.2m (result=" & Math.Round(r1arc, 3) & "m)" & vbCrLf
					parseBatchLine = "Err"
					Exit Function
				End If
			End If
			
			' Verify mode stops after the checks above; the folder creation, the build and the
			' counters run only when generating.
			If generate Then
				If Not (System.IO.Directory.Exists(batchOutputFolder)) Then
					MkDir(batchOutputFolder)
				End If
				
				' The shape gets one path starting at the origin, with one section per number up
				' to lastseg; sections that were not given pass zeros.
				Dim testShape As common.shapePaths
				testShape.clear()
				testShape.add(0, 0, 0, 0)
				
				If lastseg > 0 Then testShape.path(0).addSection(0, l1Length, r1, a1)
				If lastseg > 1 Then testShape.path(0).addSection(0, l2Length, r2, a2)
				If lastseg > 2 Then testShape.path(0).addSection(0, l3Length, r3, a3)
				If lastseg > 3 Then testShape.path(0).addSection(0, l4Length, r4, a4)
				If lastseg > 4 Then testShape.path(0).addSection(0, l5Length, r5, a5)
				
				' Adds a trailing backslash so the folder and the file name join into a single
				' path.
				If Not batchOutputFolder.EndsWith("\") Then
					batchOutputFolder = batchOutputFolder & "\"
				End If
				
				' Measured with wall-clock Now; a negative span is left out of the total.
				Dim startBuild As Date = Now
				common.makeShape(packageId & "." & profileId, testShape, shapeName, batchOutputFolder, shapeDataFlag)
				
				Dim endBuild As Date = Now
				
				Dim tspan As System.TimeSpan = endBuild.Subtract(startBuild)
				Dim secs As Single = tspan.TotalMilliseconds / 1000
				
				totBuild += 1
				
				If secs >= 0 Then totSecs += secs
				
				' Reports the size in kilobytes to one decimal place; 15360 bytes shows as 15.
				Dim finfo As New System.IO.FileInfo(batchOutputFolder & "/" & shapeName)
				
				batchStatus.Text = batchStatus.Text & ">" & shapeName & " generated (" & Math.Round(finfo.Length / 1024, 1) & "KB) in " & Math.Round(secs, 1) & " seconds " & vbCrLf
				
			End If
		End If
		
endOfSub: 
		
		batchStatus.SelectionStart = batchStatus.TextLength
		batchStatus.ScrollToCaret()
		batchStatus.Refresh()
		
		batchProgressBar.Refresh()
		
		' Lets the form repaint and handle an Abort click or the Escape key before the next line
		' is parsed.
		Application.DoEvents()
		
		parseBatchLine = "Ok"
		
		Exit Function
		
' Runtime errors end here with "Err" and no status message.
exitonerror: 
		parseBatchLine = "Err"
		
	End Function
	
	''' <summary>
	''' Runs the same parsing as a build, with generate False, so lines are checked but no shapes
	''' are made.
	''' </summary>
	Private Sub menuVerify_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuVerify.Click
		batchRunAbort = False
		batchRunner(False)
	End Sub
	
	''' <summary>
	''' The same menu item starts and aborts a run: "&amp;Start" begins one, and while it runs the
	''' text is "&amp;Abort". Because the run is on the UI thread, an Abort click is only handled
	''' during DoEvents and is seen between lines.
	''' </summary>
	Private Sub menuRun_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuRun.Click
		totSecs = 0
		If menuRun.Text = "&Start" Then
			
			Dim tMsgBox As Object
			
			' Offers to save only for an edited, writable batch; when no file is open, batchSaver
			' with an empty batchFile shows the dialog. batchEdited is cleared whichever answer is
			' given.
			If batchEdited And (Not batchReadOnly) Then
				tMsgBox = MsgBox("Do you want to save the changes before running?", MsgBoxStyle.YesNo)
				If tMsgBox = MsgBoxResult.Yes Then
					batchSaver(batchFile)
				End If
				batchEdited = False
			End If
			
			batchRunAbort = False
			menuRun.Text = "&Abort"
			batchRunner(True)
			menuRun.Text = "&Start"
		Else
			batchRunAbort = True
		End If
	End Sub
	
	
	Private Sub menuSaveAs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuSaveAs.Click
		fileSaveDialog.Title = "Save Batch File As..."
		batchSaver("")
	End Sub
	
	Private Sub menuSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuSave.Click
		fileSaveDialog.Title = "Save Batch File"
		' Save is disabled during the save so that a click processed by DoEvents cannot start a
		' second one.
		menuSave.Enabled = False
		Application.DoEvents()
		batchSaver(batchFile)
		Application.DoEvents()
		menuSave.Enabled = True
	End Sub
	
	Private Sub menuNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuNew.Click
		' Clearing the text fires TextChanged, which disables run, verify and save and sets
		' batchEdited.
		batchText.Text = ""
		batchFile = ""
		Me.Text = "Batch Generator - New"
	End Sub
	
	Private Sub menuLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuLoad.Click
		Dim strppath As Object
		Dim loadResult As Object
		
		fileLoadDialog.Title = "Open Batch File"
		fileLoadDialog.Filter = "Text Files (*.txt)|*.txt"
		If Not (System.IO.Directory.Exists(dtxPath & "batch")) Then
			MkDir(dtxPath & "batch")
		End If
		fileLoadDialog.DefaultExt = "*.txt"
		fileLoadDialog.FileName = batchFile
		fileLoadDialog.InitialDirectory = dtxPath & "batch\"
		
		fileLoadDialog.ShowReadOnly = True
		
		' Shows the dialog again after "File not found" until an existing file is chosen; an empty
		' file name returns without loading.
		Do While True
			loadResult = fileLoadDialog.ShowDialog
			If fileLoadDialog.FileName = "" Then
				Exit Sub
			End If
			If System.IO.File.Exists(fileLoadDialog.FileName) Then
				Exit Do
			End If
			MsgBox("File not found")
		Loop 
		If loadResult <> System.Windows.Forms.DialogResult.OK Then
			Exit Sub
		End If
		Dim loadStream As System.IO.StreamReader
		loadStream = System.IO.File.OpenText(fileLoadDialog.FileName)
		batchText.Text = loadStream.ReadToEnd
		batchFile = fileLoadDialog.FileName
		strppath = Split(batchFile, "\")
		loadStream.Close()
		
		batchUndo = batchText.Text
		
		' A read-only file can be edited and saved only through Save As.
		If (System.IO.File.GetAttributes(batchFile) And IO.FileAttributes.ReadOnly) Then
			batchReadOnly = True
			Me.Text = "Batch Generator - " & strppath(strppath.length - 1) & " [Read Only]"
			menuSave.Enabled = False
			menuSaveAs.Enabled = True
		Else
			batchReadOnly = False
			Me.Text = "Batch Generator - " & strppath(strppath.length - 1)
		End If
		
		' Cleared last because assigning batchText.Text above fires TextChanged, which sets
		' batchEdited.
		batchEdited = False
	End Sub
	
	Private Sub batchGenerator_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Resize
		
		' Layout is skipped while the form is minimized.
		If Me.WindowState = FormWindowState.Minimized Then
			Exit Sub
		End If
		
		batchText.Width = Me.Width - 24
		' Stacks the editor, progress bar and status box vertically with 8-pixel gaps; the editor
		' takes whatever height is left.
		batchText.Height = Me.Height - 64 - batchText.Top - batchStatus.Height - batchProgressBar.Height - 8 - 8 - 8
		
		batchProgressBar.Top = batchText.Top + batchText.Height + 8
		batchProgressBar.Width = Me.Width - 24
		
		batchStatus.Top = batchProgressBar.Top + batchProgressBar.Height + 8
		batchStatus.Width = Me.Width - 24
		
	End Sub
	
	Private Sub menuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuExit.Click
		Me.Close()
	End Sub
	
	Private Sub menuSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuSelectAll.Click
		
		batchText.SelectAll()
		
		If batchText.SelectionLength > 0 Then
			menuCopy.Enabled = True
			menuCut.Enabled = True
			menuDelete.Enabled = True
		Else
			menuCopy.Enabled = False
			menuCut.Enabled = False
			menuDelete.Enabled = False
		End If
		
	End Sub
	
	Private Sub menuCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuCopy.Click
		
		If batchText.SelectionLength > 0 Then
			batchText.Copy()
		End If
		
	End Sub
	
	Private Sub menuCut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuCut.Click
		If batchText.SelectionLength > 0 Then batchText.Cut()
	End Sub
	
	Private Sub menuPaste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuPaste.Click
		' Focus returns whether the editor received focus, and pasting happens only in that case.
		If batchText.Focus Then
			batchText.Paste()
		End If
	End Sub
	
	Private Sub menuDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuDelete.Click
		' Cuts the selection, then empties the clipboard so the deleted text is not left on it.
		batchText.Cut()
		
		System.Windows.Forms.Clipboard.SetDataObject("")
	End Sub
	
	''' <summary>
	''' Moves the caret to the start of the requested line by counting vbCr characters and skipping
	''' the vbLf after each one. A number past the last line leaves the caret at the end of the
	''' text.
	''' </summary>
	Private Sub menuGoto_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuGoto.Click
		Dim i, lineNum, gotoRes As Object
		
		batchText.SelectionLength = 0
		
		gotoRes = InputBox("Enter line number (1-" & batchText.Lines.Length & " )", "Go To ...", "")
		
		If Not IsNumeric(gotoRes) Then
			Exit Sub
		End If
		
		If gotoRes < 1 Then
			gotoRes = 1
		End If
		
		lineNum = 1
		
		Dim gotoOK As Object = False
		
		For i = 1 To batchText.Text.Length
			If Mid(batchText.Text, i, 1) = vbCr Then
				lineNum = lineNum + 1
				i = i + 1
			End If
			If Mid(batchText.Text, i, 1) = vbLf Then
				i = i + 1
			End If
			
			If lineNum >= gotoRes Then
				batchText.Focus()
				' i is 1-based and SelectionStart is 0-based, hence the -1.
				batchText.SelectionStart = i - 1
				batchText.SelectionLength = 0
				batchText.ScrollToCaret()
				' Moving i past the end of the text ends the loop once the line is found.
				i = batchText.TextLength + 1
				gotoOK = True
			End If
			
		Next 
		
		If Not gotoOK Then
			batchText.Focus()
			batchText.SelectionStart = i - 1
			batchText.SelectionLength = 0
			batchText.ScrollToCaret()
		End If
	End Sub
	
	Private Sub menuUndo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuUndo.Click
		batchText.Undo()
	End Sub
	
	''' <summary>
	''' Refreshes the copy, cut, delete and undo items after a mouse selection; the KeyUp handler
	''' below does the same for keyboard selection.
	''' </summary>
	Private Sub batchText_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles batchText.MouseUp
		If batchText.SelectionLength > 0 Then
			menuCopy.Enabled = True
			menuCut.Enabled = True
			menuDelete.Enabled = True
		Else
			menuCopy.Enabled = False
			menuCut.Enabled = False
			menuDelete.Enabled = False
		End If
		
		If batchText.CanUndo Then
			menuUndo.Enabled = True
		Else
			menuUndo.Enabled = False
		End If
	End Sub
	
	Private Sub batchText_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles batchText.KeyUp
		
		If batchText.SelectionLength > 0 Then
			menuCopy.Enabled = True
			menuCut.Enabled = True
			menuDelete.Enabled = True
		Else
			menuCopy.Enabled = False
			menuCut.Enabled = False
			menuDelete.Enabled = False
		End If
		
		If batchText.CanUndo Then
			menuUndo.Enabled = True
		Else
			menuUndo.Enabled = False
		End If
	End Sub
	
	''' <summary>
	''' exitsave may prompt and save; a cancelled prompt or save dialog sets dontquit and keeps the
	''' form open. dontquit is reset afterwards so the next close prompts again.
	''' </summary>
	Private Sub batchGenerator_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
		exitsave()
		If dontquit = True Then
			e.Cancel = True
		Else
			e.Cancel = False
		End If
		dontquit = False
	End Sub
	
	''' <summary>
	''' Returns the message box result, or Nothing when there are no unsaved edits. For a read-only
	''' file, Yes clears batchFile so that batchSaver shows the Save As dialog.
	''' </summary>
	Public Function exitsave()
		Dim response As Object
		Const adMsg As String = "Do you want to save the changes to this batch?"
		Const stTitle As String = "Batch Generator"
		
		If batchEdited Then
			' Display message.
			response = MsgBox(adMsg, MsgBoxStyle.YesNoCancel, stTitle)
			If response = MsgBoxResult.Yes Then ' User chose Yes.
				dontquit = False
				If batchReadOnly Then
					batchFile = ""
					batchSaver(batchFile)
				Else
					batchSaver(batchFile)
				End If
			End If
			If response = MsgBoxResult.No Then ' User chose No.
				dontquit = False
			End If
			If response = MsgBoxResult.Cancel Then ' User chose Cancel.
				dontquit = True
			End If
		End If
		
		Return response
		
	End Function
	
	Private Sub batchGenerator_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
		Me.Dispose()
		Me.Close()
	End Sub
	
	Private Sub batchGenerator_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
		
	End Sub
	
	Private Sub batchStatus_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles batchStatus.KeyDown
		' Escape in the status box requests an abort, which batchRunner acts on at the next line.
		If e.KeyCode = Keys.Escape Then
			batchRunAbort = True
		End If
	End Sub
	
	''' <summary>
	''' Find and Replace share one batchfindrep form and differ only in whether its replace controls
	''' are shown.
	''' </summary>
	Private Sub menuReplace_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		
		findrepform.repText.Visible = True
		findrepform.repLabel.Visible = True
		findrepform.repButton.Visible = True
		findrepform.repAllButton.Visible = True
		findrepform.Show()
		findrepform.Focus()
	End Sub
	
	Private Sub menuFind_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
		findrepform.repText.Visible = False
		findrepform.repLabel.Visible = False
		findrepform.repButton.Visible = False
		findrepform.repAllButton.Visible = False
		findrepform.Show()
		findrepform.Focus()
	End Sub
	
	Private Sub batchGenerator_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		
	End Sub
	
End Class
