' Loads the route's track database into TrackDB through the library's Unicode reader and writes it
' back with the same "T","0" header. It also makes a .dyb backup copy and finds junction nodes by
' tile and UiD. CreateBackup and a SaveUnicode call without a path both rely on the path stored by
' LoadUnicode.
Imports TsfDynLib

Public Class TrackDBFile
    Public TrackDB As MstsTrackDB
    Dim readStream As MstsStreamReader
    Dim fFileName As String

    Sub New()
        TrackDB = New MstsTrackDB
    End Sub

    Public Sub LoadUnicode(ByVal fileName As String)
        fFileName = fileName
        ' A fresh MstsTrackDB is created before parsing, so the content of any earlier load is
        ' dropped.
        TrackDB = New MstsTrackDB()
        readStream = New MstsUniReader()
        ' The "T","0" pair passed here matches the header that SaveUnicode writes.
        readStream.OpenRead(fileName, "T"c, "0"c)
        Try
            Dim token As MstsToken = readStream.PeekStart()
            readStream.ReadParameter(token, TrackDB)
        Finally
            ' The reader is closed even when parsing throws, so the file is not left open.
            readStream.Close()
        End Try
    End Sub

    ''' <summary>
    ''' An empty or omitted name saves over the path given to the last LoadUnicode call.
    ''' </summary>
    Public Sub SaveUnicode(Optional ByVal fileName As String = "")
        If fileName = "" Then
            fileName = fFileName
        End If

        Dim writeStream As New MstsUniWriter()
        writeStream.WriteHeader("T"c, "0"c)
        writeStream.WriteParameter(TrackDB)
        writeStream.WriteCrLf()
        writeStream.WriteToFile(fileName)
    End Sub

    Public Sub CreateBackup()
        ' An existing .dyb copy is overwritten, and fFileName must already have been set by
        ' LoadUnicode.
        System.IO.File.Copy(fFileName, fFileName + ".dyb", True)
    End Sub

    Public Function GetJNode(ByVal tileX As Integer, ByVal tileY As Integer, ByVal uid As UInt32) As MstsTrackDB.MstsTrackNodes.MstsTrackNode
        ' A linear scan of every track node returns the first junction whose start tile and UiD
        ' match, or Nothing if none does.
        For Each node In TrackDB.TrackNodes.TrackNode.Values
            If node.IsJunctionNode AndAlso (node.StartTileX = tileX And node.StartTileY = tileY And node.UiD.WfUiD.value = uid) Then
                Return node
            End If
        Next
        Return Nothing
    End Function
End Class
