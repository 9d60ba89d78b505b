' Holds program settings in an MstsParameter tree and loads and saves them. The settings contain a
' list of installations, each a name and path pair, the name of the current installation, and an
' optional wf_unicode marker block. SettingsFile.Load looks at the file's first two bytes: FF FE
' sends the bytes to the unicode reader, and anything else sends them to the binary reader. Each
' load replaces the whole Settings object. SaveUnicode and SaveBinary write the tree back using
' the same header characters the loaders expect, and they default to the last loaded file name.
' Installations offers lookup, edit and delete by name over its Paths list.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports TsfDynLib
Imports System.Runtime.Serialization.Formatters.Binary

Public Class Settings
  Inherits MstsParameter

  Public MstsInstallations As Installations
  Public Wf_Unicode As WfUnicode

  Public Sub New()
    MyBase.New("settings")
    MstsInstallations = New Installations
    Wf_Unicode = New WfUnicode
  End Sub

  Public Overrides Function HasContent() As Boolean
    Return True
  End Function

  Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
    ' Reads child blocks until the closing token; an unrecognised child is reported and stops
    ' reading of this block.
    Do Until stream.IsAtEnd(Me.Token)
      Dim chToken As MstsToken = stream.PeekStart
      Select Case chToken.name
        Case "installations"
          MstsInstallations.ReadFromStream(chToken, stream)
        Case "wf_unicode"
          Wf_Unicode.ReadFromStream(chToken, stream)
        Case Else
          ParserUnexpectedChild(chToken, stream)
          Exit Sub
      End Select
      stream.SkipWhiteSpace()

    Loop
  End Sub

  ''' <summary>
  ''' Installations are always written first; wf_unicode is written only when its IsNull is False.
  ''' </summary>
  Public Overrides Sub WriteContentToStream(stream As MstsStreamWriter, indent As Byte)
    MstsInstallations.WriteToStream(stream, indent)
    If Not Wf_Unicode.IsNull Then
      Wf_Unicode.WriteToStream(stream, indent)
    End If
  End Sub

  ''' <summary>
  ''' A marker block with no values; its read and write of content do nothing.
  ''' </summary>
  Public Class WfUnicode
    Inherits MstsParameter

    Public Sub New()
      MyBase.New("wf_unicode")
    End Sub

    Public Overrides Function HasContent() As Boolean
      Return False
    End Function

    Public Overrides Sub readcontentfromstream(stream As MstsStreamReader)
    End Sub

    Public Overrides Sub WriteContentToStream(stream As MstsStreamWriter, indent As Byte)
    End Sub
  End Class

  Public Class Installations
    Inherits MstsParameter

    Public CurrentInstallation As Current
    Public Paths As List(Of Installation)


    Public Sub New()
      MyBase.New("installations")
      CurrentInstallation = New Current
      Paths = New List(Of Installation)
    End Sub

    ''' <summary>
    ''' Duplicate names are not checked; GetIndexByName then finds the last one.
    ''' </summary>
    Public Sub Add(ByVal name As String, ByVal path As String)
      Paths.Add(New Installation(name, path))
    End Sub

    ''' <summary>
    ''' Removes only the last entry with that name, and does nothing if no entry matches.
    ''' </summary>
    Public Sub Delete(ByVal name As String)
      Dim idx As Integer = GetIndexByName(name)
      If idx <> -1 Then
        Paths.RemoveAt(idx)
      End If
    End Sub

    ''' <summary>
    ''' Indexes Paths directly, so an out-of-range idx throws ArgumentOutOfRangeException.
    ''' </summary>
    Public Sub Update(ByVal idx As Integer, ByVal new_name As String, ByVal new_path As String)
      Paths(idx).instName.value = new_name
      Paths(idx).instPath.value = new_path
    End Sub

    ''' <summary>
    ''' Returns Nothing when no entry has this name.
    ''' </summary>
    Public Function GetByName(ByVal name As String) As Installation
      Dim i As Integer = GetIndexByName(name)
      Dim inst As Installation = Nothing
      If i <> -1 Then
        inst = Paths(i)
      End If
      Return inst
    End Function

    ''' <summary>
    ''' Scans the whole list without stopping early, so the last match wins. For names A, B, A and a
    ''' search for A, idx ends at 2. It stays -1 when nothing matches.
    ''' </summary>
    Public Function GetIndexByName(ByVal name As String) As Integer
      Dim idx As Integer = -1
      For i As Integer = 0 To Paths.Count - 1
        If Paths(i).instName.value = name Then
          idx = i
        End If
      Next
      Return idx
    End Function

    Public Overrides Function HasContent() As Boolean
      Return True
    End Function

    Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
      Do Until stream.IsAtEnd(Me.Token)
        Dim chToken As MstsToken = stream.PeekStart
        Select Case chToken.name
          Case "current"
            ' A second current block would overwrite the first.
            CurrentInstallation.ReadFromStream(chToken, stream)
          Case "installation"
            Dim s As New Installation
            s.ReadFromStream(chToken, stream)
            ' Installations are appended in file order, which WriteContentToStream keeps when
            ' writing.
            Paths.Add(s)
          Case Else
            ParserUnexpectedChild(chToken, stream)
            Exit Sub
        End Select
        stream.SkipWhiteSpace()

      Loop
    End Sub

    Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, indent As Byte)
      ' Current is written before the paths, matching the order a later read expects.
      CurrentInstallation.WriteToStream(stream, indent)
      For Each pa In Paths
        pa.WriteToStream(stream, indent)
      Next
    End Sub

    Public Class Current
      Inherits MstsParameter

      ''' <summary>
      ''' Read and written as the only content of the current block.
      ''' </summary>
      Public CurrentInst As New MstsString("CurrentInst")

      Public Sub New()
        MyBase.New("current")
      End Sub

      Public Overrides Function HasContent() As Boolean
        Return False
      End Function

      Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
        stream.ReadString(CurrentInst)
      End Sub

      Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, indent As Byte)
        stream.WriteString(CurrentInst)
      End Sub



    End Class


    Public Class Installation
      Inherits MstsParameter

      Public instName As New MstsString("name")
      Public instPath As New MstsString("path")

      Public Sub New()
        MyBase.New("installation")
      End Sub

      Public Sub New(ByVal name As String, ByVal path As String)
        MyBase.New("installation")
        ' Replaces the field initialisers with values already filled in.
        instName = New MstsString("name", name)
        instPath = New MstsString("path", path)
      End Sub

      Public Overrides Function HasContent() As Boolean
        Return False
      End Function

      Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
        ' Name is read before path, the same order WriteContentToStream uses.
        stream.ReadString(instName)
        stream.ReadString(instPath)
      End Sub

      Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, indent As Byte)
        stream.WriteString(instName)
        stream.WriteString(instPath)
      End Sub

    End Class

  End Class


End Class

Public Class SettingsFile

  Public Settings As Settings
  Private readStream As MstsStreamReader
  Private fFileName As String
  Private fChanged As Boolean
  Private fFormat As String = ""

  Sub New()
    Settings = New Settings
    fFileName = ""
    fChanged = False
    ' Stays "??" until Load sets it to "UT" or "UB".
    fFormat = "??"
  End Sub

  Sub Load(ByVal filename As String)
    Dim sh As String
    fFileName = filename
    sh = Right(filename, 17)

    Dim fb As FileStream
    fb = New FileStream(filename, FileMode.Open, FileAccess.Read)
    Try
      Dim sb(1) As Byte
      sb(0) = fb.ReadByte
      sb(1) = fb.ReadByte
      ' FF FE as the first two bytes selects the unicode path.
      If sb(0) = &HFF And sb(1) = &HFE Then
        ' Rewinds so the two marker bytes are part of the buffer handed to the unicode reader.
        fb.Position = 0
        Dim ln As Long = fb.Length - 1
        Dim b(ln) As Byte
        fb.Read(b, 0, fb.Length)
        LoadUnicode(filename, b)
        fFormat = "UT"
      Else
        ' The binary path starts reading after the first two bytes.
        fb.Position = 2
        Dim ln As Long = fb.Length - 1
        Dim b(ln) As Byte
        fb.Read(b, 0, fb.Length)
        LoadBinary(filename, b)
        fFormat = "UB"
      End If
      If fFormat = "??" Then
        MsgBox("Unknown format for file '" & filename & "'")
      End If
    Finally
      ' The file is closed even if a loader throws.
      fb.Close()
    End Try
  End Sub


  Sub LoadUnicode(ByVal fileName As String, ByVal bytes() As Byte)
    ' A new Settings object is created so values from an earlier load do not carry over.
    Settings = New Settings
    readStream = New MstsUniReader
    ' The '-' and Chr(0) header pair matches what both save methods pass to WriteHeader.
    readStream.OpenReadBytes(fileName, "-"c, Chr(0), bytes)
    Dim chtoken As MstsToken = readStream.PeekStart
    ' The first block in the file is read as the whole settings tree.
    readStream.ReadParameter(chtoken, Settings)
    readStream.closeRead()
  End Sub

  Sub LoadBinary(ByVal fileName As String, ByVal bytes() As Byte)
    Settings = New Settings
    readStream = New MstsBinReader
    readStream.OpenReadBytes(fileName, "-"c, Chr(0), bytes)
    Dim chtoken As MstsToken = readStream.PeekStart
    readStream.ReadParameter(chtoken, Settings)
    readStream.closeRead()
  End Sub

  Sub SaveUnicode(Optional ByVal fileName As String = "")
    ' An empty name falls back to the last loaded file. Before any load, that is the "" set in the
    ' constructor.
    If fileName = "" Then
      fileName = fFileName
    End If
    Dim writestream As New MstsUniWriter
    writestream.WriteHeader("-"c, Chr(0))
    writestream.WriteParameter(Settings)
    ' Only the unicode writer adds a line break after the block.
    writestream.WriteCrLf()
    writestream.WriteToFile(fileName)
  End Sub

  Sub SaveBinary(Optional ByVal fileName As String = "")
    If fileName = "" Then
      fileName = fFileName
    End If
    Dim writestream As New MstsBinWriter
    writestream.WriteHeader("-"c, Chr(0))
    writestream.WriteParameter(Settings)
    writestream.WriteToFile(fileName)
  End Sub

End Class
