' Reads the route's track database, picks out the vector sections that belong to dynamic track,
' records each one once in the route's tdbData, and then makes sure the world file for each
' recorded section's tile is loaded and flagged. loadTdb skips the costly parse when the file's
' MD5, last write time and size all match the values stored after the previous parse. It runs the
' world-file pass both after a parse and on such a cache hit. The parse matches section ids
' against tsectionData paths and sets their verified flags, so it depends on those paths being
' present. compileWfList fills the worldFileList control from the hasDynamic flags that loadTdb
' sets.
Imports System.Globalization

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns False when the .tdb file is missing or a fresh parse finds no dynamic track; a cache
    ''' hit where every world file is already current also returns False, because loaded never
    ''' becomes True.
    ''' </summary>
    Public Function loadTdb() As Boolean

        ' The path is built by plain concatenation, so routepath must already end with a directory
        ' separator.
        Dim inputFileName As String = routepath & routes.route(currentRouteIdx).filename & ".tdb"
        If Not IO.File.Exists(inputFileName) Then
            MsgBox("Error: TDB not found")
            Return False
        End If
        ' Size, last write time and MD5 are taken before parsing and are later stored in tdbData
        ' as the fingerprint of this parse.
        Dim lastMod As New IO.FileInfo(inputFileName)
        Dim md5 As Byte() = getFileMd5Hash(inputFileName)

        Dim strText As Object
        Dim ch As Byte
        Dim vName As String
        Dim tempName As Object
        Dim start As Integer
        Dim level As Integer
        Dim lastChr As Byte
        Dim reading As Object
        Dim inBracket As Object
        Dim trackFlag As Boolean
        Dim dynamicTrackCount As Integer
        Dim totalTrackCount As Integer
        Dim tableCount As Integer
        Dim wfCount As Integer
        Dim loaded As Object = False

        ' Parsing is skipped only when all three fingerprint parts equal the stored ones; the
        ' times are compared as strings, so they match whenever their text forms match.
        If Not (compareBytes(md5, routes.route(currentRouteIdx).tdbData.md5) And lastMod.LastWriteTime.ToString() = routes.route(currentRouteIdx).tdbData.modified.ToString() And lastMod.Length = routes.route(currentRouteIdx).tdbData.size) Then

            routes.setChanged()
            Windows.Forms.Cursor.Current = Windows.Forms.Cursors.WaitCursor

            ' The culture is set on the UI thread and is not restored afterwards, so it also
            ' governs later culture-sensitive formatting, including the time strings compared in
            ' this method.
            Dim ci As CultureInfo = New System.Globalization.CultureInfo("en-GB")
            System.Threading.Thread.CurrentThread.CurrentCulture = ci

            Me.status.Refresh()
            ' Old sections are dropped before the rescan so the list is rebuilt from this file
            ' only.
            routes.route(currentRouteIdx).tdbData.clear()

            strText = ""
            start = 0
            progress.Minimum = 0
            progress.Maximum = 100
            progress.Value = 0
            progress.Visible = True
            status.Text = "Loading Track Database..."
            status.Refresh()
            Me.Refresh()
            totalTrackCount = 0
            trackFlag = False
            Dim strmData As System.IO.FileStream
            ' The whole file is copied into a MemoryStream and scanned from memory; ReadWrite
            ' sharing lets the open succeed while another program holds the file.
            strmData = System.IO.File.Open(inputFileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
            Dim tempStream As New IO.MemoryStream()
            Dim blob(strmData.Length - 1) As Byte
            strmData.Read(blob, 0, strmData.Length)
            tempStream.Write(blob, 0, strmData.Length)
            strmData.Close()
            blob = Nothing
            reading = 0
            ' The first 64 bytes are treated as a header and are never scanned.
            tempStream.Position = 64
            vName = ""
            level = 0
            ch = 0
            ' minPathId is the smallest pathId in tsectionData, and vector sections whose id is
            ' below it are ignored later; with no paths it stays 999999.
            Dim minPathId As Object = 999999
            Dim i As Object
            For i = 0 To routes.route(currentRouteIdx).tsectionData.paths.count - 1
                If routes.route(currentRouteIdx).tsectionData.paths.path(i).pathId < minPathId Then
                    minPathId = routes.route(currentRouteIdx).tsectionData.paths.path(i).pathId
                End If
            Next
            status.Text = "Locating dynamic track..."
            status.Refresh()
            Me.Refresh()
            progress.Value = 1
            progress.Refresh()
            Dim tempNum As Object = 0
            vName = ""
            tempStream.Position = 64
            trackFlag = False
            dynamicTrackCount = 0
            ' Letters accumulate into vName, and an opening bracket that follows a name dispatches
            ' on that name in lower case.
            Do While tempStream.Position < tempStream.Length
                ch = tempStream.ReadByte
                ' Skipping the next byte after every read means only every second byte is
                ' examined, so each character is expected to take two bytes with its code in the
                ' first.
                tempStream.Position += 1
                ' Byte 40 is the opening bracket. Digits, spaces and other non-letters neither
                ' join vName nor reset it, so letters from separated words join: "Tr Pins (" would
                ' dispatch as trpins.
                If ch = 40 And vName <> "" Then
                    Select Case LCase(vName)
                        ' TrackDB and TrVectorNode do nothing themselves; their contents are
                        ' scanned further as ordinary tokens.
                        Case "trackdb"
                        ' Skips leading spaces, reads the node count up to the next space or line
                        ' break, and uses it as the progress maximum.
                        Case "tracknodes"
                            tempName = ""
                            lastChr = ch
                            ch = tempStream.ReadByte
                            tempStream.Position += 1
                            Do While ch = 32
                                ch = tempStream.ReadByte
                                tempStream.Position += 1
                            Loop
                            Do While ch <> 32 And ch <> 13 And ch <> 10
                                If (ch <> 32 Or lastChr <> 32) And ch > 13 And ch <> 41 And ch <> 40 Then
                                    tempName = tempName & Chr(ch)
                                End If
                                lastChr = ch
                                ch = tempStream.ReadByte
                                tempStream.Position += 1
                            Loop
                            progress.Minimum = 1
                            progress.Maximum = Val(tempName)
                            progress.Value = 1
                        ' Each node's number, read the same way as the count, moves the progress
                        ' bar.
                        Case "tracknode"
                            tempName = ""
                            lastChr = ch
                            ch = tempStream.ReadByte
                            tempStream.Position += 1
                            Do While ch = 32
                                ch = tempStream.ReadByte
                                tempStream.Position += 1
                            Loop
                            Do While ch <> 32 And ch <> 13 And ch <> 10
                                If (ch <> 32 Or lastChr <> 32) And ch > 13 And ch <> 41 And ch <> 40 Then
                                    tempName = tempName & Chr(ch)
                                End If
                                lastChr = ch
                                ch = tempStream.ReadByte
                                tempStream.Position += 1
                            Loop
                            progress.Value = Val(tempName)
                            progress.Refresh()
                        ' Each skip case starts at level 1 because its opening bracket is already
                        ' consumed, and reads up to the matching closing bracket, so nested
                        ' brackets are passed over whole.
                        Case "trjunctionnode"
                            level = 1
                            Do While level <> 0
                                ch = tempStream.ReadByte
                                If ch = 41 Then
                                    level -= 1
                                End If
                                If ch = 40 Then
                                    level += 1
                                End If
                                tempStream.Position += 1
                            Loop
                        Case "trvectornode"

                        Case "uid"
                            tempName = ""
                            level = 1
                            Do While level <> 0
                                ch = tempStream.ReadByte
                                If ch = 41 Then
                                    level -= 1
                                End If
                                If ch = 40 Then
                                    level += 1
                                End If
                                tempStream.Position += 1
                            Loop
                        Case "serial"
                            inBracket = ""
                            level = 1
                            Do While level <> 0
                                ch = tempStream.ReadByte
                                If ch = 41 Then
                                    level -= 1
                                End If
                                If ch = 40 Then
                                    level += 1
                                End If
                                tempStream.Position += 1
                            Loop
                        Case "trendnode"
                            level = 1
                            inBracket = ""
                            Do While level <> 0
                                ch = tempStream.ReadByte
                                If ch = 41 Then
                                    level -= 1
                                End If
                                If ch = 40 Then
                                    level += 1
                                End If
                                If ch > 13 And ch <> 41 And ch <> 40 Then
                                    inBracket = inBracket & Chr(ch)
                                End If
                                tempStream.Position += 1
                            Loop
                        Case "trpins"
                            level = 1
                            Do While level <> 0
                                ch = tempStream.ReadByte
                                If ch = 41 Then
                                    level -= 1
                                End If
                                If ch = 40 Then
                                    level += 1
                                End If
                                tempStream.Position += 1
                            Loop
                        Case "tritemrefs"
                            level = 1

                            Do While level <> 0
                                ch = tempStream.ReadByte
                                If ch = 41 Then
                                    level -= 1
                                End If
                                If ch = 40 Then
                                    level += 1
                                End If
                                tempStream.Position += 1
                            Loop
                        ' TrItemTable ends the scan: moving to the end of the stream stops the
                        ' loop, so nothing after it is read.
                        Case "tritemtable"
                            trackFlag = True
                            tempStream.Position = tempStream.Length
                            Continue Do
                        Case "trvectorsections"
                            '(TrVectorSections (
                            '  1
                            '  ( 63791 -24965 -5152 10 16.3028 <<<<<========= track name
                            '    ( <<<<<========== 22 (last number = pathid)
                            '      1650 1649 0 0 2012
                            '      0 0 0 0 0                     <<<<<uiD (Table Entry ID), idxTile X, idxTile Y, offsetTile X, offset Tile Y 
                            '      0 -129.99 41.3368 -0.5        <<<<<startdistance, coordinates (x,y,z)         300 = 12.5 meter
                            '      14 0 -8192 -52 -8192          <<<??? <garbage> ... 7,1 = 1 m,  610 = 50 m  (second number is vector section track shape number <<<?trackshapenumber>>>)    these are 5 repeated 2 number sets (two numbers before ")" are garbage duplicates
                            '    ) 
                            '  ) 
                            '  2
                            Dim vectorsections As String
                            Dim lastChr2 As Byte
                            ' Collects every character up to the first closing bracket, dropping
                            ' brackets and bytes below 14, and keeps a space only when the
                            ' previous byte was not a space.
                            vectorsections = ""
                            lastChr2 = ch
                            'Dump everything in bracket to vectorputput
                            Do Until ch = 41
                                ch = tempStream.ReadByte
                                tempStream.Position += 1
                                If (ch <> 32 Or lastChr2 <> 32) And ch > 13 And ch <> 41 And ch <> 40 Then
                                    vectorsections = vectorsections & Chr(ch)
                                End If
                                lastChr2 = ch
                            Loop
                            ' vs(0) is the section count, and each section then takes 16
                            ' consecutive entries starting at index 1.
                            Dim vs As String() = Split(Trim(vectorsections), " ", , CompareMethod.Binary)
                            'read the elements in the vector 16 at a time until end of rn items, pick the pinID
                            Dim rn As Integer
                            Dim cnt As Integer
                            cnt = 0
                            For rn = 0 To Val(vs(0)) - 1
                                ' cnt is the first index of section rn: rn 0 gives 1 and rn 2
                                ' gives 33. Within a section, vs(cnt) is passed as the name,
                                ' vs(cnt+1) is the id compared with minPathId and pathId,
                                ' vs(cnt+2) and vs(cnt+3) are the tile indices, vs(cnt+4) is the
                                ' shape index, and vs(cnt+10) to vs(cnt+12) are the offsets.
                                cnt = 1 + (rn * 16)
                                'This is the identifier for the pins (pathId)
                                If Val(vs(cnt + 1)) >= minPathId Then
                                    Dim pinId As Object
                                    pinId = vs(cnt + 1)
                                    Dim trk As Object
                                    ' Searches the tsectionData paths for this id; pinId keeps the
                                    ' string from the file and is compared with pathId through
                                    ' late binding.
                                    For trk = 0 To routes.route(currentRouteIdx).tsectionData.paths.count - 1
                                        'need this test because the items in the pins can be repeated for diferant paths
                                        If routes.route(currentRouteIdx).tsectionData.paths.path(trk).pathId = pinId Then
                                            Refresh()
                                            ' verified marks a path that already has a section
                                            ' recorded, so later sections with the same id are
                                            ' neither added nor counted again.
                                            If routes.route(currentRouteIdx).tsectionData.paths.path(trk).verified = False Then
                                                dynamicTrackCount += 1
                                                routes.route(currentRouteIdx).tsectionData.paths.path(trk).verified = True
                                                Dim sectionIdxTileX As Integer
                                                Dim sectionIdxTileZ As Integer
                                                Dim shapeIndex As Integer
                                                sectionIdxTileX = Val(vs(cnt + 2))
                                                sectionIdxTileZ = Val(vs(cnt + 3))
                                                shapeIndex = Val(vs(cnt + 4))
                                                Dim sectionOffsetX As Single
                                                Dim sectionOffsetY As Single
                                                Dim sectionOffsetZ As Single
                                                sectionOffsetX = Val(vs(cnt + 10))
                                                sectionOffsetY = Val(vs(cnt + 11))
                                                sectionOffsetZ = Val(vs(cnt + 12))
                                                tempName = vs(cnt)
                                                ' Stores cnt, the section's starting index in vs,
                                                ' together with the tile, offsets, name, id, shape
                                                ' index and matching path index trk; the other
                                                ' arguments are fixed at 0, -1 and -1.
                                                routes.route(currentRouteIdx).tdbData.add(cnt, sectionIdxTileX, sectionIdxTileZ, sectionOffsetX, sectionOffsetY, sectionOffsetZ, tempName, pinId, 0, shapeIndex, -1, -1, trk)

                                            End If
                                            ' Setting trk to the count ends the search after the
                                            ' first matching path.
                                            trk = routes.route(currentRouteIdx).tsectionData.paths.count
                                        End If
                                    Next
                                End If
                            Next
                        Case Else
                            ' Any other name followed by a bracket is shown in a message box, and
                            ' scanning continues inside that bracket.
                            MsgBox(vName)
                    End Select
                    ' Resetting vName and ch starts the next name fresh and keeps the last byte
                    ' read by a case from becoming its first letter.
                    vName = ""
                    ch = 0
                End If
                ' Only ASCII letters A to Z and a to z are collected into names.
                If (ch > 64 And ch < 91) Or (ch > 96 And ch < 123) Then
                    vName = vName & Chr(ch)
                End If
            Loop
            tempStream.Close()
            progress.Value = 1
            ' With no dynamic track the fingerprint is still stored, so an unchanged file is not
            ' parsed again on the next call; tdbData is left empty and the world-file pass does
            ' not run.
            If dynamicTrackCount = 0 Then
                progress.Visible = False
                status.Text = ""
                MsgBox("No dynamic track found")
                routes.route(currentRouteIdx).tdbData.clear()
                routes.route(currentRouteIdx).tdbData.modified = lastMod.LastWriteTime
                routes.route(currentRouteIdx).tdbData.size = lastMod.Length
                routes.route(currentRouteIdx).tdbData.md5 = md5
                Return False
            End If

            ' The fingerprint is stored only after a parse that found dynamic track, and loaded
            ' records that new data exists.
            routes.route(currentRouteIdx).tdbData.modified = lastMod.LastWriteTime
            routes.route(currentRouteIdx).tdbData.size = lastMod.Length
            routes.route(currentRouteIdx).tdbData.md5 = md5
            loaded = True
        End If

        ' World-file pass over every section in tdbData, whether it was just parsed or kept from
        ' an earlier call.
        tableCount = 0
        wfCount = 0
        progress.Minimum = 0
        progress.Value = 0
        progress.Maximum = routes.route(currentRouteIdx).tdbData.count
        For x As Integer = 0 To routes.route(currentRouteIdx).tdbData.count - 1
            progress.Value = x
            Dim vtx As Single = routes.route(currentRouteIdx).tdbData.sectionList(x).vecTileX
            Dim vtz As Single = routes.route(currentRouteIdx).tdbData.sectionList(x).vecTileY
            ' The world file name comes from the section's tile indices, each written with a sign
            ' and six digits: tile X -5152 and Z 14 give w-005152+000014.w.
            Dim vft As Object = "w" + Format(vtx, "+000000;-000000") + Format(vtz, "+000000;-000000") + ".w"
            Dim vfp As String = routepath + "world\" & vft
            Dim vfl As New IO.FileInfo(vfp)
            Dim wfFound As Boolean = False
            Dim i As Object
            ' Looks for an already loaded world file on the same tile; its tileY is compared with
            ' the section's vecTileY.
            For i = 0 To routes.route(currentRouteIdx).worldFiles.count - 1
                If (routes.route(currentRouteIdx).worldFiles.worldFiles(i).tileX = vtx And routes.route(currentRouteIdx).worldFiles.worldFiles(i).tileY = vtz) Then
                    progress.Refresh()
                    wfFound = True
                    routes.route(currentRouteIdx).tdbData.sectionList(x).wfNum = i
                    ' A known world file is reloaded into its existing slot only when the file on
                    ' disk has a different last write time from the recorded one.
                    If wfFound = True And vfl.LastWriteTime.ToString() <> routes.route(currentRouteIdx).worldFiles.worldFiles(i).modified.ToString() Then
                        'If we have an up to date world file we dont need to worry
                        frm.status.Text = "Re-loading world file: " & vft
                        progress.Refresh()
                        frm.status.Refresh()
                        routes.route(currentRouteIdx).worldFiles.worldFiles(i).clear()
                        routes.route(currentRouteIdx).worldFiles.load(vfp, vft, vfl.LastWriteTime, i)
                        routes.route(currentRouteIdx).worldFiles.worldFiles(i).hasDynamic = True
                        routes.setChanged()
                        tableCount += 1
                    End If
                    routes.route(currentRouteIdx).worldFiles.worldFiles(i).hasDynamic = True
                    ' Setting i to the count ends the search after the first match, whether or not
                    ' a reload happened.
                    i = routes.route(currentRouteIdx).worldFiles.count
                End If
            Next
            If wfFound = False Then
                frm.status.Text = "Loading world file: " & vft & " ..."
                progress.Refresh()
                frm.status.Refresh()
                Dim nm As Integer
                ' A world file not yet known is loaded with -1 as the slot, and the returned value
                ' serves as its index in worldFiles and as the section's wfNum.
                nm = routes.route(currentRouteIdx).worldFiles.load(vfp, vft, vfl.LastWriteTime, -1)
                routes.setChanged()
                routes.route(currentRouteIdx).tdbData.sectionList(x).wfNum = nm
                routes.route(currentRouteIdx).worldFiles.worldFiles(nm).hasDynamic = True
                tableCount += 1
            End If
        Next
        ' tableCount counts world files loaded or reloaded in this pass, so any such load makes
        ' the result True even when parsing was skipped.
        If tableCount > 0 Then
            loaded = True
        End If

        progress.Visible = False
        Windows.Forms.Cursor.Current = Windows.Forms.Cursors.Default
        status.Text = ""
        Me.status.Refresh()
        ' loaded is True after a fresh parse that found dynamic track, or when world files were
        ' loaded or reloaded.
        Return loaded
    End Function

    ''' <summary>
    ''' Rebuilds worldFileList: the first entry is always "All worldfiles", followed by one entry
    ''' per flagged world file, showing its short name with its format in brackets.
    ''' </summary>
    Public Sub compileWfList()
        worldFileList.Items.Clear()
        worldFileList.Items.Add("All worldfiles")
        Dim wfCount As Object = 0
        Dim i As Integer
        ' List positions run one ahead of the order among flagged files, and they do not match
        ' worldFiles indices when unflagged files lie between flagged ones.
        For i = 0 To routes.route(currentRouteIdx).worldFiles.count - 1
            If routes.route(currentRouteIdx).worldFiles.worldFiles(i).hasDynamic Then
                Dim s As Object = routes.route(currentRouteIdx).worldFiles.worldFiles(i).shortfile & " (" & routes.route(currentRouteIdx).worldFiles.worldFiles(i).format & ")"
                worldFileList.Items.Add(s)
                wfCount += 1
            End If
        Next
        ' The list is enabled once at least one flagged file is listed; nothing here disables it
        ' when none is found.
        If wfCount > 0 Then
            worldFileList.Enabled = True
        End If
    End Sub

End Class
