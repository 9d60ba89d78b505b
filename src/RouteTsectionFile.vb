' Reads a track-section file into two dictionaries. One maps each section index to a track section
' holding a curve flag, a length-or-angle value and a radius; the other maps each path index to
' the ordered list of section indices that make up that path. RouteTsectionFile.LoadUnicode walks
' the file's top-level blocks and passes the TrackSections and SectionIdx blocks to their readers.
' GetDynPath then joins the two dictionaries: it looks up a path and resolves each of its indices
' to a track section, so a load has to come first. GraphicsItem is a separate plain holder for a
' placed shape's position, identifiers, drawing path and flags.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports TsfDynLib

Public Class MstsRouteSectionIdx
  Inherits MstsParameter

  ''' <summary>
  ''' Read from the stream but not used to bound the loop; the number of entries comes from the
  ''' TrackPath children actually present.
  ''' </summary>
  Public NumSections As New MstsUint("NumSections")
  ''' <summary>
  ''' Keyed by each path's own SectionIdx, which GetDynPath receives as shapeIdx.
  ''' </summary>
  Public TrackPath As New Dictionary(Of UInt32, MstsTrackPath)
  Public Sub New()
    MyBase.New("SectionIdx")
  End Sub

  Public Overrides Function HasContent() As Boolean
    Return True
  End Function

  Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
    stream.ReadUint(NumSections)
    ' Reads children until this block's closing token. _skip and _info blocks are consumed and
    ' dropped. Any other unknown child goes to ParserUnexpectedChild, and reading of this block
    ' stops there.
    Do Until stream.IsAtEnd(Me.Token)
      Dim chToken As MstsToken = stream.PeekStart
      Select Case chToken.name
        Case "_skip", "_info"
          chToken = stream.ReadStart
          stream.SkipBlock()
          stream.ReadEnd(chToken)
        Case "TrackPath"
          Dim tp As New MstsTrackPath
          tp.ReadFromStream(chToken, stream)
          ' Dictionary.Add throws ArgumentException if two paths share the same index.
          TrackPath.Add(tp.SectionIdx.value, tp)
        Case Else
          ParserUnexpectedChild(chToken, stream)
          Exit Sub
      End Select
      ' Skips whitespace so that the next PeekStart or IsAtEnd sees a token.
      stream.SkipWhiteSpace()
    Loop
  End Sub

  Public Overrides Sub WriteContentToStream(stream As MstsStreamWriter, indent As Byte)
  End Sub

  Public Class MstsTrackPath
    Inherits MstsParameter

    Public SectionIdx As New MstsUint("SectionIdx")
    Public NumIdxs As New MstsUint("NumIdxs")
    ''' <summary>
    ''' Indices into MstsRouteTrackSections.TrackSection, kept in the order they appear in the file.
    ''' </summary>
    Public Idxs As New List(Of MstsUint)

    Public Sub New()
      MyBase.New("TrackPath")
    End Sub

    Public Overrides Function HasContent() As Boolean
      Return True
    End Function

    Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
      stream.ReadUint(SectionIdx)
      stream.ReadUint(NumIdxs)
      ' As with NumSections, NumIdxs is not used; indices are read until the block closes.
      Do Until stream.IsAtEnd(Me.Token)
        Dim i As New MstsUint("idx")
        stream.ReadUint(i)
        Idxs.Add(i)
      Loop
    End Sub

    Public Overrides Sub WriteContentToStream(stream As MstsStreamWriter, indent As Byte)
    End Sub

  End Class

End Class

Public Class MstsRouteTrackSections
  Inherits MstsParameter

  Public NumSections As New MstsUint("NumSections")
  Public TrackSection As New Dictionary(Of UInt32, MstsTrackSection)

  Public Sub New()
    MyBase.New("TrackSections")
  End Sub

  Public Overrides Function HasContent() As Boolean
    Return True
  End Function

  Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
    stream.ReadUint(NumSections)
    Do Until stream.IsAtEnd(Me.Token)
      Dim chToken As MstsToken = stream.PeekStart
      Select Case chToken.name
        Case "_skip", "_info"
          chToken = stream.ReadStart
          stream.SkipBlock()
          stream.ReadEnd(chToken)
        Case "TrackSection"
          Dim ts As New MstsTrackSection
          ts.ReadFromStream(chToken, stream)
          ' Dictionary.Add throws if two sections share an index.
          TrackSection.Add(ts.SectionIdx.value, ts)
        Case Else
          ParserUnexpectedChild(chToken, stream)
          Exit Sub
      End Select
      stream.SkipWhiteSpace()

    Loop
  End Sub

  Public Overrides Sub WriteContentToStream(stream As MstsStreamWriter, indent As Byte)
  End Sub

  Public Class MstsTrackSection
    Inherits MstsParameter

    Public SectionIdx As MstsUint
    Public SectionCurve As New MstsSectionCurve
    ''' <summary>
    ''' GetDynPath treats this as a length for straight sections and as an angle in radians for
    ''' curved ones.
    ''' </summary>
    Public LenAng As MstsFloat
    Public Radius As MstsFloat

    Public Sub New()
      MyBase.New("TrackSection")
      SectionIdx = New MstsUint("SectionIdx")
      LenAng = New MstsFloat("LenAng")
      Radius = New MstsFloat("Radius")
    End Sub

    Public ReadOnly Property IsStraight As Boolean
      Get
        ' A zero radius is the only thing that marks a section as straight.
        Return (Radius.value = 0)
      End Get
    End Property

    Public Overrides Function HasContent() As Boolean
      Return True
    End Function

    Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
      ' The SectionCurve child block must come before the three numbers, because they are read in
      ' this fixed order.
      Dim chToken As MstsToken = stream.PeekStart
      SectionCurve.ReadFromStream(chToken, stream)
      stream.ReadUint(SectionIdx)
      stream.ReadFloat(LenAng)
      stream.ReadFloat(Radius)
    End Sub

    Public Overrides Sub WriteContentToStream(stream As MstsStreamWriter, indent As Byte)
    End Sub

    Public Class MstsSectionCurve
      Inherits MstsParameter
      Public Flag As New MstsUint("Flag", 0)

      Public Sub New()
        MyBase.New("SectionCurve")
      End Sub

      Public Overrides Function HasContent() As Boolean
        Return False
      End Function

      Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
        stream.ReadUint(Flag)
      End Sub

      Public Overrides Sub WriteContentToStream(stream As MstsStreamWriter, indent As Byte)
      End Sub
    End Class

  End Class

