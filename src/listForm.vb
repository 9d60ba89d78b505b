''' <summary>
''' Shows a dictionary of list items in a grid and turns the user's row selection into actions on
''' the main form. populate fills the grid and keeps the dictionary, so it must run before any
''' button is used. Button handlers read the shape id back from column 0 and the state text from
''' column 4, pick the matching entries into a new dictionary, and pass it to MainForm. Selection
''' changes relabel and enable the buttons with counts. A cell click records one shape id for
''' jumpTo.
''' </summary>
Public Class listForm
    ''' <summary>
    ''' Holds the shape id chosen for jumpTo, or -1 when none is picked. It is set on form load and
    ''' on each cell click.
    ''' </summary>
    Dim selShape As Integer
    ''' <summary>
    ''' The dictionary given to populate, kept as the same object so the button handlers can look up
    ''' full items by the ids read back from the grid.
    ''' </summary>
    Dim fDynList As Dictionary(Of UInt32, FileHandler.listItem)

    Public Sub populate(dynList As Dictionary(Of UInt32, FileHandler.listItem))
        fDynList = dynList
        dataGrid.Rows.Clear()

        Dim nRow As Integer
        ' Rows follow the dictionary's enumeration order. Column 4 holds the state text that later
        ' handlers compare with "Dynamic" and "Converted".
        For Each item As FileHandler.listItem In dynList.Values
            nRow = dataGrid.Rows.Add
            dataGrid.Rows(nRow).Cells(0).Value = item.shapeId.ToString
            dataGrid.Rows(nRow).Cells(1).Value = item.numIdxs.ToString
            dataGrid.Rows(nRow).Cells(2).Value = item.wfName
            dataGrid.Rows(nRow).Cells(3).Value = item.wfUiD.ToString
            dataGrid.Rows(nRow).Cells(4).Value = item.GetState
            dataGrid.Rows(nRow).Cells(5).Value = item.shapeName
            dataGrid.Rows(nRow).Cells(6).Value = item.GetSize
            dataGrid.Rows(nRow).Cells(7).Value = item.profileID
        Next
    End Sub
    Private Sub DataGrid_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles dataGrid.CellClick
        ' A click on the column header row reports row index -1.
        If e.RowIndex = -1 Then
            jumpTo.Enabled = False
        Else
            Dim shape As Object = dataGrid.Rows(e.RowIndex).Cells(0).Value
            ' A null or empty id cell resets the pick to -1, so jumpTo stays disabled.
            If IsDBNull(shape) OrElse CStr(shape) = "" Then
                selShape = -1
            Else
                selShape = CUInt(shape)
            End If
        End If
        ' Jump is allowed only for exactly one selected row with a real id. For example, clicking
        ' a row with id 12 while two rows are selected leaves it disabled.
        jumpTo.Enabled = (dataGrid.SelectedRows.Count() = 1) And (selShape > -1)
    End Sub

    Private Sub jumpTo_Click(sender As Object, e As EventArgs) Handles jumpTo.Click
        MainForm.jumpToDynamic(selShape)
    End Sub

    Private Sub listForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        selShape = -1
    End Sub

    Private Sub dataGrid_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dataGrid.CellContentClick

    End Sub

    Private Sub CloseButton_Click(sender As Object, e As EventArgs) Handles CloseButton.Click
        Me.Close()
    End Sub

    Private Sub dataGrid_MultiSelectChanged(sender As Object, e As EventArgs) Handles dataGrid.MultiSelectChanged

    End Sub

    Private Sub dataGrid_SelectionChanged(sender As Object, e As EventArgs) Handles dataGrid.SelectionChanged
        Dim selCnt As Integer = dataGrid.SelectedRows.Count
        Dim convertCnt As Integer = 0
        Dim rebuildCnt As Integer = 0
        ' Buttons are counted only while a profile is chosen on the main form. Otherwise all three
        ' reset to plain disabled.
        If (selCnt > 0) And (Not MainForm.profileDropDown.SelectedIndex = -1) Then
            For i As Integer = 0 To dataGrid.SelectedRows.Count - 1
                ' For example, selected states Converted, Dynamic, Dynamic give "Rebuild (1)",
                ' "Restore (1)" and "Convert (2)".
                If dataGrid.SelectedRows(i).Cells(4).Value = "Converted" Then rebuildCnt += 1
                If (dataGrid.SelectedRows(i).Cells(4).Value = "Dynamic") Then convertCnt += 1
            Next i
            If rebuildCnt > 0 Then
                RebuildButton.Text = "Rebuild (" & rebuildCnt.ToString & ")"
                RebuildButton.Enabled = True
                RestoreButton.Text = "Restore (" & rebuildCnt.ToString & ")"
                RestoreButton.Enabled = True
            Else
                RebuildButton.Text = "Rebuild"
                RebuildButton.Enabled = False
                RestoreButton.Text = "Restore"
                RestoreButton.Enabled = False
            End If
            If convertCnt > 0 Then
                ConvertButton.Text = "Convert (" & convertCnt.ToString & ")"
                ConvertButton.Enabled = True
            Else
                ConvertButton.Text = "Convert"
                ConvertButton.Enabled = False
            End If
        Else
            RebuildButton.Text = "Rebuild"
            RebuildButton.Enabled = False
            ConvertButton.Text = "Convert"
            ConvertButton.Enabled = False
            RestoreButton.Text = "Restore"
            RestoreButton.Enabled = False
        End If
    End Sub

    Private Sub ConvertButton_Click(sender As Object, e As EventArgs) Handles ConvertButton.Click
        Dim prepList As New Dictionary(Of UInt32, FileHandler.listItem) ' preparing list for conversion

        For i As Integer = 0 To dataGrid.SelectedRows.Count - 1
            If dataGrid.SelectedRows(i).Cells(4).Value = "Dynamic" Then
                ' The cell text is converted implicitly to UInt32 and must be a key of fDynList,
                ' or the lookup throws.
                Dim id As UInt32 = dataGrid.SelectedRows(i).Cells(0).Value
                prepList.Add(id, fDynList(id))
            End If
        Next i
        ' Only the filtered subset is passed on. An empty dictionary is passed if no selected row
        ' is Dynamic.
        MainForm.convertFromList(prepList)
    End Sub

    Private Sub RestoreButton_Click(sender As Object, e As EventArgs) Handles RestoreButton.Click
        Dim prepList As New Dictionary(Of UInt32, FileHandler.listItem) ' preparing list for restoration
        For i As Integer = 0 To dataGrid.SelectedRows.Count - 1
            If dataGrid.SelectedRows(i).Cells(4).Value = "Converted" Then
                ' The same id lookup applies as for conversion, limited to rows marked Converted.
                Dim id As UInt32 = dataGrid.SelectedRows(i).Cells(0).Value
                prepList.Add(id, fDynList(id))
            End If
        Next i
        MainForm.restoreFromList(prepList)
    End Sub

    Private Sub RebuildButton_Click(sender As Object, e As EventArgs) Handles RebuildButton.Click
        Dim prepList As New Dictionary(Of UInt32, FileHandler.listItem) ' preparing list for reconstruction
        For i As Integer = 0 To dataGrid.SelectedRows.Count - 1
            If dataGrid.SelectedRows(i).Cells(4).Value <> "Dynamic" Then 'Originals and converted
                Dim id As UInt32 = dataGrid.SelectedRows(i).Cells(0).Value
                ' Each row whose state is anything other than Dynamic is collected here.
                prepList.Add(id, fDynList(id))
            End If
        Next i
        MainForm.rebuildFromList(prepList)
    End Sub
End Class
