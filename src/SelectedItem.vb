' Holds records of selected items, each placed by tile coordinates and an id, and a list wrapper
' that adds, finds and removes them. SelectedItem is read-only after construction and keeps its id
' unsigned while accepting and exposing it as a signed Integer through byte reinterpretation.
' SelectedItems identifies an entry by the triple of TileX, TileY and UiD, and Delete relies on
' ContainsItem before scanning.
Option Explicit On

''' <summary>
''' One selected item: tile and local coordinates, shape id and name, three flags and a profile id;
''' only the constructors assign the fields.
''' </summary>
Public Class SelectedItem
#Region "Fields"
    Private fTileX As Integer
    Private fTileY As Integer
    ''' <summary>
    ''' Stored unsigned, but read back as signed through the UiD property.
    ''' </summary>
    Private fUiD As UInteger
    Private fShapeId As UInteger
    Private fX As Single
    Private fY As Single
    Private fZ As Single
    Private fShapeName As String
    Private fIsDynamic As Boolean
    Private fIsDynaTrax As Boolean
    Private fIsAliased As Boolean
    Private fProfileId As String
#End Region

#Region "Initializors"
    ''' <summary>
    ''' Default item with zero coordinates and ids, empty strings and every flag False.
    ''' </summary>
    Public Sub New()
        fTileX = 0
        fTileY = 0
        fUiD = 0UI
        fShapeId = 0UI
        fX = 0.0F
        fY = 0.0F
        fZ = 0.0F
        fShapeName = ""
        fIsDynamic = False
        fIsDynaTrax = False
        fIsAliased = False
        fProfileId = ""
    End Sub

    Public Sub New(ByVal tileX As Integer, ByVal tileY As Integer, ByVal wfUiD As Integer, '   <-> allows conversion UInt32 and Int32
                   ByVal shapeId As UInteger, ByVal x As Single, ByVal y As Single, _
                   ByVal z As Single, ByVal wfShapeName As String, ByVal isDynamic As Boolean, _
                   ByVal isDynaTrax As Boolean, ByVal isAliased As Boolean, ByVal profileId As String)
        fTileX = tileX
        fTileY = tileY
        fX = x
        fY = y
        fZ = z
        fShapeName = wfShapeName
        ' Reinterprets the four bytes of the signed value instead of converting it numerically, so
        ' -1 is stored as 4294967295 without an overflow.
        fUiD = BitConverter.ToUInt32(BitConverter.GetBytes(wfUiD), 0)
        fShapeId = shapeId
        fIsDynamic = isDynamic
        fIsDynaTrax = isDynaTrax
        fIsAliased = isAliased
        fProfileId = profileId
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property TileX() As Integer
        Get
            Return fTileX
        End Get
    End Property
    Public ReadOnly Property TileY() As Integer
        Get
            Return fTileY
        End Get
    End Property
    Public ReadOnly Property UiD() As Integer
        Get
            ' Reverses the constructor's byte reinterpretation, so a stored 4294967295 reads back
            ' as -1 and the Integer passed in comes back unchanged.
            Return BitConverter.ToInt32(BitConverter.GetBytes(fUiD), 0)
        End Get
    End Property

    Public ReadOnly Property Shapeid() As UInteger
        Get
            Return fShapeId
        End Get
    End Property
    Public ReadOnly Property X() As Single
        Get
            Return fX
        End Get
    End Property
    Public ReadOnly Property Y() As Single
        Get
            Return fY
        End Get
    End Property
    Public ReadOnly Property Z() As Single
        Get
            Return fZ
        End Get
    End Property
    Public ReadOnly Property ShapeName() As String
        Get
            Return fShapeName
        End Get
    End Property
    Public ReadOnly Property IsDynamic() As Boolean
        Get
            Return fIsDynamic
        End Get
    End Property
    Public ReadOnly Property IsDynaTrax() As Boolean
        Get
            Return fIsDynaTrax
        End Get
    End Property
    Public ReadOnly Property IsAliased() As Boolean
        Get
            Return fIsAliased
        End Get
    End Property
    Public ReadOnly Property profileId() As String
        Get
            Return fProfileId
        End Get
    End Property
#End Region
End Class

''' <summary>
''' List of selected items, looked up and removed by the (TileX, TileY, UiD) triple.
''' </summary>
Public Class SelectedItems
#Region "Fields"
    ''' <summary>
    ''' Public and unguarded, so callers may change it directly, and neither Add overload rejects
    ''' duplicates.
    ''' </summary>
    Public Items As New List(Of SelectedItem)
#End Region

#Region "Methods"
    Public Sub Add(ByVal tileX As Integer, ByVal tileY As Integer, ByVal uID As UInteger, _
                   ByVal shapeId As UInteger, ByVal x As Single, ByVal y As Single, _
                   ByVal z As Single, ByVal shapeName As String, ByVal isDynamic As Boolean, _
                   ByVal isDynaTrax As Boolean, ByVal isAliased As Boolean, ByVal profileId As String)
        Items.Add(New SelectedItem(tileX, tileY, CInt(uID), shapeId, x, y, z, shapeName, isDynamic, isDynaTrax, isAliased, profileId))
    End Sub

    ''' <summary>
    ''' Appends the given reference as is, with no duplicate check.
    ''' </summary>
    Public Sub Add(ByVal item As SelectedItem)
        Items.Add(item)
    End Sub

    ''' <summary>
    ''' Removes only the first entry matching the triple; later duplicates stay in the list.
    ''' </summary>
    Public Sub Delete(ByVal tileX As Integer, ByVal tileY As Integer, ByVal uID As UInteger)
        If ContainsItem(tileX, tileY, uID) = True Then
            For i As Integer = 0 To Items.Count - 1 Step 1
                If Items(i).TileX = tileX And Items(i).TileY = tileY And Items(i).UiD = uID Then
                    ' Leaving at once matters because the For bound was fixed at the start, and
                    ' continuing after RemoveAt would index past the shortened list.
                    Items.RemoveAt(i)
                    Return
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Linear scan that stops at the first match; an empty list returns False.
    ''' </summary>
    Public Function ContainsItem(ByVal tileX As Integer, ByVal tiley As Integer, ByVal uID As UInteger) As Boolean
        ContainsItem = False
        For i As Integer = 0 To Items.Count - 1 Step 1
            If Items(i).TileX = tileX And Items(i).TileY = tiley And Items(i).UiD = uID Then
                ContainsItem = True
                Exit For
            End If
        Next
    End Function
#End Region
End Class
