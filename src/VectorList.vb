''' <summary>
''' VectorList holds an ordered list of VectorItem positions, each a tile pair plus X, Y, Z offsets
''' and Ry.
''' </summary>
Public Class VectorList
    Public Vector As List(Of VectorItem)

    Sub New()
        Vector = New List(Of VectorItem)
    End Sub
End Class

Public Class VectorItem
    Public TileX As Integer = 0
    Public TileY As Integer
    Public X As Single = 0
    Public Y As Single = 0
    Public Z As Single = 0
    Public Ry As Single = 0

    Sub New()

    End Sub
End Class
