<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainWindow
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
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SaveToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExportCheckListToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExportSummaryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EditToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.UndoToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PreviewToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.IncludeVariablesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.VariableNamesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ValuesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ConditionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.InformationLabelsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ItemPathsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LinksToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HiddenValuesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.StructureControl1 = New DevComponents.AdvTree.AdvTree()
        Me.structurePreviewSplitter = New System.Windows.Forms.Splitter()
        Me.uxPreview = New System.Windows.Forms.WebBrowser()
        Me.PreviewProperyGridSplitter = New System.Windows.Forms.Splitter()
        Me.uxPropertyGrid = New System.Windows.Forms.PropertyGrid()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.EditToolStripMenuItem, Me.PreviewToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(859, 25)
        Me.MenuStrip1.TabIndex = 0
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OpenToolStripMenuItem, Me.SaveToolStripMenuItem, Me.ExportCheckListToolStripMenuItem, Me.ExportSummaryToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Text = "&File"
        '
        'OpenToolStripMenuItem
        '
        Me.OpenToolStripMenuItem.Name = "OpenToolStripMenuItem"
        Me.OpenToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.O), System.Windows.Forms.Keys)
        Me.OpenToolStripMenuItem.Text = "&Open..."
        '
        'SaveToolStripMenuItem
        '
        Me.SaveToolStripMenuItem.Name = "SaveToolStripMenuItem"
        Me.SaveToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.S), System.Windows.Forms.Keys)
        Me.SaveToolStripMenuItem.Text = "&Save"
        '
        'ExportCheckListToolStripMenuItem
        '
        Me.ExportCheckListToolStripMenuItem.Name = "ExportCheckListToolStripMenuItem"
        Me.ExportCheckListToolStripMenuItem.Text = "Export &check list..."
        '
        'ExportSummaryToolStripMenuItem
        '
        Me.ExportSummaryToolStripMenuItem.Name = "ExportSummaryToolStripMenuItem"
        Me.ExportSummaryToolStripMenuItem.Text = "Export s&ummary..."
        '
        'EditToolStripMenuItem
        '
        Me.EditToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.UndoToolStripMenuItem})
        Me.EditToolStripMenuItem.Name = "EditToolStripMenuItem"
        Me.EditToolStripMenuItem.Text = "&Edit"
        '
        'UndoToolStripMenuItem
        '
        Me.UndoToolStripMenuItem.Name = "UndoToolStripMenuItem"
        Me.UndoToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Z), System.Windows.Forms.Keys)
        Me.UndoToolStripMenuItem.Text = "&Undo"
        '
        'PreviewToolStripMenuItem
        '
        Me.PreviewToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.IncludeVariablesToolStripMenuItem, Me.VariableNamesToolStripMenuItem, Me.ValuesToolStripMenuItem, Me.ConditionsToolStripMenuItem, Me.InformationLabelsToolStripMenuItem, Me.ItemPathsToolStripMenuItem, Me.LinksToolStripMenuItem, Me.HiddenValuesToolStripMenuItem})
        Me.PreviewToolStripMenuItem.Name = "PreviewToolStripMenuItem"
        Me.PreviewToolStripMenuItem.Text = "&Preview"
        '
        'IncludeVariablesToolStripMenuItem
        '
        Me.IncludeVariablesToolStripMenuItem.CheckOnClick = True
        Me.IncludeVariablesToolStripMenuItem.Name = "IncludeVariablesToolStripMenuItem"
        Me.IncludeVariablesToolStripMenuItem.Text = "Include &variables"
        '
        'VariableNamesToolStripMenuItem
        '
        Me.VariableNamesToolStripMenuItem.CheckOnClick = True
        Me.VariableNamesToolStripMenuItem.Name = "VariableNamesToolStripMenuItem"
        Me.VariableNamesToolStripMenuItem.Text = "Variable &names in the questionnaire"
        '
        'ValuesToolStripMenuItem
        '
        Me.ValuesToolStripMenuItem.CheckOnClick = True
        Me.ValuesToolStripMenuItem.Name = "ValuesToolStripMenuItem"
        Me.ValuesToolStripMenuItem.Text = "V&alues"
        '
        'ConditionsToolStripMenuItem
        '
        Me.ConditionsToolStripMenuItem.CheckOnClick = True
        Me.ConditionsToolStripMenuItem.Name = "ConditionsToolStripMenuItem"
        Me.ConditionsToolStripMenuItem.Text = "&Conditions"
        '
        'InformationLabelsToolStripMenuItem
        '
        Me.InformationLabelsToolStripMenuItem.CheckOnClick = True
        Me.InformationLabelsToolStripMenuItem.Name = "InformationLabelsToolStripMenuItem"
        Me.InformationLabelsToolStripMenuItem.Text = "&Information labels"
        '
        'ItemPathsToolStripMenuItem
        '
        Me.ItemPathsToolStripMenuItem.CheckOnClick = True
        Me.ItemPathsToolStripMenuItem.Name = "ItemPathsToolStripMenuItem"
        Me.ItemPathsToolStripMenuItem.Text = "Item &paths"
        '
        'LinksToolStripMenuItem
        '
        Me.LinksToolStripMenuItem.CheckOnClick = True
        Me.LinksToolStripMenuItem.Name = "LinksToolStripMenuItem"
        Me.LinksToolStripMenuItem.Text = "&Links"
        '
        'HiddenValuesToolStripMenuItem
        '
        Me.HiddenValuesToolStripMenuItem.CheckOnClick = True
        Me.HiddenValuesToolStripMenuItem.Name = "HiddenValuesToolStripMenuItem"
        Me.HiddenValuesToolStripMenuItem.Text = "&Hidden values"
        '
        'StructureControl1
        '
        Me.StructureControl1.AllowDrop = True
        Me.StructureControl1.DataBindings.Add(New System.Windows.Forms.Binding("Size", Global.My.MySettings.Default, "Main_StructureControl1_Size", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.StructureControl1.Dock = System.Windows.Forms.DockStyle.Left
        Me.StructureControl1.HideSelection = False
        Me.StructureControl1.Location = New System.Drawing.Point(0, 25)
        Me.StructureControl1.Name = "StructureControl1"
        Me.StructureControl1.Size = Global.My.MySettings.Default.Main_StructureControl1_Size
        Me.StructureControl1.TabIndex = 1
        '
        'structurePreviewSplitter
        '
        Me.structurePreviewSplitter.DataBindings.Add(New System.Windows.Forms.Binding("Location", Global.My.MySettings.Default, "Main_structurePreviewSplitter_Location", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.structurePreviewSplitter.Dock = System.Windows.Forms.DockStyle.Left
        Me.structurePreviewSplitter.Location = Global.My.MySettings.Default.Main_structurePreviewSplitter_Location
        Me.structurePreviewSplitter.Name = "structurePreviewSplitter"
        Me.structurePreviewSplitter.Size = New System.Drawing.Size(3, 456)
        Me.structurePreviewSplitter.TabIndex = 2
        Me.structurePreviewSplitter.TabStop = False
        '
        'uxPreview
        '
        Me.uxPreview.Dock = System.Windows.Forms.DockStyle.Fill
        Me.uxPreview.Location = New System.Drawing.Point(218, 25)
        Me.uxPreview.Name = "uxPreview"
        Me.uxPreview.Size = New System.Drawing.Size(384, 456)
        Me.uxPreview.TabIndex = 3
        '
        'PreviewProperyGridSplitter
        '
        Me.PreviewProperyGridSplitter.DataBindings.Add(New System.Windows.Forms.Binding("Location", Global.My.MySettings.Default, "Main_PreviewProperyGridSplitter_Location", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.PreviewProperyGridSplitter.Dock = System.Windows.Forms.DockStyle.Right
        Me.PreviewProperyGridSplitter.Location = Global.My.MySettings.Default.Main_PreviewProperyGridSplitter_Location
        Me.PreviewProperyGridSplitter.Name = "PreviewProperyGridSplitter"
        Me.PreviewProperyGridSplitter.Size = New System.Drawing.Size(3, 456)
        Me.PreviewProperyGridSplitter.TabIndex = 4
        Me.PreviewProperyGridSplitter.TabStop = False
        '
        'uxPropertyGrid
        '
        Me.uxPropertyGrid.DataBindings.Add(New System.Windows.Forms.Binding("Size", Global.My.MySettings.Default, "Main_uxPropertyGrid_Size", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.uxPropertyGrid.Dock = System.Windows.Forms.DockStyle.Right
        Me.uxPropertyGrid.Location = New System.Drawing.Point(605, 25)
        Me.uxPropertyGrid.Name = "uxPropertyGrid"
        Me.uxPropertyGrid.Size = Global.My.MySettings.Default.Main_uxPropertyGrid_Size
        Me.uxPropertyGrid.TabIndex = 5
        '
        'MainWindow
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(856, 481)
        Me.Controls.Add(Me.uxPreview)
        Me.Controls.Add(Me.PreviewProperyGridSplitter)
        Me.Controls.Add(Me.uxPropertyGrid)
        Me.Controls.Add(Me.structurePreviewSplitter)
        Me.Controls.Add(Me.StructureControl1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "MainWindow"
        Me.Text = "Security"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExportCheckListToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExportSummaryToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EditToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UndoToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PreviewToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents IncludeVariablesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents VariableNamesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ValuesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ConditionsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents InformationLabelsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ItemPathsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LinksToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HiddenValuesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StructureControl1 As DevComponents.AdvTree.AdvTree
    Friend WithEvents structurePreviewSplitter As System.Windows.Forms.Splitter
    Friend WithEvents uxPreview As System.Windows.Forms.WebBrowser
    Friend WithEvents PreviewProperyGridSplitter As System.Windows.Forms.Splitter
    Friend WithEvents uxPropertyGrid As System.Windows.Forms.PropertyGrid
End Class
