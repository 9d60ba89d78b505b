<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class listForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.dataGrid = New System.Windows.Forms.DataGridView()
        Me.ShapeCol = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.SectionsCol = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.WorldFileCol = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.UiDCol = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.StateCol = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ShapeName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ShapeSizeCol = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ProfileColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.jumpTo = New System.Windows.Forms.Button()
        Me.ConvertButton = New System.Windows.Forms.Button()
        Me.RestoreButton = New System.Windows.Forms.Button()
        Me.RebuildButton = New System.Windows.Forms.Button()
        Me.CloseButton = New System.Windows.Forms.Button()
        Me.UpdateButton = New System.Windows.Forms.Button()
        CType(Me.dataGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dataGrid
        '
        Me.dataGrid.AllowUserToAddRows = False
        Me.dataGrid.AllowUserToDeleteRows = False
        Me.dataGrid.AllowUserToResizeColumns = False
        Me.dataGrid.AllowUserToResizeRows = False
        Me.dataGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dataGrid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ShapeCol, Me.SectionsCol, Me.WorldFileCol, Me.UiDCol, Me.StateCol, Me.ShapeName, Me.ShapeSizeCol, Me.ProfileColumn})
        Me.dataGrid.Location = New System.Drawing.Point(12, 12)
        Me.dataGrid.Name = "dataGrid"
        Me.dataGrid.ReadOnly = True
        Me.dataGrid.RowHeadersVisible = False
        Me.dataGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dataGrid.Size = New System.Drawing.Size(532, 322)
        Me.dataGrid.TabIndex = 0
        '
        'ShapeCol
        '
        Me.ShapeCol.HeaderText = "Shape"
        Me.ShapeCol.Name = "ShapeCol"
        Me.ShapeCol.ReadOnly = True
        Me.ShapeCol.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.ShapeCol.Width = 64
        '
        'SectionsCol
        '
        Me.SectionsCol.HeaderText = "Sections"
        Me.SectionsCol.Name = "SectionsCol"
        Me.SectionsCol.ReadOnly = True
        Me.SectionsCol.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.SectionsCol.Width = 55
        '
        'WorldFileCol
        '
        Me.WorldFileCol.HeaderText = "World File"
        Me.WorldFileCol.Name = "WorldFileCol"
        Me.WorldFileCol.ReadOnly = True
        Me.WorldFileCol.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'UiDCol
        '
        Me.UiDCol.HeaderText = "UiD"
        Me.UiDCol.Name = "UiDCol"
        Me.UiDCol.ReadOnly = True
        Me.UiDCol.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.UiDCol.Width = 48
        '
        'StateCol
        '
        Me.StateCol.HeaderText = "State"
        Me.StateCol.Name = "StateCol"
        Me.StateCol.ReadOnly = True
        Me.StateCol.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.StateCol.Width = 64
        '
        'ShapeName
        '
        Me.ShapeName.HeaderText = "Shape Name"
        Me.ShapeName.Name = "ShapeName"
        Me.ShapeName.ReadOnly = True
        Me.ShapeName.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'ShapeSizeCol
        '
        Me.ShapeSizeCol.HeaderText = "Size"
        Me.ShapeSizeCol.Name = "ShapeSizeCol"
        Me.ShapeSizeCol.ReadOnly = True
        Me.ShapeSizeCol.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.ShapeSizeCol.Width = 64
        '
        'ProfileColumn
        '
        Me.ProfileColumn.HeaderText = "Profile"
        Me.ProfileColumn.Name = "ProfileColumn"
        Me.ProfileColumn.ReadOnly = True
        Me.ProfileColumn.Width = 255
        '
        'jumpTo
        '
        Me.jumpTo.Enabled = False
        Me.jumpTo.Location = New System.Drawing.Point(417, 340)
        Me.jumpTo.Name = "jumpTo"
        Me.jumpTo.Size = New System.Drawing.Size(62, 26)
        Me.jumpTo.TabIndex = 1
        Me.jumpTo.Text = "&Jump To"
        Me.jumpTo.UseVisualStyleBackColor = True
        '
        'ConvertButton
        '
        Me.ConvertButton.Enabled = False
        Me.ConvertButton.Location = New System.Drawing.Point(12, 340)
        Me.ConvertButton.Name = "ConvertButton"
        Me.ConvertButton.Size = New System.Drawing.Size(90, 26)
        Me.ConvertButton.TabIndex = 2
        Me.ConvertButton.Text = "&Convert"
        Me.ConvertButton.UseVisualStyleBackColor = True
        '
        'RestoreButton
        '
        Me.RestoreButton.Enabled = False
        Me.RestoreButton.Location = New System.Drawing.Point(108, 340)
        Me.RestoreButton.Name = "RestoreButton"
        Me.RestoreButton.Size = New System.Drawing.Size(90, 26)
        Me.RestoreButton.TabIndex = 3
        Me.RestoreButton.Text = "&Restore"
        Me.RestoreButton.UseVisualStyleBackColor = True
        '
        'RebuildButton
        '
        Me.RebuildButton.Enabled = False
        Me.RebuildButton.Location = New System.Drawing.Point(204, 340)
        Me.RebuildButton.Name = "RebuildButton"
        Me.RebuildButton.Size = New System.Drawing.Size(90, 26)
        Me.RebuildButton.TabIndex = 4
        Me.RebuildButton.Text = "&Rebuild"
        Me.RebuildButton.UseVisualStyleBackColor = True
        '
        'CloseButton
        '
        Me.CloseButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.CloseButton.Location = New System.Drawing.Point(485, 340)
        Me.CloseButton.Name = "CloseButton"
        Me.CloseButton.Size = New System.Drawing.Size(59, 26)
        Me.CloseButton.TabIndex = 5
        Me.CloseButton.Text = "Close"
        Me.CloseButton.UseVisualStyleBackColor = True
        '
        'UpdateButton
        '
        Me.UpdateButton.Enabled = False
        Me.UpdateButton.Location = New System.Drawing.Point(300, 340)
        Me.UpdateButton.Name = "UpdateButton"
        Me.UpdateButton.Size = New System.Drawing.Size(90, 26)
        Me.UpdateButton.TabIndex = 4
        Me.UpdateButton.Text = "&Update"
        Me.UpdateButton.UseVisualStyleBackColor = True
        '
        'listForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(556, 378)
        Me.Controls.Add(Me.CloseButton)
        Me.Controls.Add(Me.UpdateButton)
        Me.Controls.Add(Me.RebuildButton)
        Me.Controls.Add(Me.RestoreButton)
        Me.Controls.Add(Me.ConvertButton)
        Me.Controls.Add(Me.jumpTo)
        Me.Controls.Add(Me.dataGrid)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "listForm"
        Me.Text = "Dynamic List View"
        CType(Me.dataGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents dataGrid As DataGridView
    Friend WithEvents jumpTo As Button
    Friend WithEvents ConvertButton As Button
    Friend WithEvents RestoreButton As Button
    Friend WithEvents RebuildButton As Button
    Friend WithEvents CloseButton As Button
    Friend WithEvents ShapeCol As DataGridViewTextBoxColumn
    Friend WithEvents SectionsCol As DataGridViewTextBoxColumn
    Friend WithEvents WorldFileCol As DataGridViewTextBoxColumn
    Friend WithEvents UiDCol As DataGridViewTextBoxColumn
    Friend WithEvents StateCol As DataGridViewTextBoxColumn
    Friend WithEvents ShapeName As DataGridViewTextBoxColumn
    Friend WithEvents ShapeSizeCol As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ProfileColumn As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents UpdateButton As Button
End Class
