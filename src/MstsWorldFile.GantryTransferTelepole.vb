' Models the gantry, transfer, telepole and forest blocks of a world file as nested WorldItem
' classes, and supplies the write routine for static items. Each item creates one field object per
' known child block when it is constructed. Reading loops over the children until the item's own
' token ends and dispatches each child by name to the matching field's ReadFromStream. Writing
' emits UiD first, then every field whose IsNull is false, in a fixed order per class. Because
' reading matches children by name, a block read in any order is written back in the class's own
' order.
Imports TsfDynLib

Partial Public Class MstsWorldFile
    Inherits MstsParameter

    Partial Public Class MstsStatic
        Inherits WorldItem

        ''' <summary>
        ''' Writes the static item's children: UiD comes first and is never checked, while every
        ''' other field is skipped when IsNull is true. Matrix3x3 is written last, after
        ''' CollideFunction, whatever order the fields were read in.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As TsfDynLib.MstsStreamWriter, ByVal indent As Byte)
            UiD.WriteToStream(stream, indent)
            If Not FileName.IsNull Then FileName.WriteToStream(stream, indent)
            If Not StaticFlags.IsNull Then StaticFlags.WriteToStream(stream, indent)
            If Not Position.IsNull Then Position.WriteToStream(stream, indent)
            If Not QDirection.IsNull Then QDirection.WriteToStream(stream, indent)
            If Not Direction.IsNull Then Direction.WriteToStream(stream, indent)
            If Not MaxVisDistance.IsNull Then MaxVisDistance.WriteToStream(stream, indent)
            If Not VDbId.IsNull Then VDbId.WriteToStream(stream, indent)
            If Not NoDirLight.IsNull Then NoDirLight.WriteToStream(stream, indent)
            If Not StaticDetailLevel.IsNull Then StaticDetailLevel.WriteToStream(stream, indent)
            If Not CollideFunction.IsNull Then CollideFunction.WriteToStream(stream, indent)
            If Not Matrix3x3.IsNull Then Matrix3x3.WriteToStream(stream, indent)
        End Sub

    End Class


    ''' <summary>
    ''' World item for a gantry: the child blocks are the static ones plus Quality and NoDirLight,
    ''' with no CollideFunction or Matrix3x3.
    ''' </summary>
    Public Class MstsGantry
        Inherits WorldItem
        Sub New()
            ' Passes the block name to WorldItem.
            MyBase.New("Gantry")
            ' Gives each gantry its own UiD object, which the read loop fills and the writer emits
            ' without an IsNull check.
            UiD = New MstsUiD
        End Sub
        ''' <summary>
        ''' Every child field is created up front, so the read dispatch can call ReadFromStream
        ''' without a Nothing check. A child that never appears in the input stays in its initial
        ''' state and is left out on write when its IsNull reports true.
        ''' </summary>
        Public Quality As New MstsQuality
        Public FileName As New MstsFileName
        Public StaticFlags As New MstsStaticFlags
        Public Position As New MstsPosition
        Public QDirection As New MstsQDirection
        Public Direction As New MstsDirection
        Public MaxVisDistance As New MstsMaxVisDistance
        Public VDbId As New MstsVDbId
        Public NoDirLight As New MstsNoDirLight
        Public StaticDetailLevel As New MstsStaticDetailLevel

        ''' <summary>
        ''' Always reports content, whichever fields were actually read.
        ''' </summary>
        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Reads children until IsAtEnd(Token) reports the end of this item's block. For example,
        ''' with UiD then Position then the closing of the block, the first pass fills UiD, the
        ''' second fills Position, and the third check ends the loop. Children may come in any
        ''' order, and a repeated name is read into the same field again.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As TsfDynLib.MstsStreamReader)
            While Not stream.IsAtEnd(Token)
                ' The peeked token is handed to the chosen field together with the stream, so that
                ' field's ReadFromStream does the actual reading of the child.
                Dim nextToken As MstsToken = stream.PeekStart
                Select Case nextToken.Name
                    Case "UiD"
                        UiD.ReadFromStream(nextToken, stream)
                    Case "Quality"
                        Quality.ReadFromStream(nextToken, stream)
                    Case "FileName"
                        FileName.ReadFromStream(nextToken, stream)
                    Case "StaticFlags"
                        StaticFlags.ReadFromStream(nextToken, stream)
                    Case "Position"
                        Position.ReadFromStream(nextToken, stream)
                    Case "QDirection"
                        QDirection.ReadFromStream(nextToken, stream)
                    Case "Direction"
                        Direction.ReadFromStream(nextToken, stream)
                    Case "MaxVisDistance"
                        MaxVisDistance.ReadFromStream(nextToken, stream)
                    Case "VDbId"
                        VDbId.ReadFromStream(nextToken, stream)
                    Case "NoDirLight"
                        NoDirLight.ReadFromStream(nextToken, stream)
                    Case "StaticDetailLevel"
                        StaticDetailLevel.ReadFromStream(nextToken, stream)

                    ' An unrecognised child name goes to ParserUnexpectedChild, and the loop is
                    ' abandoned at once. Any children after it are not read by this loop, so their
                    ' fields keep their current values.
                    Case Else
                        ParserUnexpectedChild(nextToken, stream)
                        Return
                End Select
                ' Skips the gap between children so the next IsAtEnd and PeekStart start at a
                ' token.
                stream.SkipWhiteSpace()
            End While
            Return
        End Sub

        ''' <summary>
        ''' Output order is fixed: UiD, then Quality, then the static fields. A file that had
        ''' Quality elsewhere therefore comes back reordered.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As TsfDynLib.MstsStreamWriter, ByVal indent As Byte)
            UiD.WriteToStream(stream, indent)
            If Not Quality.IsNull Then Quality.WriteToStream(stream, indent)
            If Not FileName.IsNull Then FileName.WriteToStream(stream, indent)
            If Not StaticFlags.IsNull Then StaticFlags.WriteToStream(stream, indent)
            If Not Position.IsNull Then Position.WriteToStream(stream, indent)
            If Not QDirection.IsNull Then QDirection.WriteToStream(stream, indent)
            If Not Direction.IsNull Then Direction.WriteToStream(stream, indent)
            If Not MaxVisDistance.IsNull Then MaxVisDistance.WriteToStream(stream, indent)
            If Not VDbId.IsNull Then VDbId.WriteToStream(stream, indent)
            If Not NoDirLight.IsNull Then NoDirLight.WriteToStream(stream, indent)
            If Not StaticDetailLevel.IsNull Then StaticDetailLevel.WriteToStream(stream, indent)
        End Sub

    End Class

    ''' <summary>
    ''' World item for a transfer: Width and Height come before the static fields, and there are no
    ''' Direction or NoDirLight fields.
    ''' </summary>
    Public Class MstsTransfer
        Inherits WorldItem
        Sub New()
            ' Passes the block name to WorldItem; as in the gantry, a fresh UiD is attached right
            ' after.
            MyBase.New("Transfer")
            UiD = New MstsUiD
        End Sub
        ''' <summary>
        ''' These fields are eager instances, as in the gantry, so reading and the IsNull checks in
        ''' the writer always have an object to act on.
        ''' </summary>
        Public Width As New MstsWidth
        Public Height As New MstsHeight
        Public FileName As New MstsFileName
        Public StaticFlags As New MstsStaticFlags
        Public Position As New MstsPosition
        Public QDirection As New MstsQDirection
        Public MaxVisDistance As New MstsMaxVisDistance
        Public VDbId As New MstsVDbId
        Public StaticDetailLevel As New MstsStaticDetailLevel

        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Reads children by name until this item's token ends, in the same way as the gantry loop,
        ''' limited to the transfer's own child set.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As TsfDynLib.MstsStreamReader)
            While Not stream.IsAtEnd(Token)
                Dim nextToken As MstsToken = stream.PeekStart
                Select Case nextToken.Name
                    Case "UiD"
                        UiD.ReadFromStream(nextToken, stream)
                    Case "Width"
                        Width.ReadFromStream(nextToken, stream)
                    Case "Height"
                        Height.ReadFromStream(nextToken, stream)
                    Case "FileName"
                        FileName.ReadFromStream(nextToken, stream)
                    Case "StaticFlags"
                        StaticFlags.ReadFromStream(nextToken, stream)
                    Case "Position"
                        Position.ReadFromStream(nextToken, stream)
                    Case "QDirection"
                        QDirection.ReadFromStream(nextToken, stream)
                    Case "MaxVisDistance"
                        MaxVisDistance.ReadFromStream(nextToken, stream)
                    Case "VDbId"
                        VDbId.ReadFromStream(nextToken, stream)
                    Case "StaticDetailLevel"
                        StaticDetailLevel.ReadFromStream(nextToken, stream)
                    ' A child the transfer does not know, such as Direction, stops reading of this
                    ' item here.
                    Case Else
                        ParserUnexpectedChild(nextToken, stream)
                        Return
                End Select
                stream.SkipWhiteSpace()
            End While
            Return
        End Sub

        ''' <summary>
        ''' Writes UiD unconditionally, then Width and Height ahead of the position and orientation
        ''' fields, skipping any field whose IsNull is true.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As TsfDynLib.MstsStreamWriter, ByVal indent As Byte)
            UiD.WriteToStream(stream, indent)
            If Not Width.IsNull Then Width.WriteToStream(stream, indent)
            If Not Height.IsNull Then Height.WriteToStream(stream, indent)
            If Not FileName.IsNull Then FileName.WriteToStream(stream, indent)
            If Not StaticFlags.IsNull Then StaticFlags.WriteToStream(stream, indent)
            If Not Position.IsNull Then Position.WriteToStream(stream, indent)
            If Not QDirection.IsNull Then QDirection.WriteToStream(stream, indent)

            If Not MaxVisDistance.IsNull Then MaxVisDistance.WriteToStream(stream, indent)
            If Not VDbId.IsNull Then VDbId.WriteToStream(stream, indent)
            If Not StaticDetailLevel.IsNull Then StaticDetailLevel.WriteToStream(stream, indent)
        End Sub

    End Class

    ''' <summary>
    ''' World item for a telepole, which uses start and end pairs for position, type and direction
    ''' plus Population and Config. It has no FileName, StaticFlags or StaticDetailLevel fields.
    ''' </summary>
    Public Class MstsTelepole
        Inherits WorldItem
        Sub New()
            ' Passes the block name to WorldItem before the UiD object is attached.
            MyBase.New("Telepole")
            UiD = New MstsUiD
        End Sub
        ''' <summary>
        ''' Each field is created here so the read dispatch and the writer always have an object to
        ''' act on.
        ''' </summary>
        Public Population As New MstsPopulation
        Public StartPosition As New MstsStartPosition
        Public EndPosition As New MstsEndPosition
        Public StartType As New MstsStartType
        Public EndType As New MstsEndType
        Public StartDirection As New MstsStartDirection
        Public EndDirection As New MstsEndDirection
        Public Config As New MstsConfig
        Public Quality As New MstsQuality
        Public Position As New MstsPosition
        Public Direction As New MstsDirection
        Public MaxVisDistance As New MstsMaxVisDistance
        Public VDbId As New MstsVDbId

        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Dispatches each child by name until this item's token ends, with the same loop as the
        ''' other items.
        ''' </summary>
        Public Overrides Sub readcontentfromstream(ByVal stream As TsfDynLib.MstsStreamReader)
            While Not stream.IsAtEnd(Token)
                Dim nextToken As MstsToken = stream.PeekStart
                Select Case nextToken.Name
                    Case "UiD"
                        UiD.ReadFromStream(nextToken, stream)
                    Case "Population"
                        Population.ReadFromStream(nextToken, stream)
                    Case "StartPosition"
                        StartPosition.ReadFromStream(nextToken, stream)
                    Case "EndPosition"
                        EndPosition.ReadFromStream(nextToken, stream)
                    Case "StartType"
                        StartType.ReadFromStream(nextToken, stream)
                    Case "EndType"
                        EndType.ReadFromStream(nextToken, stream)
                    Case "StartDirection"
                        StartDirection.ReadFromStream(nextToken, stream)
                    Case "EndDirection"
                        EndDirection.ReadFromStream(nextToken, stream)
                    Case "Config"
                        Config.ReadFromStream(nextToken, stream)
                    Case "Quality"
                        Quality.ReadFromStream(nextToken, stream)
                    Case "Position"
                        Position.ReadFromStream(nextToken, stream)
                    Case "Direction"
                        Direction.ReadFromStream(nextToken, stream)
                    Case "MaxVisDistance"
                        MaxVisDistance.ReadFromStream(nextToken, stream)
                    Case "VDbId"
                        VDbId.ReadFromStream(nextToken, stream)
                    ' Unknown names, including a FileName, end reading of this telepole after
                    ' ParserUnexpectedChild.
                    Case Else
                        ParserUnexpectedChild(nextToken, stream)
                        Return
                End Select
                stream.SkipWhiteSpace()
            End While
            Return
        End Sub

        ''' <summary>
        ''' Writes UiD first, then Population, then the start and end pairs before Config, Quality
        ''' and the placement fields, skipping fields whose IsNull is true.
        ''' </summary>
        Public Overrides Sub WriteContentToStream(ByVal stream As TsfDynLib.MstsStreamWriter, ByVal indent As Byte)
            UiD.WriteToStream(stream, indent)
            If Not Population.IsNull Then Population.WriteToStream(stream, indent)
            If Not StartPosition.IsNull Then StartPosition.WriteToStream(stream, indent)
            If Not EndPosition.IsNull Then EndPosition.WriteToStream(stream, indent)
            If Not StartType.IsNull Then StartType.WriteToStream(stream, indent)
            If Not EndType.IsNull Then EndType.WriteToStream(stream, indent)
            If Not StartDirection.IsNull Then StartDirection.WriteToStream(stream, indent)
            If Not EndDirection.IsNull Then EndDirection.WriteToStream(stream, indent)
            If Not Config.IsNull Then Config.WriteToStream(stream, indent)
            If Not Quality.IsNull Then Quality.WriteToStream(stream, indent)
            If Not Position.IsNull Then Position.WriteToStream(stream, indent)
            If Not Direction.IsNull Then Direction.WriteToStream(stream, indent)
            If Not MaxVisDistance.IsNull Then MaxVisDistance.WriteToStream(stream, indent)
            If Not VDbId.IsNull Then VDbId.WriteToStream(stream, indent)

        End Sub
    End Class

    Partial Public Class MstsForest
        Inherits WorldItem
        ''' <summary>
        ''' Names the block Forest and attaches a fresh UiD object, as the other items do.
        ''' </summary>
        Sub New()
            MyBase.New("Forest")
            UiD = New MstsUiD
        End Sub
        ''' <summary>
        ''' Forest children are created eagerly like the other items; Birds and StaticFlags follow
        ''' the placement and visibility fields.
        ''' </summary>
        Public TreeTexture As New MstsTreeTexture
        Public ScaleRange As New MstsScaleRange
        Public Area As New MstsArea
        Public Population As New MstsPopulation
        Public TreeSize As New MstsTreeSize
        Public Position As New MstsPosition
        Public QDirection As New MstsQDirection
        Public Matrix3x3 As New MstsMatrix3x3
        Public MaxVisDistance As New MstsMaxVisDistance
        Public VDbId As New MstsVDbId
        Public StaticDetailLevel As New MstsStaticDetailLevel

        Public Birds As New MstsBirds

        Public StaticFlags As New MstsStaticFlags

        ''' <summary>
        ''' The forest always reports content, the same as the gantry, transfer and telepole.
        ''' </summary>
        Public Overrides Function HasContent() As Boolean
            Return True
        End Function

    End Class


End Class
