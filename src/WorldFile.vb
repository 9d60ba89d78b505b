' Reads one world file into Tr_Worldfile and writes it back, keeping the tile coordinates taken
' from its name and the format it was found in. Load checks the leading bytes to choose between
' Unicode text, uncompressed binary and compressed binary. It then passes the bytes to LoadUnicode
' or LoadBinary, which both parse into a fresh MstsWorldFile. SaveUnicode and SaveBinary write the
' same "w","0" header the loaders expect and default to the path stored by Load, which
' CreateBackup also needs.
Imports TsfDynLib
Public Class WorldFile
    Public Tr_Worldfile As MstsWorldFile
    Dim readStream As MstsStreamReader
    Private fFileName As String
    Private fTileX As Integer
    Private fTileY As Integer
    ''' <summary>
    ''' fFormat records which branch of Load ran ("UT", "UB", "CB", "CT" or "??") and is not read
    ''' anywhere in this class.
    ''' </summary>
    Private fFormat As String = ""

    Sub New()
        Tr_Worldfile = New MstsWorldFile
        fFileName = ""
        fTileX = 0
        fTileY = 0
        fFormat = "??"
    End Sub

    ''' <summary>
    ''' The tile is set directly here, so GetWorldFileIndex in WorldFiles can match this object
    ''' without any Load.
    ''' </summary>
    Sub New(ByVal tilex As Integer, ByVal tile As Integer)
        Tr_Worldfile = New MstsWorldFile
        fFileName = ""
        fTileX = tilex
        fTileY = tile
        fFormat = "??"
    End Sub

    ''' <summary>
    ''' This reports the parsed content's own flag, and after every load that content is a new
    ''' MstsWorldFile.
    ''' </summary>
    Public ReadOnly Property HasChanged As Boolean
        Get
            Return Tr_Worldfile.HasChanged
        End Get
    End Property

    Public ReadOnly Property TileX As Integer
        Get
            Return fTileX
        End Get
    End Property

    Public ReadOnly Property TileY As Integer
        Get
            Return fTileY
        End Get
    End Property

    Public Sub Load(ByVal filename As String)
        fFileName = filename
        ' The last 17 characters are the file name; for "w+000012-000034.w", Mid at 2 gives
        ' "+000012" (12) and Mid at 9 gives "-000034" (-34), and the Single result is converted to
        ' Integer.
        Dim base As String = Right(filename, 17)
        fTileX = Single.Parse(Mid(base, 2, 7))
        fTileY = Single.Parse(Mid(base, 9, 7))
        Dim fileStream As System.IO.FileStream = New System.IO.FileStream(filename, System.IO.FileMode.Open, System.IO.FileAccess.Read)
        Try
            Dim bytes(1) As Byte

            bytes(0) = fileStream.ReadByte
            bytes(1) = fileStream.ReadByte

            ' Bytes 255 and 254 are the UTF-16 little-endian byte order mark, and the byte at
            ' offset 16 then tells plain text ("@") apart from the unsupported "F" variant.
            If bytes(0) = 255 And bytes(1) = 254 Then
                fileStream.Position = 16
                Select Case fileStream.ReadByte
                    Case Asc("@")
                        ' Rewinding passes the whole file, byte order mark included, to the
                        ' Unicode reader.
                        fileStream.Position = 0
                        Dim FileBytes(fileStream.Length - 1) As Byte
                        fileStream.Read(FileBytes, 0, fileStream.Length)
                        LoadUnicode(filename, FileBytes)
                        fFormat = "UT"
                    Case Asc("F")
                        MsgBox("Unsupported CT format for World file " + Right(filename, 17))
                        fFormat = "CT"

                    Case Else
                        MsgBox("Unknown format for World file " + Right(filename, 17))
                        fFormat = "??"
                End Select
            ElseIf bytes(0) = Asc("S") And bytes(1) = Asc("I") Then
                fileStream.Position = 7
                Select Case fileStream.ReadByte
                    Case Asc("@")
                        fileStream.Position = 16
                        Dim FileBytes(fileStream.Length - 1) As Byte
                        fileStream.Read(FileBytes, 0, fileStream.Length)
                        LoadBinary(filename, FileBytes)
                        fFormat = "UB"
                    Case Asc("F")
                        fFormat = "CB"
                        Dim size(3) As Byte
                        ' Bytes 8 to 11 hold the expected decompressed length, read by
                        ' BitConverter in machine byte order.
                        fileStream.Position = 8
                        fileStream.Read(size, 0, 4)
                        Dim lsize As UInt32 = BitConverter.ToUInt32(size, 0)

                        ' Read original data
                        fileStream.Position = 16
                        Dim zFileBytes(fileStream.Length - 16 - 1) As Byte
                        fileStream.Read(zFileBytes, 0, fileStream.Length - 16)
                        ' zlib expands data by at most 1032 to 1
                        If lsize = 0 OrElse lsize > Integer.MaxValue OrElse lsize > CLng(zFileBytes.Length) * 1032L Then
                            MsgBox("Bad size in compressed World file " + Right(filename, 17))
                            Exit Select
                        End If
                        Dim FileBytes(lsize - 1) As Byte

                        ' Decompress
                        Dim zc As New Zlib()
                        ' Check action state
                        Dim dsize As Int64 = zc.DeCompressBytes(zFileBytes, lsize, FileBytes)
                        ' On a size mismatch nothing is loaded, fFormat stays "CB" and Tr_Worldfile
                        ' keeps its previous content, and a message says so.
                        If dsize <> lsize Then
                            MsgBox("Decompression failed for World file " + Right(filename, 17))
                            Exit Select
                        End If

                        LoadBinary(filename, FileBytes)
                    ' Any other binary marker leaves Tr_Worldfile and fFormat unchanged and shows
                    ' no message.
                    Case Else
                End Select
            Else
                MsgBox("Unknown format for file '" + filename + "'")
            End If
        Finally
            ' The stream is closed on every path, including an exception raised while parsing.
            fileStream.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Tr_Worldfile is replaced before parsing, so anything loaded earlier is dropped.
    ''' </summary>
    Public Sub LoadUnicode(ByVal fileName As String, ByVal bytes() As Byte)
        Tr_Worldfile = New MstsWorldFile()
        readStream = New MstsUniReader()
        readStream.OpenReadBytes(fileName, "w"c, "0"c, bytes)
        Dim token As MstsToken = readStream.PeekStart()
        readStream.ReadParameter(token, Tr_Worldfile)
        readStream.closeRead()
    End Sub

    ''' <summary>
    ''' This follows the same steps as LoadUnicode with the binary token reader, and Load passes it
    ''' either the bytes read from offset 16 or the decompressed data.
    ''' </summary>
    Public Sub LoadBinary(ByVal fileName As String, ByVal bytes() As Byte)
        Tr_Worldfile = New MstsWorldFile()
        readStream = New MstsBinReader()
        readStream.OpenReadBytes(fileName, "w"c, "0"c, bytes)
        Dim token As MstsToken = readStream.PeekStart()
        readStream.ReadParameter(token, Tr_Worldfile)
        readStream.closeRead()
    End Sub

    ''' <summary>
    ''' Any earlier .dyb copy is overwritten, and fFileName holds a path only after Load has run.
    ''' </summary>
    Public Sub CreateBackup()
        System.IO.File.Copy(fFileName, fFileName + ".dyb", True)
    End Sub

    ''' <summary>
    ''' An empty or omitted name saves over the path stored by Load.
    ''' </summary>
    Public Sub SaveUnicode(Optional ByVal fileName As String = "")
        If fileName = "" Then
            fileName = fFileName
        End If
        Dim writeStream As New MstsUniWriter()
        writeStream.WriteHeader("w"c, "0"c)
        writeStream.WriteParameter(Tr_Worldfile)
        writeStream.WriteCrLf()
        writeStream.WriteToFile(fileName)
    End Sub

    Public Sub SaveBinary(Optional ByVal fileName As String = "")
        If fileName = "" Then
            fileName = fFileName
        End If
        Dim writeStream As New MstsBinWriter()
        writeStream.WriteHeader("w"c, "0"c)
        writeStream.WriteParameter(Tr_Worldfile)
        ' Unlike SaveUnicode, no CrLf is appended here, and the buffered output is compressed
        ' before it is written to disk.
        writeStream.Compress()
        writeStream.WriteToFile(fileName)
    End Sub
End Class