End Class
Public Class RouteTsectionFile
  Public TrackSections As New MstsRouteTrackSections
  Public SectionIdx As New MstsRouteSectionIdx
  Private readStream As MstsStreamReader
  Private writeStream As MstsStreamWriter
  Private fFileName As String

  ''' <summary>Returns DynTrackPath object based 'TrackPad' and 'TrackSection records tracksection based on shapeIdx.</summary>
  Public Function GetDynPath(shapeIdx As Integer) As DynTrackPath
    ' Throws KeyNotFoundException if shapeIdx is not a loaded path, or if any listed index is
    ' missing from TrackSections.
    Dim tp As DynTrackPath
    Dim sc As MstsRouteTrackSections.MstsTrackSection
    tp = New DynTrackPath()
    For i = 0 To SectionIdx.TrackPath(shapeIdx).Idxs.Count - 1
      Dim idx As UInt32
      idx = SectionIdx.TrackPath(shapeIdx).Idxs(i).value
      sc = TrackSections.TrackSection(idx)
      If sc.IsStraight Then
        ' A straight section contributes its length and an angle of 0.
        tp.Add(idx, sc.LenAng.value, 0)
      Else
        ' A curve contributes its radius and its angle converted to degrees with the sign flipped.
        ' For example, LenAng 0.5 becomes -0.5*180/π ≈ -28.65.
        tp.Add(idx, sc.Radius.value, -sc.LenAng.value * 180 / Math.PI)
      End If
    Next
    Return tp
  End Function

  Public Sub LoadUnicode(ByVal fileName As String)
    ' Fresh collections mean a reload does not merge with, or clash on keys against, earlier
    ' entries.
    TrackSections = New MstsRouteTrackSections
    SectionIdx = New MstsRouteSectionIdx
    readStream = New MstsUniReader
    Dim route As New MstsRouteFile
    Dim par As New List(Of MstsParameter)
    par.Add(route)
    ' Top-level blocks are read in file order; only TrackSections and SectionIdx are kept, and
    ' any other block (_info, _skip or another) is skipped whole.
    readStream.OpenRead(fileName, "T"c, "0"c)
    Try
      ' Stops once the position reaches two bytes before the end of the underlying stream, so
      ' bytes after that point are never parsed as a block.
      Do Until readStream.Position >= readStream.basestream.Length - 2
        Dim chToken As MstsToken
        chToken = readStream.PeekStart
        Dim sub_name As String = readStream.PeekStart.name
        Select Case sub_name
          Case "_info", "_skip"
            chToken = readStream.ReadStart
            readStream.SkipBlock()
            readStream.ReadEnd(chToken)
          Case "TrackSections"
            readStream.ReadParameter(chToken, Me.TrackSections)
          Case "SectionIdx"
            readStream.ReadParameter(chToken, Me.SectionIdx)
          Case Else
            chToken = readStream.ReadStart
            readStream.SkipBlock()
            readStream.ReadEnd(chToken)
        End Select
        readStream.SkipWhiteSpace()
      Loop
    Finally
      ' The reader is closed even when parsing throws.
      readStream.Close()
    End Try
  End Sub

  Public Sub SaveUnicode(Optional ByVal fileName As String = "")
  End Sub


End Class

Public Class GraphicsItem
  Public TileX As Integer
  Public TileY As Integer
  Public X As Single
  Public Y As Single
  Public Z As Single
  Public ShapeName As String
  Public UiD As UInt32
  Public ShapeId As UInt32
  ''' <summary>
  ''' Each item gets its own GraphicsPath instance.
  ''' </summary>
  Public GraphicsPath As New System.Drawing.Drawing2D.GraphicsPath
  Public IsDynamic As Boolean
  Public IsDynaTrax As Boolean
  Public IsAliased As Boolean
  Public isStraight As Boolean
  Public profileId As String
End Class
