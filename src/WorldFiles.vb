' Keeps every world file of a route and finds them by tile coordinates. Load fills the list from
' the route's world folder, and GetWorldFileIndex maps a tile to a list position. The three
' GetWorldFile lookups then search that one file's items by UiD. DrawSchematic paints each loaded
' tile as a square placed relative to a view centre.
Imports TsfDynLib

Public Class WorldFiles
    Public WorldFile As List(Of WorldFile)
    Sub New()
        WorldFile = New List(Of WorldFile)

    End Sub

    Public Sub Load(ByVal routePath As String)
        ' The list is cleared first, so a second Load replaces the earlier route instead of
        ' appending to it.
        WorldFile.Clear()
        Dim myDir As New System.IO.DirectoryInfo(routePath & "\world")
        For Each fi As System.IO.FileInfo In myDir.GetFiles
            ' A name length of exactly 17 matters because WorldFile.Load reads the tile numbers at
            ' fixed positions in the last 17 characters.
            If fi.Name.Length = 17 AndAlso _
                (fi.Name.StartsWith("w") And _
                fi.Name.EndsWith(".w")) Then
                Dim wf As New WorldFile
                wf.Load(fi.FullName)
                WorldFile.Add(wf)
            End If
        Next
    End Sub

    Public Sub DrawSchematic(ByVal g As Graphics, ByVal width As Integer, ByVal height As Integer, _
                             ByVal drawTileX As Integer, ByVal drawTileY As Integer, _
                             ByVal drawX As Single, ByVal drawY As Single, ByVal scale As Single)
        ' Draw tiles
        For Each wf As WorldFile In Me.WorldFile
            ' Set colours
            Dim FwColor As New Pen(Brushes.Blue)
            Dim FwFillColor As New SolidBrush(Color.White)
            ' Calculate drawing positions
            Dim fwX As Single = ((wf.TileX - drawTileX) * 2048 - 1024 + drawX) * scale + width \ 2
            ' Y is negated so higher tiles are drawn higher; with TileY equal to drawTileY, drawY
            ' 0, scale 0.1 and height 600, the top is -102.4 + 300 = 197.6, which centres the tile
            ' vertically.
            Dim fwY As Single = ((wf.TileY - drawTileY) * -2048 - 1024 + drawY) * scale + height \ 2
            ' Draw object
            FwColor.Width = 0.5F
            ' Draw filling
            g.FillRectangle(FwFillColor, fwX, fwY, 2048 * scale, 2048 * scale)
            g.DrawRectangle(FwColor, fwX, fwY, 2048 * scale, 2048 * scale)
            ' A pen and a brush are created for each tile and disposed after drawing it.
            FwColor.Dispose()
            FwFillColor.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' A tile not loaded (GetWorldFileIndex gives -1) or an unknown uid returns Nothing.
    ''' </summary>
    Public Function GetWorldFileEntry(ByVal tileX As Integer, ByVal tileY As Integer, ByVal uid As UInt32) As MstsWorldFile.WorldItem
        Dim fw As MstsWorldFile.WorldItem = Nothing

        Dim index As Integer = GetWorldFileIndex(tileX, tileY)
        If index = -1 Then Return fw
        ' Only the first item with a matching UiD.Id is returned, whatever its kind.
        For Each w As MstsWorldFile.WorldItem In WorldFile(index).Tr_Worldfile.world_item
            If w.UiD.Id.value = uid Then
                fw = w
                Exit For
            End If
        Next
        Return fw
    End Function

    ''' <summary>
    ''' With no match, or no file loaded for the tile, this returns a new empty MstsDyntrack, not
    ''' Nothing.
    ''' </summary>
    Public Function GetWorldFileDynTrack(ByVal tileX As Integer, ByVal tileY As Integer, ByVal uid As UInt32) As MstsWorldFile.MstsDyntrack
        Dim fw As New MstsWorldFile.MstsDyntrack

        Dim index As Integer = GetWorldFileIndex(tileX, tileY)
        If index = -1 Then Return fw
        For Each w As MstsWorldFile.WorldItem In WorldFile(index).Tr_Worldfile.world_item
            ' Both the UiD and the item name "Dyntrack" must match, and because And does not
            ' short-circuit, both tests always run.
            If w.UiD.Id.value = uid And w.Name = "Dyntrack" Then
                fw = w
                Exit For
            End If
        Next
        Return fw
    End Function

    ''' <summary>
    ''' With no match, or no file loaded for the tile, this returns a new empty MstsTrackObj, not
    ''' Nothing.
    ''' </summary>
    Public Function GetWorldFileTrackObj(ByVal tileX As Integer, ByVal tileY As Integer, ByVal uid As UInt32) As MstsWorldFile.MstsTrackObj
        Dim fw As New MstsWorldFile.MstsTrackObj

        Dim index As Integer = GetWorldFileIndex(tileX, tileY)
        If index = -1 Then Return fw
        For Each w As MstsWorldFile.WorldItem In WorldFile(index).Tr_Worldfile.world_item
            ' Both the UiD and the item name "TrackObj" must match.
            If w.UiD.Id.value = uid And w.Name = "TrackObj" Then
                fw = w
                Exit For
            End If
        Next
        Return fw
    End Function

    Public Function GetWorldFileIndex(ByVal tileX As Integer, ByVal tileY As Integer) As Integer
        'Return index of Worldfile for tileX and tileY
        Dim wfi As Integer = -1
        ' The search is linear and returns the first match, so if two files share a tile, only the
        ' earlier one is ever found.
        For i As Integer = 0 To WorldFile.Count - 1
            If WorldFile(i).TileX = tileX And WorldFile(i).TileY = tileY Then
                wfi = i
                Exit For
            End If
        Next
        Return wfi
    End Function

    ''' <summary>
    ''' The file is appended without a duplicate check, so a file added for a tile that is already
    ''' loaded stays hidden from GetWorldFileIndex.
    ''' </summary>
    Public Sub add(ByVal aWorldfile As WorldFile)
        WorldFile.Add(aWorldfile)
    End Sub



End Class
