' Stores text/reference pairs in a growing array: add appends a pair, count reports how many are
' held, and getByText finds the reference paired with a given text, with the final structure
' holding a profile id and name.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ' General structures
    Partial Structure listItems
        ReadOnly Property count() As Int32
            Get
                Try
                    count = item.Length
                Catch
                    ' Reading Length fails while the array is still unallocated, so an empty list
                    ' reports 0 here.
                    count = 0
                End Try
            End Get
        End Property
        Function add(ByVal text As String, ByVal ref As Int32)
            Dim c As Int32 = count
            ' Raising the upper bound to the old count adds exactly one slot, e.g. count 2 gives
            ' indices 0–2, and the new pair goes in index 2.
            ReDim Preserve item(c)
            item(c).text = text
            item(c).ref = ref
        End Function
        Function getByText(ByVal text As String) As Int32
            Dim c As Int32 = count
            For i As Int32 = 0 To (c - 1)
                ' Linear search, so with duplicate texts the earliest added pair wins.
                If item(i).text = text Then Return item(i).ref
            Next
            Return -1
        End Function
        Structure listItem
            Dim text As String
            Dim ref As Int32
        End Structure
    End Structure
    ' profile list structure
    Structure profileListStructure
        Dim id As String
        Dim name As String
    End Structure


End Class
