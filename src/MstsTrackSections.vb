' Reads a TrackSections block into a dictionary of track sections keyed by each section's index.
' The outer reader takes a leading count, then walks child blocks until its own block ends: it
' skips _skip and _info blocks, builds one MstsTrackSection per TrackSection child, and stops at
' the first unrecognised child. Each section reads its index first, then hands its SectionSize,
' SectionCurve, SectionSkew and WaterScoop children to nested readers. Those nested readers pull
' fixed scalar values in a set order.
Imports TsfDynLib

Public Class MstsTrackSections : Inherits MstsParameter

    Public NumSections As New MstsUint("NumSections", 0UI)
    ''' <summary>
    ''' Entries are keyed by SectionIdx rather than by arrival order, so lookups go by the index
    ''' stored in the data.
    ''' </summary>
    Public TrackSection As New Dictionary(Of UInteger, MstsTrackSection)

    Public Sub New()
        MyBase.New("TrackSections")
    End Sub

    Public Overrides Function HasContent() As Boolean
        Return True
    End Function

    Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
        ' The count comes before any child block, so it must be read before the loop starts
        ' peeking at tokens.
        stream.ReadUint(NumSections)
        While Not stream.IsAtEnd(Token)
            ' The token is only peeked here, so each branch either consumes the start token itself
            ' or passes the peeked token to the child reader.
            Dim lToken As MstsToken = stream.PeekStart()
            Select Case lToken.Name
                Case "_skip", "_info"
                    lToken = stream.ReadStart()
                    ' Commentary blocks are consumed whole and discarded, so their contents never
                    ' reach the dictionary.
                    stream.SkipBlock()
                    stream.ReadEnd(lToken)
                Case "TrackSection"
                    Dim lObj As New MstsTrackSection
                    lObj.ReadFromStream(lToken, stream)
                    ' Dictionary.Add throws on a key that is already present, so two sections
                    ' sharing one SectionIdx end the parse with an exception.
                    TrackSection.Add(lObj.SectionIdx.value, lObj)
                Case Else
                    ParserUnexpectedChild(lToken, stream)
                    ' Leaving here means no later children of this block are read by this loop.
                    Exit Sub
            End Select
            ' Whitespace is cleared before the next end check, so the loop does not stop early or
            ' peek at blank text.
            stream.SkipWhiteSpace()
        End While
    End Sub

    Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
    End Sub

    Public Class MstsTrackSection : Inherits MstsParameter

        Public SectionIdx As New MstsUint("SectionIdx", 0UI)
        Public SectionSize As New MstsSectionSize
        Public SectionCurve As New MstsSectionCurve
        Public SectionSkew As New MstsSectionSkew
        Public WaterScoop As New MstsWaterScoop

        Public Sub New()
            MyBase.New("TrackSection")
        End Sub

        Public ReadOnly Property IsStraight() As Boolean
            Get
                ' Tracing the test: Length 5.0 gives True, while a section with no SectionSize
                ' child keeps the default 0.0 and gives False.
                Return SectionSize.Length.value > 0.0!
            End Get
        End Property

        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            ' The index is read before the children because the parent uses it as the dictionary
            ' key as soon as this method returns.
            stream.ReadUint(SectionIdx)
            While Not stream.IsAtEnd(Token)
                Dim lToken As MstsToken = stream.PeekStart()
                Select Case lToken.Name
                    Case "_skip", "_info"
                        lToken = stream.ReadStart()
                        stream.SkipBlock()
                        stream.ReadEnd(lToken)
                    Case "SectionSize"
                        ' Each child is read into the instance created with the section, so a
                        ' section with no such child keeps the default zeros.
                        SectionSize.ReadFromStream(lToken, stream)
                    Case "SectionCurve"
                        SectionCurve.ReadFromStream(lToken, stream)
                    Case "SectionSkew"
                        SectionSkew.ReadFromStream(lToken, stream)
                    Case "WaterScoop"
                        WaterScoop.ReadFromStream(lToken, stream)
                    Case Else
                        ParserUnexpectedChild(lToken, stream)
                        Exit Sub
                End Select
                stream.SkipWhiteSpace()
            End While
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
        End Sub

        Public Class MstsSectionSize : Inherits MstsParameter

            Public Gauge As New MstsFloat("Gauge", 0.0!)
            Public Length As New MstsFloat("Length", 0.0!)

            Public Sub New()
                MyBase.New("SectionSize")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                ' Values are positional: the first float is taken as Gauge and the second as
                ' Length, so swapping these lines would swap the fields.
                stream.ReadFloat(Gauge)
                stream.ReadFloat(Length)
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            End Sub

        End Class

        Public Class MstsSectionCurve : Inherits MstsParameter

            Public Radius As New MstsFloat("Radius", 0.0!)
            Public Angle As New MstsFloat("Angle", 0.0!)

            Public Sub New()
                MyBase.New("SectionCurve")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                ' Positional as well: Radius comes first, then Angle.
                stream.ReadFloat(Radius)
                stream.ReadFloat(Angle)
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            End Sub

        End Class

        Public Class MstsSectionSkew : Inherits MstsParameter

            Public Angle As New MstsFloat("Angle", 0.0!)

            Public Sub New()
                MyBase.New("SectionSkew")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                stream.ReadFloat(Angle)
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            End Sub

        End Class

        Public Class MstsWaterScoop : Inherits MstsParameter

            Public [Void] As New MstsUint("Void", 0UI)

            Public Sub New()
                MyBase.New("WaterScoop")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                ' The value is optional; when the block closes straight away, Void keeps its
                ' default of 0.
                If Not stream.IsAtEnd(Token) Then stream.ReadUint([Void])
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            End Sub

        End Class

    End Class

End Class
