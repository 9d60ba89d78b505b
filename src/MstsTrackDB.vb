Option Explicit On

Imports System.IO
Imports TsfDynLib

''' <summary>
''' Root block of the track database. Serial, TrackNodes and TrItemTable are created when the object
''' is made, so they are never Nothing. Read and write go through them in the same order: Serial,
''' then the nodes, then the optional item table. The writer asks each child's IsNull rather than
''' comparing it with Nothing.
''' </summary>
Public Class MstsTrackDB
    Inherits MstsParameter

    ''' <summary>
    ''' Serial is the first block of TrackDB and holds one SerialNum value.
    ''' </summary>
    Public Serial As New MstsSerial
    ''' <summary>
    ''' TrackNodes is read straight after Serial, whatever its token name. It holds every node keyed
    ''' by NodeNum, and it is the only child whose reader relies on a header count to know how many
    ''' blocks follow.
    ''' </summary>
    Public TrackNodes As New MstsTrackNodes
    ''' <summary>
    ''' Filled only when the read finds something other than the close of TrackDB after the nodes.
    ''' Otherwise it stays as constructed, and the writer's IsNull test decides whether it is
    ''' emitted.
    ''' </summary>
    Public TrItemTable As New MstsTrItemTable

    Sub New()
        MyBase.New("TrackDB")
    End Sub

    ''' <summary>
    ''' Returns a fixed True without looking at its children, as the node and item classes below
    ''' also do. Every block here whose content is only bare values returns False. The list blocks
    ''' return whether their list has at least one entry.
    ''' </summary>
    Public Overrides Function HasContent() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Serial and TrackNodes are read by position, not by name: the first block is taken as Serial
    ''' and the second as TrackNodes, without checking their token names. TrItemTable is optional.
    ''' It is read only when something other than the close of TrackDB follows the nodes.
    ''' </summary>
    Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
        Dim Next_token As MstsToken
        Next_token = stream.PeekStart()
        ' The token from PeekStart is handed to the child, and the child's ReadFromStream reads
        ' that whole block. The same peek-then-hand-over step is repeated for each child.
        Serial.ReadFromStream(Next_token, stream)
        Next_token = stream.PeekStart()
        TrackNodes.ReadFromStream(Next_token, stream)
        ' Whitespace is skipped so the end test looks at the next token or at the close of
        ' TrackDB.
        stream.SkipWhiteSpace()
        ' MyBase.Token is this block's own token, the same one each class below passes to IsAtEnd.
        ' The test therefore looks for the close of TrackDB itself and not for the close of a
        ' child.
        If stream.IsAtEnd(MyBase.Token) = False Then
            Next_token = stream.PeekStart()
            ' Only one block is read here, because this method has no loop. Whatever follows the
            ' item table is not examined by this method.
            TrItemTable.ReadFromStream(Next_token, stream)
        End If
    End Sub

    ''' <summary>
    ''' Each child is written only when it is not null. A TrackDB read without an item table is
    ''' therefore saved without one.
    ''' </summary>
    Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
        If Not Serial.IsNull Then
            Serial.WriteToStream(stream, indent)
        End If
        If Not TrackNodes.IsNull Then
            TrackNodes.WriteToStream(stream, indent)
        End If
        If Not TrItemTable.IsNull Then
            TrItemTable.WriteToStream(stream, indent)
        End If
    End Sub

    ''' <summary>
    ''' Leaf block whose whole content is one unsigned SerialNum. Its read and write touch nothing
    ''' else, so a round trip keeps exactly that value.
    ''' </summary>
    Public Class MstsSerial
        Inherits MstsParameter

        ''' <summary>
        ''' Starts at 0. It keeps that value when the block is never read, because
        ''' readcontentfromstream is the only place in this file that sets it.
        ''' </summary>
        Public SerialNum As New MstsUint("SerialNum", 0)

        Public Sub New()
            MyBase.New("Serial")
        End Sub

        ''' <summary>
        ''' Returns False, as does every block in this file whose content is only bare values.
        ''' </summary>
        Public Overrides Function HasContent() As Boolean
            Return False
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            stream.ReadUint(SerialNum)
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            stream.WriteUint(SerialNum)
        End Sub
    End Class

    ''' <summary>
    ''' Holds all track nodes: a NumNodes header followed by that many TrackNode blocks. They are
    ''' stored in a dictionary so that a node can be reached by the NodeNum it carries.
    ''' </summary>
    Public Class MstsTrackNodes
        Inherits MstsParameter

        ''' <summary>
        ''' Nodes are keyed by the NodeNum read inside each node, not by their position in the file.
        ''' Dictionary defines no enumeration order, so the write loop does not promise NodeNum
        ''' order.
        ''' </summary>
        Public TrackNode As New Dictionary(Of UInteger, MstsTrackNode)
        ''' <summary>
        ''' Header value taken from the file. It bounds the read loop, and the writer emits it
        ''' unchanged, so it is kept separately from TrackNode.Count.
        ''' </summary>
        Public NumNodes As New MstsUint("NumNodes", 0)

        Public Sub New()
            MyBase.New("TrackNodes")
        End Sub

        Public Overrides Function HasContent() As Boolean
            ' Looks at the dictionary, not at NumNodes. A header of 5 with no nodes loaded still
            ' reports False.
            Return TrackNode.Count > 0
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            ' The NumNodes header fixes how many TrackNode blocks are read; the reader does not
            ' scan up to the close of TrackNodes. With NumNodes 3 the loop runs i = 0 to 2.
            stream.ReadUint(NumNodes)
            For i As Integer = 0 To CInt(NumNodes.value - 1)
                ' A fresh MstsTrackNode is made on each pass, so nothing read for one node carries
                ' over into the next.
                Dim NextTrackNode As New MstsTrackNode
                ' The peeked token is passed on so that the node's ReadFromStream starts at its
                ' own TrackNode block.
                Dim NextToken As MstsToken = stream.PeekStart
                NextTrackNode.ReadFromStream(NextToken, stream)
                ' Add throws ArgumentException when two nodes share a NodeNum, which ends the
                ' whole read.
                TrackNode.Add(NextTrackNode.NodeNum.value, NextTrackNode)
            Next
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            ' NumNodes is written as stored, not taken from TrackNode.Count. Code that adds or
            ' removes nodes must update it, or a later read will take the wrong number of blocks.
            stream.WriteUint(NumNodes)
            ' Only the values are written. Each node emits its own NodeNum, so the dictionary key
            ' never reaches the file. If code changes a node's NodeNum after the node was added,
            ' the key and the written number no longer agree.
            For Each Node As MstsTrackNode In TrackNode.Values
                Node.WriteToStream(stream, indent)
            Next
        End Sub

        ''' <summary>
        ''' One track node. Its kind is shown by which of TrVectorNode, TrJunctionNode and TrEndNode
        ''' is not null. The read below accepts the children in any order, after a leading NodeNum.
        ''' </summary>
        Public Class MstsTrackNode
            Inherits MstsParameter

            ''' <summary>
            ''' Read first, as a bare value. MstsTrackNodes then uses it as the dictionary key for
            ''' this node.
            ''' </summary>
            Public NodeNum As New MstsUint("NodeNum", 0)

            ''' <summary>
            ''' The three kind sub-blocks are created with the node, so they are never Nothing.
            ''' IsVectorNode, IsJunctionNode and IsEndNode therefore test IsNull rather than testing
            ''' for Nothing.
            ''' </summary>
            Public TrVectorNode As New MstsTrVectorNode
            Public TrJunctionNode As New MstsTrJunctionNode
            Public TrEndNode As New MstsTrEndNode
            ''' <summary>
            ''' UiD is read whenever the node holds one. It is written back only for nodes that are
            ''' not vector nodes, as WriteContentToStream shows.
            ''' </summary>
            Public UiD As New MstsUiD
            Public TrPins As New MstsTrPins

            ''' <summary>
            ''' The Start properties and the writer both branch on this test and its two siblings
            ''' below. Each test looks only at its own sub-block.
            ''' </summary>
            Public ReadOnly Property IsVectorNode As Boolean
                Get
                    Return Not TrVectorNode.IsNull
                End Get
            End Property
            Public ReadOnly Property IsEndNode As Boolean
                Get
                    Return Not TrEndNode.IsNull
                End Get
            End Property

            Public ReadOnly Property IsJunctionNode As Boolean
                Get
                    Return Not TrJunctionNode.IsNull
                End Get
            End Property

            ''' <summary>
            ''' Start position of the node. End and junction nodes take it from UiD. A vector node
            ''' takes it from its first vector section, so Vectors must hold at least one entry or
            ''' the list index throws. A node with none of the three sub-blocks gives 0. The same
            ''' rules apply to StartTileY, StartX, StartY, StartZ and StartRy below.
            ''' </summary>
            Public ReadOnly Property StartTileX As Integer
                Get
                    ' End is tested before junction, and junction before vector. If more than one
                    ' of these sub-blocks was read, the first in this order decides the result.
                    If IsEndNode() Then
                        ' The tile pair returned is TileX2/TileY2, the pair read directly before
                        ' X, Y and Z, not the TileX/TileY pair read first.
                        Return UiD.TileX2.value
                    ElseIf IsJunctionNode() Then
                        ' For example, a junction node whose UiD was read with TileX 5 and TileX2
                        ' 6 gives 6 here, because this branch reads TileX2.
                        Return UiD.TileX2.value
                    ElseIf IsVectorNode() Then
                        ' A vector node with rows A and then B gives A's TileX2. Later rows never
                        ' affect the start.
                        Return TrVectorNode.TrVectorSections.Vectors(0).TileX2.value
                    End If
                    ' Reached only when none of the three sub-blocks is non-null. One example is a
                    ' node whose read stopped at an unknown child before any kind block was seen.
                    Return 0
                End Get
            End Property
            ''' <summary>
            ''' Uses the same branch order as StartTileX. It returns TileY2 from UiD or from the
            ''' first vector row.
            ''' </summary>
            Public ReadOnly Property StartTileY As Integer
                Get
                    If IsEndNode() Then
                        Return UiD.TileY2.value
                    ElseIf IsJunctionNode() Then
                        Return UiD.TileY2.value
                    ElseIf IsVectorNode() Then
                        Return TrVectorNode.TrVectorSections.Vectors(0).TileY2.value
                    End If
                    Return 0
                End Get
            End Property
            ''' <summary>
            ''' StartX is a Single. It returns the value of the MstsFloat X held in UiD or in the
            ''' first vector row.
            ''' </summary>
            Public ReadOnly Property StartX As Single
                Get
                    If IsEndNode() Then
                        Return UiD.X.value
                    ElseIf IsJunctionNode() Then
                        Return UiD.X.value
                    ElseIf IsVectorNode() Then
                        Return TrVectorNode.TrVectorSections.Vectors(0).X.value
                    End If
                    Return 0
                End Get
            End Property
            Public ReadOnly Property StartY As Single
                Get
                    If IsEndNode() Then
                        Return UiD.Y.value
                    ElseIf IsJunctionNode() Then
                        Return UiD.Y.value
                    ElseIf IsVectorNode() Then
                        Return TrVectorNode.TrVectorSections.Vectors(0).Y.value
                    End If
                    Return 0
                End Get
            End Property
            ''' <summary>
            ''' StartX, StartY and StartZ return the position that is read directly after the
            ''' TileX2/TileY2 pair. The three together locate the start within that tile.
            ''' </summary>
            Public ReadOnly Property StartZ As Single
                Get
                    If IsEndNode() Then
                        Return UiD.Z.value
                    ElseIf IsJunctionNode() Then
                        Return UiD.Z.value
                    ElseIf IsVectorNode() Then
                        Return TrVectorNode.TrVectorSections.Vectors(0).Z.value
                    End If
                    Return 0
                End Get
            End Property
            ''' <summary>
            ''' Only the Ry rotation has a Start property. Rx and Rz are read and written, but no
            ''' property exposes them here.
            ''' </summary>
            Public ReadOnly Property StartRy As Single
                Get
                    If IsEndNode() Then
                        Return UiD.Ry.value
                    ElseIf IsJunctionNode() Then
                        Return UiD.Ry.value
                    ElseIf IsVectorNode() Then
                        Return TrVectorNode.TrVectorSections.Vectors(0).Ry.value
                    End If
                    Return 0
                End Get
            End Property


            Public Sub New()
                MyBase.New("TrackNode")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return True
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                Dim NextToken As MstsToken
                ' NodeNum is a bare value that comes before any child block.
                stream.ReadUint(NodeNum)
                ' Each pass reads one child block, and the name of that block picks the field it
                ' fills. The loop ends when the node's own close is reached.
                Do Until stream.IsAtEnd(MyBase.Token)
                    NextToken = stream.PeekStart
                    ' A repeated name reads into the same field object again rather than creating
                    ' a new one. For blocks that hold lists, such as TrPins, the new entries are
                    ' appended to the ones already read.
                    Select Case NextToken.Name
                        Case "TrJunctionNode"
                            TrJunctionNode.ReadFromStream(NextToken, stream)
                        Case "TrVectorNode"
                            TrVectorNode.ReadFromStream(NextToken, stream)
                        Case "TrEndNode"
                            TrEndNode.ReadFromStream(NextToken, stream)
                        Case "UiD"
                            UiD.ReadFromStream(NextToken, stream)
                        Case "TrPins"
                            TrPins.ReadFromStream(NextToken, stream)
                        Case Else
                            ' An unknown child stops this node's read, and the rest of the node is
                            ' left to ParserUnexpectedChild. Children after it are not loaded.
                            MyBase.ParserUnexpectedChild(NextToken, stream)
                            Exit Sub
                    End Select
                    ' Skipping whitespace here lets IsAtEnd see the next token or the close of the
                    ' node.
                    stream.SkipWhiteSpace()
                Loop
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                ' NodeNum goes first so that a later read, which expects it as the leading bare
                ' value, finds it in place.
                stream.WriteUint(NodeNum)
                ' Sub-blocks are written in the fixed order vector, junction, end, UiD, TrPins,
                ' whatever order they were read in.
                If IsVectorNode Then
                    TrVectorNode.WriteToStream(stream, indent)
                End If
                ' The three kind tests are independent of one another. A node with more than one
                ' kind sub-block non-null writes each of them, in vector, junction, end order.
                If IsJunctionNode() Then
                    TrJunctionNode.WriteToStream(stream, indent)
                End If
                If IsEndNode() Then
                    TrEndNode.WriteToStream(stream, indent)
                End If
                ' UiD is written only for end and junction nodes. A vector node's position comes
                ' from its vector sections.
                If Not IsVectorNode Then
                    UiD.WriteToStream(stream, indent)
                End If
                ' TrPins is written for every node, even one whose pin list is empty.
                TrPins.WriteToStream(stream, indent)
            End Sub
        End Class

        ''' <summary>
        ''' Pin list of a node. The count of TrPin blocks is derived from two header values, as
        ''' shown in the read below.
        ''' </summary>
        Public Class MstsTrPins
            Inherits MstsParameter

            ''' <summary>
            ''' Unknown defaults to 1. A new TrPins is written as 1 and 0, and a later read takes
            ''' that as one pin, so TrPin needs exactly one entry to read back cleanly.
            ''' </summary>
            Public Unknown As New MstsUint("Unknown", 1)
            ''' <summary>
            ''' Second header value. It is stored and written as read, and it counts toward the
            ''' number of TrPin blocks only when added to Unknown.
            ''' </summary>
            Public NumPins As New MstsUint("NumPins", 0)
            ''' <summary>
            ''' Pins are kept in file order, and the writer emits them in that same order.
            ''' </summary>
            Public TrPin As New List(Of MstsTrPin)

            Public Sub New()
                MyBase.New("TrPins")
            End Sub

            Public Overrides Function HasContent() As Boolean
                ' Tests the list, not the two header values. A block that has headers but no pins
                ' reports False.
                Return TrPin.Count > 0
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                Dim NextToken As MstsToken
                Dim NextTrPin As MstsTrPin
                ' Unknown is read first and NumPins second. The writer keeps the same order, so
                ' the two values cannot be swapped without breaking reload.
                stream.ReadUint(Unknown)
                stream.ReadUint(NumPins)
                ' The pin count is Unknown plus NumPins, not NumPins alone. With Unknown 1 and
                ' NumPins 2 the loop runs i = 0 to 2 and reads three TrPin blocks. The writer
                ' emits both numbers as stored and then every entry in TrPin, so after any edit
                ' the two numbers must still add up to TrPin.Count.
                For i = 0 To CInt(Unknown.value + NumPins.value - 1)
                    ' A new MstsTrPin is made on each pass, so the list holds one separate object
                    ' per block read.
                    NextTrPin = New MstsTrPin
                    NextToken = stream.PeekStart
                    ' The peeked TrPin token is handed to the pin, which then reads its two bare
                    ' values.
                    NextTrPin.ReadFromStream(NextToken, stream)
                    TrPin.Add(NextTrPin)
                Next
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteUint(Unknown)
                stream.WriteUint(NumPins)
                For Each Pin As MstsTrPin In TrPin
                    Pin.WriteToStream(stream, indent)
                Next
            End Sub

            ''' <summary>
            ''' One pin: two unsigned values, NodeId and then VectorEnd. Read and write use the same
            ''' order.
            ''' </summary>
            Public Class MstsTrPin
                Inherits MstsParameter

                Public NodeId As New MstsUint("NodeId", 0)
                Public VectorEnd As New MstsUint("VectorEnd", 0)

                Public Sub New()
                    MyBase.New("TrPin")
                End Sub

                Public Overrides Function HasContent() As Boolean
                    Return False
                End Function

                Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                    stream.ReadUint(NodeId)
                    stream.ReadUint(VectorEnd)
                End Sub

                Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                    stream.WriteUint(NodeId)
                    stream.WriteUint(VectorEnd)
                End Sub
            End Class

        End Class

        ''' <summary>
        ''' Three bare values, read and written in the same order: unknown, shape_id, type.
        ''' </summary>
        Public Class MstsTrJunctionNode
            Inherits MstsParameter

            ''' <summary>
            ''' The three values carry no names in the file, so only their position fixes which
            ''' field gets which value.
            ''' </summary>
            Public Unknown As New MstsUint("unknown", 0)
            Public ShapeId As New MstsUint("shape_id", 0)
            Public Type As New MstsUint("type", 0)


            Public Sub New()
                MyBase.New("TrJunctionNode")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                stream.ReadUint(Unknown)
                stream.ReadUint(ShapeId)
                stream.ReadUint(Type)
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteUint(Unknown)
                stream.WriteUint(ShapeId)
                stream.WriteUint(Type)
            End Sub
        End Class

        ''' <summary>
        ''' A vector node holds its sections first, then an optional TrItemRefs block. The writer
        ''' keeps that order and writes TrItemRefs only when it is not null.
        ''' </summary>
        Public Class MstsTrVectorNode
            Inherits MstsParameter

            ''' <summary>
            ''' Always read from the node's first child token, by position and without checking the
            ''' name.
            ''' </summary>
            Public TrVectorSections As New MstsTrVectorSections
            Public TrItemRefs As New MstsTrItemRefs

            Public Sub New()
                MyBase.New("TrVectorNode")
            End Sub

            Public Overrides Function HasContent() As Boolean
                ' Returns True, as the other blocks here that hold child blocks do.
                Return True
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                Dim next_token As MstsToken
                next_token = stream.PeekStart
                TrVectorSections.ReadFromStream(next_token, stream)
                stream.SkipWhiteSpace()

                ' The peek follows SkipWhiteSpace so that it sees the next real character and not
                ' a space or line break.
                Dim char_value = stream.Peek()
                ' &H29 is the ASCII code of ')', the close of this TrVectorNode. Any other
                ' character after the sections is taken as the start of a TrItemRefs block.
                ' TrItemRefs therefore stays unread when the node ends straight after
                ' TrVectorSections.
                If char_value <> &H29 Then
                    ' The token is handed to TrItemRefs without comparing its name, so any block
                    ' in this position is read with the item-ref reader.
                    next_token = stream.PeekStart
                    TrItemRefs.ReadFromStream(next_token, stream)
                End If
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                ' The sections are written every time, even when Vectors is empty. Only TrItemRefs
                ' is guarded by an IsNull test.
                TrVectorSections.WriteToStream(stream, indent)
                If Not (TrItemRefs.IsNull) Then
                    TrItemRefs.WriteToStream(stream, indent)
                End If
            End Sub

            ''' <summary>
            ''' NumVecs followed by that many Vector rows.
            ''' </summary>
            Public Class MstsTrVectorSections
                Inherits MstsParameter

                Public NumVecs As New MstsUint("NumVecs", 0)
                ''' <summary>
                ''' Rows are kept in file order. Vectors(0) is the row that the Start properties of
                ''' MstsTrackNode read for a vector node.
                ''' </summary>
                Public Vectors As New List(Of Vector)

                Public Sub New()
                    MyBase.New("TrVectorSections")
                End Sub

                Public Overrides Function HasContent() As Boolean
                    ' Returns False. The rows are bare values written through
                    ' Vector.WriteToStream, not child blocks.
                    Return False
                End Function

                Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                    ' NumVecs is written as stored, not taken from Vectors.Count. The reader takes
                    ' exactly NumVecs rows, so the two must agree after rows are added or removed.
                    stream.WriteUint(NumVecs)
                    ' The loop covers every row in Vectors, whatever NumVecs holds.
                    For i As Integer = 0 To Vectors.Count - 1
                        ' Rows are written without an indent argument because they are values
                        ' inside TrVectorSections, not child blocks.
                        Vectors(i).WriteToStream(stream)
                    Next
                End Sub

                Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                    stream.ReadUint(NumVecs)
                    ' NumVecs fixes how many rows are read; the reader does not look for the close
                    ' of the block.
                    For n As UInteger = 0 To NumVecs.value - 1
                        ' A fresh Vector is made for each row. With NumVecs 2, rows 0 and 1 are
                        ' read in file order and Vectors ends with two entries.
                        Dim vec As New Vector
                        vec.ReadFromStream(stream)
                        Vectors.Add(vec)
                    Next
                End Sub

                ''' <summary>
                ''' One row of a vector section: sixteen bare values with no block name of their
                ''' own. ReadFromStream and WriteToStream must keep the same field order, or a saved
                ''' file will not read back.
                ''' </summary>
                Public Class Vector
                    ''' <summary>
                    ''' Plain class, not an MstsParameter. It has no token of its own and is read
                    ''' and written only through the two methods below.
                    ''' </summary>
                    Public SectionId As New MstsUint("SectionId", 0UI)
                    Public ShapeId As New MstsUint("ShapeId", 0)
                    ''' <summary>
                    ''' TileX, TileY, TileX2 and TileY2 are signed values, so negative tile numbers
                    ''' survive a round trip.
                    ''' </summary>
                    Public TileX As New MstsSint("TileX", 0)
                    Public TileY As New MstsSint("TileY", 0)
                    Public WfUiD As New MstsUint("WfUiD", 0)
                    Public StartIdx As New MstsUint("StartIdx", 0UI)
                    Public EndIdx As New MstsUint("EndIdx", 0UI)
                    Public Unknown As New MstsByte("Unknown", 0UI)
                    ''' <summary>
                    ''' TileX2 and TileY2 are the tile pair that the Start properties of
                    ''' MstsTrackNode return for a vector node. X, Y and Z are read right after
                    ''' them.
                    ''' </summary>
                    Public TileX2 As New MstsSint("TileX2", 0)
                    Public TileY2 As New MstsSint("TileY2", 0)
                    ''' <summary>
                    ''' X, Y, Z and Rx, Ry, Rz are MstsFloat values. The Ry of the first row is what
                    ''' StartRy returns.
                    ''' </summary>
                    Public X As New MstsFloat("X", 0)
                    Public Y As New MstsFloat("Y", 0)
                    Public Z As New MstsFloat("Z", 0)
                    Public Rx As New MstsFloat("Rx", 0)
                    Public Ry As New MstsFloat("Ry", 0)
                    Public Rz As New MstsFloat("Rz", 0)

                    ''' <summary>
                    ''' These fields are never read or written by ReadFromStream or WriteToStream.
                    ''' They hold state for the tool only and are lost on save and reload.
                    ''' </summary>
                    Public IsDynamic As Boolean
                    Public IsDynaTrax As Boolean
                    Public IsStraight As Boolean
                    Public IsAliased As Boolean
                    Public IsTunnel As Boolean
                    Public Radius As Single
                    Public Angle As Single
                    Public Length As Single
                    Public wfTileX As Integer
                    Public wfTileY As Integer
                    Public wfShapeName As String
                    ''' <summary>
                    ''' profileId is the only field outside the file values that starts with a
                    ''' value, an empty string, and Copy carries it over.
                    ''' </summary>
                    Public profileId As String = ""

                    ''' <summary>
                    ''' Copies the sixteen file values and profileId. IsDynamic, IsDynaTrax,
                    ''' IsStraight, IsAliased, IsTunnel, Radius, Angle, Length, wfTileX, wfTileY and
                    ''' wfShapeName keep the values they already had.
                    ''' </summary>
                    Public Sub Copy(vec As Vector)
                        ' Each value is assigned through .value. This row therefore keeps its own
                        ' MstsUint, MstsSint, MstsFloat and MstsByte objects, and only their
                        ' contents change.
                        SectionId.value = vec.SectionId.value
                        ShapeId.value = vec.ShapeId.value
                        TileX.value = vec.TileX.value
                        TileY.value = vec.TileY.value
                        WfUiD.value = vec.WfUiD.value
                        StartIdx.value = vec.StartIdx.value
                        EndIdx.value = vec.EndIdx.value
                        Unknown.value = vec.Unknown.value
                        TileX2.value = vec.TileX2.value
                        TileY2.value = vec.TileY2.value
                        X.value = vec.X.value
                        Y.value = vec.Y.value
                        Z.value = vec.Z.value
                        Rx.value = vec.Rx.value
                        Ry.value = vec.Ry.value
                        Rz.value = vec.Rz.value
                        profileId = vec.profileId
                    End Sub

                    ''' <summary>
                    ''' Reads the sixteen values in file order. The stream supplies no names, so
                    ''' position alone decides which field receives each value.
                    ''' </summary>
                    Public Sub ReadFromStream(ByVal stream As MstsStreamReader)
                        stream.ReadUint(SectionId)
                        stream.ReadUint(ShapeId)
                        stream.ReadSint(TileX)
                        stream.ReadSint(TileY)
                        stream.ReadUint(WfUiD)
                        stream.ReadUint(StartIdx)
                        stream.ReadUint(EndIdx)
                        ' Unknown is read as a single byte, unlike the unsigned values around it.
                        stream.ReadByte(Unknown)
                        stream.ReadSint(TileX2)
                        stream.ReadSint(TileY2)
                        stream.ReadFloat(X)
                        stream.ReadFloat(Y)
                        stream.ReadFloat(Z)
                        stream.ReadFloat(Rx)
                        stream.ReadFloat(Ry)
                        stream.ReadFloat(Rz)
                    End Sub

                    ''' <summary>
                    ''' Writes the sixteen values in exactly the order used by the read. profileId
                    ''' is not written, so it too is lost on reload.
                    ''' </summary>
                    Public Sub WriteToStream(ByVal stream As MstsStreamWriter)
                        stream.WriteUint(SectionId)
                        stream.WriteUint(ShapeId)
                        stream.WriteSint(TileX)
                        stream.WriteSint(TileY)
                        stream.WriteUint(WfUiD)
                        stream.WriteUint(StartIdx)
                        stream.WriteUint(EndIdx)
                        stream.WriteByte(Unknown)
                        stream.WriteSint(TileX2)
                        stream.WriteSint(TileY2)
                        stream.WriteFloat(X)
                        stream.WriteFloat(Y)
                        stream.WriteFloat(Z)
                        stream.WriteFloat(Rx)
                        stream.WriteFloat(Ry)
                        stream.WriteFloat(Rz)

                    End Sub
                End Class
            End Class

            ''' <summary>
            ''' NumItemRefs followed by that many TrItemRef blocks.
            ''' </summary>
            Public Class MstsTrItemRefs
                Inherits MstsParameter

                ''' <summary>
                ''' Header count of item refs. The read loop runs exactly this many times and does
                ''' not look for the close of the block.
                ''' </summary>
                Public NumItemRefs As New MstsUint("NumItemRefs", 0)
                Public TrItemRef As New List(Of MstsTrItemRef)

                Public Sub New()
                    MyBase.New("TrItemRefs")
                End Sub

                Public Overrides Function HasContent() As Boolean
                    ' Tests the list, not NumItemRefs.
                    Return TrItemRef.Count > 0
                End Function

                Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                    Dim NextToken As MstsToken
                    Dim NextTrItemRef As MstsTrItemRef
                    stream.ReadUint(NumItemRefs)
                    For n As UInteger = 0 To NumItemRefs.value - 1
                        ' A new MstsTrItemRef is made on each pass. With NumItemRefs 3, three
                        ' blocks are read and appended in file order.
                        NextTrItemRef = New MstsTrItemRef
                        NextToken = stream.PeekStart
                        NextTrItemRef.ReadFromStream(NextToken, stream)
                        TrItemRef.Add(NextTrItemRef)
                    Next
                End Sub

                Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                    ' NumItemRefs is written as stored, not as TrItemRef.Count. The reader takes
                    ' exactly that many TrItemRef blocks, so both must change together.
                    stream.WriteUint(NumItemRefs)
                    ' Every entry in the list is written, whatever NumItemRefs holds.
                    For Each ref As MstsTrItemRef In TrItemRef
                        ref.WriteToStream(stream, indent)
                    Next
                End Sub

                Public Class MstsTrItemRef
                    Inherits MstsParameter

                    ''' <summary>
                    ''' One unsigned value, the whole content of a TrItemRef block.
                    ''' </summary>
                    Public ItemRef As New MstsUint("ItemRef", 0)

                    Public Sub New()
                        MyBase.New("TrItemRef")
                    End Sub

                    Public Overrides Function HasContent() As Boolean
                        Return False
                    End Function

                    Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                        stream.ReadUint(ItemRef)
                    End Sub

                    Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                        stream.WriteUint(ItemRef)
                    End Sub
                End Class
            End Class
        End Class

        Public Class MstsTrEndNode
            Inherits MstsParameter

            ''' <summary>
            ''' The only content of an end node. The node's position is held in the sibling UiD
            ''' block of MstsTrackNode.
            ''' </summary>
            Public Unknown As New MstsUint("unknown", 0)

            Public Sub New()
                MyBase.New("TrEndNode")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                stream.ReadUint(Unknown)
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteUint(Unknown)
            End Sub
        End Class

        ''' <summary>
        ''' Position block of end and junction nodes. Its values are bare, with no child blocks.
        ''' </summary>
        Public Class MstsUiD
            Inherits MstsParameter

            Public TileX As New MstsSint("TileX", 0)
            Public TileY As New MstsSint("TileY", 0)
            Public WfUiD As New MstsUint("WfUiD", 0)
            Public RouteNum As New MstsUint("RouteNum", 0)
            Public TileX2 As New MstsSint("TileX2", 0)
            Public TileY2 As New MstsSint("TileY2", 0)
            Public X As New MstsFloat("X", 0)
            Public Y As New MstsFloat("Y", 0)
            Public Z As New MstsFloat("Z", 0)
            ''' <summary>
            ''' Rx, Ry and Rz are read after the position. StartRy of MstsTrackNode returns Ry for
            ''' end and junction nodes.
            ''' </summary>
            Public Rx As New MstsFloat("Rx", 0)
            Public Ry As New MstsFloat("Ry", 0)
            Public Rz As New MstsFloat("Rz", 0)

            Public Sub New()
                MyBase.New("UiD")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                ' Twelve values in a fixed order: a tile pair, WfUiD, RouteNum, a second tile
                ' pair, then position and rotation. The writer repeats the same order.
                stream.ReadSint(TileX)
                stream.ReadSint(TileY)
                stream.ReadUint(WfUiD)
                stream.ReadUint(RouteNum)
                stream.ReadSint(TileX2)
                stream.ReadSint(TileY2)
                stream.ReadFloat(X)
                stream.ReadFloat(Y)
                stream.ReadFloat(Z)
                stream.ReadFloat(Rx)
                stream.ReadFloat(Ry)
                stream.ReadFloat(Rz)
            End Sub

            ''' <summary>
            ''' Writes the same twelve values as the read, in the same order, so a saved UiD reads
            ''' back field for field.
            ''' </summary>
            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteSint(TileX)
                stream.WriteSint(TileY)
                stream.WriteUint(WfUiD)
                stream.WriteUint(RouteNum)
                stream.WriteSint(TileX2)
                stream.WriteSint(TileY2)
                stream.WriteFloat(X)
                stream.WriteFloat(Y)
                stream.WriteFloat(Z)
                stream.WriteFloat(Rx)
                stream.WriteFloat(Ry)
                stream.WriteFloat(Rz)
            End Sub
        End Class
    End Class

    Public Class MstsTrItemTable
        Inherits MstsParameter

        Public NumItems As New MstsUint("NumItems", 0)
        ''' <summary>
        ''' The list mixes several item classes under MstsParameter. Callers must test the runtime
        ''' type to reach item-specific fields.
        ''' </summary>
        Public TrItems As New List(Of MstsParameter)

        Public Sub New()
            MyBase.New("TrItemTable")
        End Sub

        Public Overrides Function HasContent() As Boolean
            ' Tests the list, not NumItems. A table whose read stopped before its first item
            ' reports False.
            Return TrItems.Count > 0
        End Function

        Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
            Dim NextToken As MstsToken
            stream.ReadUint(NumItems)
            ' Unlike TrackNodes, this loop runs to the close of TrItemTable and does not use
            ' NumItems to bound it. NumItems is kept only so it can be written back.
            Do Until stream.IsAtEnd(MyBase.Token)
                NextToken = stream.PeekStart
                ' Items are dispatched on their token name and kept in TrItems in file order,
                ' which is also the order they are written in. Each case string must match the
                ' file's spelling exactly, including "HazzardItem".
                Select Case NextToken.Name
                    Case "CrossoverItem"
                        ' Each case makes a new object of the item class for that token, lets it
                        ' read its own block, and then appends it.
                        Dim Crossover As New MstsCrossoverItem
                        Crossover.ReadFromStream(NextToken, stream)
                        TrItems.Add(Crossover)
                    Case "PlatformItem"
                        Dim Platform As New MstsPlatformItem
                        Platform.ReadFromStream(NextToken, stream)
                        TrItems.Add(Platform)
                    Case "SidingItem"
                        Dim Siding As New MstsSidingItem
                        Siding.ReadFromStream(NextToken, stream)
                        TrItems.Add(Siding)
                    Case "SignalItem"
                        Dim Signal As New MstsSignalItem
                        Signal.ReadFromStream(NextToken, stream)
                        TrItems.Add(Signal)
                    Case "SpeedPostItem"
                        Dim Speedpost As New MstsSpeedpostItem
                        Speedpost.ReadFromStream(NextToken, stream)
                        TrItems.Add(Speedpost)
                    Case "LevelCrItem"
                        Dim LevelCr As New MstsLevelCrItem
                        LevelCr.ReadFromStream(NextToken, stream)
                        TrItems.Add(LevelCr)
                    Case "PickupItem"
                        Dim Pickup As New MstsPickupItem
                        Pickup.ReadFromStream(NextToken, stream)
                        TrItems.Add(Pickup)
                    Case "HazzardItem"
                        Dim Hazzard As New MstsHazzardItem
                        Hazzard.ReadFromStream(NextToken, stream)
                        TrItems.Add(Hazzard)
                    Case "SoundRegionItem"
                        Dim SoundRegion As New MstsSoundRegionItem
                        SoundRegion.ReadFromStream(NextToken, stream)
                        TrItems.Add(SoundRegion)
                    Case "EmptyItem"
                        Dim Empty As New MstsEmptyItem
                        Empty.ReadFromStream(NextToken, stream)
                        TrItems.Add(Empty)
                    Case Else
                        ' An unknown item type ends the table read, and items after it are not
                        ' loaded.
                        MyBase.ParserUnexpectedChild(NextToken, stream)
                        Exit Sub
                End Select
                ' Skipping whitespace after each item lets IsAtEnd see the close of the table
                ' instead of a line break.
                stream.SkipWhiteSpace()
            Loop
        End Sub

        Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
            ' NumItems is written as stored. Adding or removing entries in TrItems needs it
            ' updated too, to keep the header matching the list.
            stream.WriteUint(NumItems)
            For Each Item As MstsParameter In TrItems
                ' Each entry writes itself through its own override, so the output keeps the order
                ' of TrItems.
                Item.WriteToStream(stream, indent)
            Next
        End Sub

        Public Class MstsEmptyItem
            Inherits MstsParameter

            ''' <summary>
            ''' The only part of an empty item. It is read from the first child token by position.
            ''' </summary>
            Public TrItemId As New MstsTrItemId

            Public Sub New()
                MyBase.New("EmptyItem")
            End Sub

            Public Overrides Function HasContent() As Boolean
                ' Returns True, as every item class in this table does.
                Return True
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                Dim NextToken As MstsToken
                ' The first child is read as TrItemId without checking its token name. An empty
                ' item holds nothing else.
                NextToken = stream.PeekStart
                TrItemId.ReadFromStream(NextToken, stream)
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                TrItemId.WriteToStream(stream, indent)
            End Sub
        End Class

        Public Class MstsCrossoverItem
            Inherits MstsParameter

            Public TrItemId As New MstsTrItemId
            Public TrItemSData As New MstsTrItemSData
            Public TrItemRData As New MstsTrItemRData
            ''' <summary>
            ''' The crossover-specific part, written last after the id and the two position blocks.
            ''' </summary>
            Public CrossoverTrItemData As New MstsCrossoverTrItemData

            Public Sub New()
                MyBase.New("CrossoverItem")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return True
            End Function

            ''' <summary>
            ''' The parts may come in any order; an unknown one ends the item's read.
            ''' </summary>
            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                Dim NextToken As MstsToken
                ' Reads until the item's close. A part seen twice is read again into the same
                ' field object.
                Do Until stream.IsAtEnd(MyBase.Token)
                    NextToken = stream.PeekStart
                    Select Case NextToken.Name
                        Case "TrItemId"
                            TrItemId.ReadFromStream(NextToken, stream)
                        Case "TrItemSData"
                            TrItemSData.ReadFromStream(NextToken, stream)
                        Case "TrItemRData"
                            TrItemRData.ReadFromStream(NextToken, stream)
                        Case "CrossoverTrItemData"
                            CrossoverTrItemData.ReadFromStream(NextToken, stream)
                        Case Else
                            MyBase.ParserUnexpectedChild(NextToken, stream)
                            Exit Sub
                    End Select
                    stream.SkipWhiteSpace()
                Loop
            End Sub

            ''' <summary>
            ''' All four parts are written every time, in this fixed order, whether or not the file
            ''' had them.
            ''' </summary>
            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                TrItemId.WriteToStream(stream, indent)
                TrItemSData.WriteToStream(stream, indent)
                TrItemRData.WriteToStream(stream, indent)
                CrossoverTrItemData.WriteToStream(stream, indent)
            End Sub
        End Class

        Public Class MstsPlatformItem
            Inherits MstsParameter

            Public TrItemId As New MstsTrItemId
            Public TrItemSData As New MstsTrItemSData
            Public TrItemRData As New MstsTrItemRData
            Public PlatformTrItemData As New MstsPlatformTrItemData
            ''' <summary>
            ''' The PlatformName block holds an inner MstsString that is also named PlatformName.
            ''' </summary>
            Public PlatformName As New MstsPlatformName
            Public Station As New MstsStation
            Public PlatformMinWaitingTime As New MstsPlatformMinWaitingTime
            Public PlatformNumPassengersWaiting As New MstsPlatformNumPassengersWaiting

            Public Sub New()
                MyBase.New("PlatformItem")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return True
            End Function

            ''' <summary>
            ''' Each token name selects one of the eight part fields. The loop stops at the close of
            ''' the item or at the first unknown part.
            ''' </summary>
            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                Dim NextToken As MstsToken
                Do Until stream.IsAtEnd(MyBase.Token)
                    NextToken = stream.PeekStart
                    Select Case NextToken.Name
                        Case "TrItemId"
                            TrItemId.ReadFromStream(NextToken, stream)
                        Case "TrItemSData"
                            TrItemSData.ReadFromStream(NextToken, stream)
                        Case "TrItemRData"
                            TrItemRData.ReadFromStream(NextToken, stream)
                        Case "PlatformTrItemData"
                            PlatformTrItemData.ReadFromStream(NextToken, stream)
                        Case "PlatformName"
                            PlatformName.ReadFromStream(NextToken, stream)
                        Case "Station"
                            Station.ReadFromStream(NextToken, stream)
                        Case "PlatformMinWaitingTime"
                            PlatformMinWaitingTime.ReadFromStream(NextToken, stream)
                        Case "PlatformNumPassengersWaiting"
                            PlatformNumPassengersWaiting.ReadFromStream(NextToken, stream)
                        Case Else
                            MyBase.ParserUnexpectedChild(NextToken, stream)
                            Exit Sub
                    End Select
                    stream.SkipWhiteSpace()
                Loop
            End Sub

            ''' <summary>
            ''' All eight parts are written every time, in this fixed order, even if the file lacked
            ''' some of them.
            ''' </summary>
            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                TrItemId.WriteToStream(stream, indent)
                TrItemSData.WriteToStream(stream, indent)
                TrItemRData.WriteToStream(stream, indent)
                PlatformTrItemData.WriteToStream(stream, indent)
                PlatformName.WriteToStream(stream, indent)
                Station.WriteToStream(stream, indent)
                PlatformMinWaitingTime.WriteToStream(stream, indent)
                PlatformNumPassengersWaiting.WriteToStream(stream, indent)
            End Sub
        End Class

        Public Class MstsSidingItem
            Inherits MstsParameter

            Public TrItemId As New MstsTrItemId
            Public TrItemSData As New MstsTrItemSData
            Public TrItemRData As New MstsTrItemRData
            Public SidingTrItemData As New MstsSidingTrItemData
            Public SidingName As New MstsSidingName

            Public Sub New()
                MyBase.New("SidingItem")
            End Sub

            ''' <summary>
            ''' Works like the other item loops: the part's token name picks the field, and the loop
            ''' ends at the item's close or at an unknown part.
            ''' </summary>
            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                Dim NextToken As MstsToken
                Do Until stream.IsAtEnd(MyBase.Token)
                    NextToken = stream.PeekStart
                    Select Case NextToken.Name
                        Case "TrItemId"
                            TrItemId.ReadFromStream(NextToken, stream)
                        Case "TrItemSData"
                            TrItemSData.ReadFromStream(NextToken, stream)
                        Case "TrItemRData"
                            TrItemRData.ReadFromStream(NextToken, stream)
                        Case "SidingTrItemData"
                            SidingTrItemData.ReadFromStream(NextToken, stream)
                        Case "SidingName"
                            SidingName.ReadFromStream(NextToken, stream)
                        Case Else
                            MyBase.ParserUnexpectedChild(NextToken, stream)
                            Exit Sub
                    End Select
                    stream.SkipWhiteSpace()
                Loop
            End Sub

            ''' <summary>
            ''' Returns True, as every item class in this table does.
            ''' </summary>
            Public Overrides Function HasContent() As Boolean
                Return True
            End Function

            ''' <summary>
            ''' All five parts are written every time, in this fixed order, whether or not the file
            ''' had them.
            ''' </summary>
            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                TrItemId.WriteToStream(stream, indent)
                TrItemSData.WriteToStream(stream, indent)
                TrItemRData.WriteToStream(stream, indent)
                SidingTrItemData.WriteToStream(stream, indent)
                SidingName.WriteToStream(stream, indent)
            End Sub
        End Class

        Public Class MstsSignalItem
            Inherits MstsParameter

            Public TrItemId As New MstsTrItemId
            Public TrItemSData As New MstsTrItemSData
            Public TrItemRData As New MstsTrItemRData
            Public TrSignalType As New MstsTrSignalType
            ''' <summary>
            ''' Filled only when the read loop meets a TrSignalDirs block. The writer tests its
            ''' IsNull before emitting it.
            ''' </summary>
            Public TrSignalDirs As New MstsTrSignalDirs

            Public Sub New()
                MyBase.New("SignalItem")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return True
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                Dim NextToken As MstsToken
                Do Until stream.IsAtEnd(MyBase.Token)
                    NextToken = stream.PeekStart
                    Select Case NextToken.Name
                        Case "TrItemId"
                            TrItemId.ReadFromStream(NextToken, stream)
                        Case "TrItemSData"
                            TrItemSData.ReadFromStream(NextToken, stream)
                        Case "TrItemRData"
                            TrItemRData.ReadFromStream(NextToken, stream)
                        Case "TrSignalType"
                            TrSignalType.ReadFromStream(NextToken, stream)
                        Case "TrSignalDirs"
                            TrSignalDirs.ReadFromStream(NextToken, stream)
                        Case Else
                            MyBase.ParserUnexpectedChild(NextToken, stream)
                            Exit Sub
                    End Select
                    stream.SkipWhiteSpace()
                Loop
            End Sub

            ''' <summary>
            ''' The id, the two position blocks and TrSignalType are always written, in this order.
            ''' </summary>
            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                TrItemId.WriteToStream(stream, indent)
                TrItemSData.WriteToStream(stream, indent)
                TrItemRData.WriteToStream(stream, indent)
                TrSignalType.WriteToStream(stream, indent)
                ' TrSignalDirs is the only optional part of a signal item. It is written only when
                ' it is not null.
                If Not TrSignalDirs.IsNull Then
                    TrSignalDirs.WriteToStream(stream, indent)
                End If
            End Sub
        End Class

        ''' <summary>
        ''' A speed post carries TrItemPData as well as TrItemRData. The writer puts PData between
        ''' SData and RData.
        ''' </summary>
        Public Class MstsSpeedpostItem
            Inherits MstsParameter

            Public TrItemId As New MstsTrItemId
            Public TrItemSData As New MstsTrItemSData
            Public TrItemPData As New MstsTrItemPData
            Public TrItemRData As New MstsTrItemRData
            ''' <summary>
            ''' The speed-post-specific part, written last.
            ''' </summary>
            Public SpeedpostTrItemData As New MstsSpeedpostTrItemData

            Public Sub New()
                MyBase.New("SpeedPostItem")
            End Sub


            Public Overrides Function HasContent() As Boolean
                Return True
            End Function

            ''' <summary>
            ''' The read accepts TrItemPData and TrItemRData in either order. The writer always
            ''' emits PData before RData.
            ''' </summary>
            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                Dim NextToken As MstsToken
                Do Until stream.IsAtEnd(MyBase.Token)
                    NextToken = stream.PeekStart
                    Select Case NextToken.Name
                        Case "TrItemId"
                            TrItemId.ReadFromStream(NextToken, stream)
                        Case "TrItemSData"
                            TrItemSData.ReadFromStream(NextToken, stream)
                        Case "TrItemPData"
                            TrItemPData.ReadFromStream(NextToken, stream)
                        Case "TrItemRData"
                            TrItemRData.ReadFromStream(NextToken, stream)
                        Case "SpeedpostTrItemData"
                            SpeedpostTrItemData.ReadFromStream(NextToken, stream)
                        Case Else
                            MyBase.ParserUnexpectedChild(NextToken, stream)
                            Exit Sub
                    End Select
                    stream.SkipWhiteSpace()
                Loop
            End Sub

            ''' <summary>
            ''' All five parts are written every time, in this fixed order.
            ''' </summary>
            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                TrItemId.WriteToStream(stream, indent)
                TrItemSData.WriteToStream(stream, indent)
                TrItemPData.WriteToStream(stream, indent)
                TrItemRData.WriteToStream(stream, indent)
                SpeedpostTrItemData.WriteToStream(stream, indent)
            End Sub
        End Class

        Public Class MstsLevelCrItem
            Inherits MstsParameter

            ''' <summary>
            ''' Has the same four parts as HazzardItem, read and written in the same order.
            ''' </summary>
            Public TrItemId As New MstsTrItemId
            Public TrItemSData As New MstsTrItemSData
            Public TrItemPData As New MstsTrItemPData
            Public TrItemRData As New MstsTrItemRData

            Public Sub New()
                MyBase.New("LevelCrItem")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return True
            End Function


            ''' <summary>
            ''' The loop ends at the item's close or at the first part whose name is not one of the
            ''' four.
            ''' </summary>
            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                Dim NextToken As MstsToken
                Do Until stream.IsAtEnd(MyBase.Token)
                    NextToken = stream.PeekStart
                    Select Case NextToken.Name
                        Case "TrItemId"
                            TrItemId.ReadFromStream(NextToken, stream)
                        Case "TrItemSData"
                            TrItemSData.ReadFromStream(NextToken, stream)
                        Case "TrItemPData"
                            TrItemPData.ReadFromStream(NextToken, stream)
                        Case "TrItemRData"
                            TrItemRData.ReadFromStream(NextToken, stream)
                        Case Else
                            MyBase.ParserUnexpectedChild(NextToken, stream)
                            Exit Sub
                    End Select
                    stream.SkipWhiteSpace()
                Loop
            End Sub

            ''' <summary>
            ''' All four parts are written every time, in this fixed order.
            ''' </summary>
            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                TrItemId.WriteToStream(stream, indent)
                TrItemSData.WriteToStream(stream, indent)
                TrItemPData.WriteToStream(stream, indent)
                TrItemRData.WriteToStream(stream, indent)
            End Sub
        End Class

        Public Class MstsPickupItem
            Inherits MstsParameter

            Public TrItemId As New MstsTrItemId
            Public TrItemSData As New MstsTrItemSData
            Public TrItemPData As New MstsTrItemPData
            Public TrItemRData As New MstsTrItemRData
            ''' <summary>
            ''' The pickup-specific part, written last after the shared id and position blocks.
            ''' </summary>
            Public PickupTrItemData As New MstsPickupTrItemData

            Public Sub New()
                MyBase.New("PickupItem")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return True
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                Dim NextToken As MstsToken
                Do Until stream.IsAtEnd(MyBase.Token)
                    NextToken = stream.PeekStart
                    Select Case NextToken.Name
                        Case "TrItemId"
                            TrItemId.ReadFromStream(NextToken, stream)
                        Case "TrItemSData"
                            TrItemSData.ReadFromStream(NextToken, stream)
                        Case "TrItemPData"
                            TrItemPData.ReadFromStream(NextToken, stream)
                        Case "TrItemRData"
                            TrItemRData.ReadFromStream(NextToken, stream)
                        Case "PickupTrItemData"
                            PickupTrItemData.ReadFromStream(NextToken, stream)
                        Case Else
                            MyBase.ParserUnexpectedChild(NextToken, stream)
                            Exit Sub
                    End Select
                    stream.SkipWhiteSpace()
                Loop
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                TrItemId.WriteToStream(stream, indent)
                TrItemSData.WriteToStream(stream, indent)
                TrItemPData.WriteToStream(stream, indent)
                TrItemRData.WriteToStream(stream, indent)
                PickupTrItemData.WriteToStream(stream, indent)
            End Sub
        End Class

        ''' <summary>
        ''' Dispatched under the token name HazzardItem, with the same spelling as in the table's
        ''' case list.
        ''' </summary>
        Public Class MstsHazzardItem
            Inherits MstsParameter

            Public TrItemId As New MstsTrItemId
            Public TrItemSData As New MstsTrItemSData
            Public TrItemPData As New MstsTrItemPData
            Public TrItemRData As New MstsTrItemRData

            Public Sub New()
                MyBase.New("HazzardItem")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return True
            End Function


            ''' <summary>
            ''' The loop ends at the item's close or at the first part whose name is not one of the
            ''' four.
            ''' </summary>
            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                Dim NextToken As MstsToken
                Do Until stream.IsAtEnd(MyBase.Token)
                    NextToken = stream.PeekStart
                    Select Case NextToken.Name
                        Case "TrItemId"
                            TrItemId.ReadFromStream(NextToken, stream)
                        Case "TrItemSData"
                            TrItemSData.ReadFromStream(NextToken, stream)
                        Case "TrItemPData"
                            TrItemPData.ReadFromStream(NextToken, stream)
                        Case "TrItemRData"
                            TrItemRData.ReadFromStream(NextToken, stream)
                        Case Else
                            MyBase.ParserUnexpectedChild(NextToken, stream)
                            Exit Sub
                    End Select
                    stream.SkipWhiteSpace()
                Loop
            End Sub

            ''' <summary>
            ''' All four parts are written every time, in this fixed order.
            ''' </summary>
            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                TrItemId.WriteToStream(stream, indent)
                TrItemSData.WriteToStream(stream, indent)
                TrItemPData.WriteToStream(stream, indent)
                TrItemRData.WriteToStream(stream, indent)
            End Sub
        End Class

        Public Class MstsSoundRegionItem
            Inherits MstsParameter

            Public TrItemId As New MstsTrItemId
            Public TrItemSData As New MstsTrItemSData
            Public TrItemPData As New MstsTrItemPData
            Public TrItemRData As New MstsTrItemRData
            ''' <summary>
            ''' The sound-region part, written last after the id and the three data blocks.
            ''' </summary>
            Public TrItemSRData As New MstsTrItemSRData

            Public Sub New()
                MyBase.New("SoundRegionItem")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return True
            End Function

            ''' <summary>
            ''' Each token name picks one of the five part fields. An unknown name hands the rest of
            ''' the item to ParserUnexpectedChild.
            ''' </summary>
            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                Dim NextToken As MstsToken
                Do Until stream.IsAtEnd(MyBase.Token)
                    NextToken = stream.PeekStart
                    Select Case NextToken.Name
                        Case "TrItemId"
                            TrItemId.ReadFromStream(NextToken, stream)
                        Case "TrItemSData"
                            TrItemSData.ReadFromStream(NextToken, stream)
                        Case "TrItemPData"
                            TrItemPData.ReadFromStream(NextToken, stream)
                        Case "TrItemRData"
                            TrItemRData.ReadFromStream(NextToken, stream)
                        Case "TrItemSRData"
                            TrItemSRData.ReadFromStream(NextToken, stream)
                        Case Else
                            MyBase.ParserUnexpectedChild(NextToken, stream)
                            Exit Sub
                    End Select
                    stream.SkipWhiteSpace()
                Loop
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                TrItemId.WriteToStream(stream, indent)
                TrItemSData.WriteToStream(stream, indent)
                TrItemPData.WriteToStream(stream, indent)
                TrItemRData.WriteToStream(stream, indent)
                TrItemSRData.WriteToStream(stream, indent)
            End Sub
        End Class

        Public Class MstsTrItemId
            Inherits MstsParameter

            ''' <summary>
            ''' Unsigned id, the only value in a TrItemId block.
            ''' </summary>
            Public ItemId As New MstsUint("ItemId", 0)

            Public Sub New()
                MyBase.New("TrItemId")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                stream.ReadUint(ItemId)
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteUint(ItemId)
            End Sub
        End Class

        Public Class MstsTrItemSData
            Inherits MstsParameter

            ''' <summary>
            ''' Read first, before Flags, and written in the same order.
            ''' </summary>
            Public Distance As New MstsFloat("Distance", 0)
            ''' <summary>
            ''' Flags defaults to 2 for a newly made TrItemSData, not 0.
            ''' </summary>
            Public Flags As New MstsDword("Flags", 2)

            Public Sub New()
                MyBase.New("TrItemSData")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function


            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                stream.ReadFloat(Distance)
                ' Flags is read and written with the dword methods, not the unsigned-int methods
                ' used for most values here.
                stream.ReadDword(Flags)
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteFloat(Distance)
                stream.WriteDword(Flags)
            End Sub
        End Class

        Public Class MstsTrItemPData
            Inherits MstsParameter

            ''' <summary>
            ''' X and Z are the only coordinates in this block. There is no Y field.
            ''' </summary>
            Public X As New MstsFloat("X", 0)
            Public Z As New MstsFloat("Z", 0)
            Public TileX As New MstsSint("TileX", 0)
            Public TileY As New MstsSint("TileY", 0)

            Public Sub New()
                MyBase.New("TrItemPData")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                ' Only X and Z are stored, with no Y, in the order X, Z, TileX, TileY.
                stream.ReadFloat(X)
                stream.ReadFloat(Z)
                stream.ReadSint(TileX)
                stream.ReadSint(TileY)
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteFloat(X)
                stream.WriteFloat(Z)
                stream.WriteSint(TileX)
                stream.WriteSint(TileY)
            End Sub
        End Class

        Public Class MstsTrItemRData
            Inherits MstsParameter

            ''' <summary>
            ''' X, Y and Z come before the tile pair, in both read and write.
            ''' </summary>
            Public X As New MstsFloat("X", 0)
            Public Y As New MstsFloat("Y", 0)
            Public Z As New MstsFloat("Z", 0)
            Public TileX As New MstsSint("TileX", 0)
            Public TileY As New MstsSint("TileY", 0)

            Public Sub New()
                MyBase.New("TrItemRData")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                ' Here the position comes before the tiles, the reverse of UiD, where the tiles
                ' come first.
                stream.ReadFloat(X)
                stream.ReadFloat(Y)
                stream.ReadFloat(Z)
                stream.ReadSint(TileX)
                stream.ReadSint(TileY)
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteFloat(X)
                stream.WriteFloat(Y)
                stream.WriteFloat(Z)
                stream.WriteSint(TileX)
                stream.WriteSint(TileY)
            End Sub
        End Class

        Public Class MstsPlatformTrItemData
            Inherits MstsParameter

            ''' <summary>
            ''' Flags defaults to 0 here, unlike the 2 used by TrItemSData.
            ''' </summary>
            Public Flags As New MstsDword("Flags", 0)
            Public OppItem As New MstsUint("OppItem", 0)

            Public Sub New()
                MyBase.New("PlatformTrItemData")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                ' Flags comes before OppItem, in both read and write.
                stream.ReadDword(Flags)
                stream.ReadUint(OppItem)
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteDword(Flags)
                stream.WriteUint(OppItem)
            End Sub
        End Class

        Public Class MstsCrossoverTrItemData
            Inherits MstsParameter

            ''' <summary>
            ''' Two unsigned values with no other content.
            ''' </summary>
            Public OppItem As New MstsUint("OppItem", 0)
            Public ShapeId As New MstsUint("ShapeId", 0)

            Public Sub New()
                MyBase.New("CrossoverTrItemData")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                ' OppItem comes before ShapeId, in both read and write.
                stream.ReadUint(OppItem)
                stream.ReadUint(ShapeId)
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteUint(OppItem)
                stream.WriteUint(ShapeId)
            End Sub
        End Class

        Public Class MstsPlatformName
            Inherits MstsParameter

            Public PlatformName As New MstsString("PlatformName", "")

            Public Sub New()
                MyBase.New("PlatformName")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                ' One string value, read and written with the string methods.
                stream.ReadString(PlatformName)
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteString(PlatformName)
            End Sub
        End Class

        Public Class MstsStation
            Inherits MstsParameter

            Public StationName As New MstsString("StationName", "")

            Public Sub New()
                MyBase.New("Station")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                ' One string value, read and written with the string methods.
                stream.ReadString(StationName)
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteString(StationName)
            End Sub
        End Class

        Public Class MstsPlatformMinWaitingTime
            Inherits MstsParameter

            Public Time As New MstsUint("Time", 0)

            Public Sub New()
                MyBase.New("PlatformMinWaitingTime")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                ' One unsigned value, the whole content of the block.
                stream.ReadUint(Time)
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteUint(Time)
            End Sub
        End Class

        Public Class MstsPlatformNumPassengersWaiting
            Inherits MstsParameter

            Public Num As New MstsUint("Num", 0)

            Public Sub New()
                MyBase.New("PlatformNumPassengersWaiting")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                ' One unsigned value, the whole content of the block.
                stream.ReadUint(Num)
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteUint(Num)
            End Sub
        End Class

        Public Class MstsSidingTrItemData
            Inherits MstsParameter

            Public Flags As New MstsDword("Flags", 0)
            Public OppItem As New MstsUint("OppItem", 0)

            Public Sub New()
                MyBase.New("SidingTrItemData")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                ' Same layout as PlatformTrItemData: a dword Flags, then an unsigned OppItem, in
                ' both read and write.
                stream.ReadDword(Flags)
                stream.ReadUint(OppItem)
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteDword(Flags)
                stream.WriteUint(OppItem)
            End Sub
        End Class

        Public Class MstsSidingName
            Inherits MstsParameter

            Public SidingName As New MstsString("SidingName", "")

            Public Sub New()
                MyBase.New("SidingName")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                ' One string value, read and written with the string methods.
                stream.ReadString(SidingName)
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteString(SidingName)
            End Sub
        End Class

        Public Class MstsTrSignalType
            Inherits MstsParameter

            ''' <summary>
            ''' Flags is a dword, Direction an unsigned value, Rotation a float and SigType a
            ''' string.
            ''' </summary>
            Public Flags As New MstsDword("Flags", 0)
            Public Direction As New MstsUint("Direction", 0)
            Public Rotation As New MstsFloat("Rotation", 0)
            Public SigType As New MstsString("SigType", "")

            Public Sub New()
                MyBase.New("TrSignalType")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                ' Four values in a fixed order, with the string SigType last.
                stream.ReadDword(Flags)
                stream.ReadUint(Direction)
                stream.ReadFloat(Rotation)
                stream.ReadString(SigType)
            End Sub

            ''' <summary>
            ''' Writes the four values in the same order as the read.
            ''' </summary>
            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteDword(Flags)
                stream.WriteUint(Direction)
                stream.WriteFloat(Rotation)
                stream.WriteString(SigType)
            End Sub
        End Class

        Public Class MstsTrSignalDirs
            Inherits MstsParameter

            Public NumDirs As New MstsUint("Direction", 0)
            ''' <summary>
            ''' Entries are kept in file order and written back in that order.
            ''' </summary>
            Public TrSignalDir As New List(Of MstsTrSignalDir)

            Public Sub New()
                MyBase.New("TrSignalDirs")
            End Sub

            Public Overrides Function HasContent() As Boolean
                ' Tests the list, not NumDirs.
                Return TrSignalDir.Count > 0
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                ' NumDirs is read, but unlike TrackNodes this loop runs to the close of
                ' TrSignalDirs. NumDirs is kept only so that it can be written back.
                stream.ReadUint(NumDirs)
                Do Until stream.IsAtEnd(MyBase.Token)
                    Dim nextToken As MstsToken = stream.PeekStart
                    Select Case nextToken.Name
                        ' Only TrSignalDir children are accepted. Any other name ends the read
                        ' through ParserUnexpectedChild.
                        Case "TrSignalDir"
                            Dim NextTrSignalDir As New MstsTrSignalDir
                            NextTrSignalDir.ReadFromStream(nextToken, stream)
                            TrSignalDir.Add(NextTrSignalDir)
                        Case Else
                            MyBase.ParserUnexpectedChild(nextToken, stream)
                            Exit Sub
                    End Select
                    stream.SkipWhiteSpace()
                Loop
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                ' NumDirs is written as stored. When entries are added or removed, it has to be
                ' kept equal to the length of TrSignalDir.
                stream.WriteUint(NumDirs)
                For Each SignalDir As MstsTrSignalDir In TrSignalDir
                    SignalDir.WriteToStream(stream, indent)
                Next
            End Sub
        End Class

        Public Class MstsTrSignalDir
            Inherits MstsParameter

            ''' <summary>
            ''' Four unsigned values in a fixed order: Flags, N1, N2, N3.
            ''' </summary>
            Public Flags As New MstsUint("Flags", 0)
            Public N1 As New MstsUint("N1", 0)
            Public N2 As New MstsUint("N2", 0)
            Public N3 As New MstsUint("N3", 0)

            Public Sub New()
                MyBase.New("TrSignalDir")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                stream.ReadUint(Flags)
                stream.ReadUint(N1)
                stream.ReadUint(N2)
                stream.ReadUint(N3)
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteUint(Flags)
                stream.WriteUint(N1)
                stream.WriteUint(N2)
                stream.WriteUint(N3)
            End Sub
        End Class

        Public Class MstsSpeedpostTrItemData
            Inherits MstsParameter

            ''' <summary>
            ''' Type is always present. The three floats are optional and are filled in order.
            ''' </summary>
            Public Type As New MstsUint("Type", 0)
            Public Float1 As New MstsFloat("Float1", 0)
            Public Float2 As New MstsFloat("Float2", 0)
            Public Float3 As New MstsFloat("Float3", 0)


            Public Sub New()
                MyBase.New("SpeedpostTrItemData")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                stream.ReadUint(Type)
                ' Each float is read only when IsFloat reports one next. So 0 to 3 floats may
                ' follow Type, and they fill Float1, Float2 and Float3 in that order.
                If stream.IsFloat Then
                    stream.ReadFloat(Float1)
                End If
                If stream.IsFloat Then
                    stream.ReadFloat(Float2)
                End If
                If stream.IsFloat Then
                    stream.ReadFloat(Float3)
                End If
            End Sub

            ''' <summary>
            ''' If Float2 is null but Float3 is set, only Type and Float3 are written, and a later
            ''' read puts that value into Float1.
            ''' </summary>
            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteUint(Type)
                ' A float is written only when it is not null; the cast reaches IsNull as declared
                ' on MstsValue.
                If Not DirectCast(Float1, MstsValue).IsNull Then
                    stream.WriteFloat(Float1)
                End If
                If Not DirectCast(Float2, MstsValue).IsNull Then
                    stream.WriteFloat(Float2)
                End If
                If Not DirectCast(Float3, MstsValue).IsNull Then
                    stream.WriteFloat(Float3)
                End If
            End Sub
        End Class

        Public Class MstsPickupTrItemData
            Inherits MstsParameter

            ''' <summary>
            ''' Capacity is a float and Flags a dword.
            ''' </summary>
            Public Capacity As New MstsFloat("Capacity", 0)
            Public Flags As New MstsDword("Flags", 0)

            Public Sub New()
                MyBase.New("PickupTrItemData")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function

            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                ' Capacity comes before Flags, in both read and write.
                stream.ReadFloat(Capacity)
                stream.ReadDword(Flags)
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteFloat(Capacity)
                stream.WriteDword(Flags)
            End Sub
        End Class

        Public Class MstsTrItemSRData
            Inherits MstsParameter

            Public Unknown As New MstsUint("Unknown", 0)
            ' SoundRegion Id (Index to "SoundRegions (...)" in *.s file, read from sfile during consist loading) 
            Public TrackType As New MstsUint("TrackType", 0)
            ' Index indicating track type (Note: in MSTS tracktypes.dat linked to sound files in the sound region) 
            Public Rotation As New MstsFloat("Rotation", 0)
            ' Rotation in radians

            Public Sub New()
                ' The token name passed here is the one this block is read and written under.
                MyBase.New("TrItemSRData")
            End Sub

            Public Overrides Function HasContent() As Boolean
                Return False
            End Function

            ''' <summary>
            ''' Reads two unsigned values and then one float, in the same order as the writer.
            ''' </summary>
            Public Overrides Sub readcontentfromstream(ByVal stream As MstsStreamReader)
                stream.ReadUint(Unknown)
                stream.ReadUint(TrackType)
                stream.ReadFloat(Rotation)
            End Sub

            Public Overrides Sub WriteContentToStream(ByVal stream As MstsStreamWriter, ByVal indent As Byte)
                stream.WriteUint(Unknown)
                stream.WriteUint(TrackType)
                stream.WriteFloat(Rotation)
            End Sub
        End Class
    End Class
End Class
