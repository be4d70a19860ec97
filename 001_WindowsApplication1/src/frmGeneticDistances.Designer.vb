<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmGeneticDistances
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
        Me.tabsData = New System.Windows.Forms.TabControl
        Me.tabInput = New System.Windows.Forms.TabPage
        Me.rtbInput = New System.Windows.Forms.RichTextBox
        Me.tabOutput = New System.Windows.Forms.TabPage
        Me.rtbOutput = New System.Windows.Forms.RichTextBox
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.OpenGENEPOPFileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.GeneticDistancesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.WeirAndCockerham1984ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.Nei1978ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.Nei1987DaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.EditToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CopyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.tabsData.SuspendLayout()
        Me.tabInput.SuspendLayout()
        Me.tabOutput.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'tabsData
        '
        Me.tabsData.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or (System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)), System.Windows.Forms.AnchorStyles)
        Me.tabsData.Controls.Add(Me.tabInput)
        Me.tabsData.Controls.Add(Me.tabOutput)
        Me.tabsData.ItemSize = New System.Drawing.Size(67, 18)
        Me.tabsData.Location = New System.Drawing.Point(22, 50)
        Me.tabsData.Name = "tabsData"
        Me.tabsData.SelectedIndex = 0
        Me.tabsData.Size = New System.Drawing.Size(750, 500)
        Me.tabsData.TabIndex = 19
        Me.tabsData.TabStop = False
        '
        'tabInput
        '
        Me.tabInput.Controls.Add(Me.rtbInput)
        Me.tabInput.Location = New System.Drawing.Point(4, 22)
        Me.tabInput.Name = "tabInput"
        Me.tabInput.Size = New System.Drawing.Size(742, 474)
        Me.tabInput.TabIndex = 16
        Me.tabInput.Text = "Input"
        Me.tabInput.UseVisualStyleBackColor = True
        '
        'rtbInput
        '
        Me.rtbInput.AcceptsTab = True
        Me.rtbInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtbInput.Font = New System.Drawing.Font("Lucida Console", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtbInput.Location = New System.Drawing.Point(0, 0)
        Me.rtbInput.Name = "rtbInput"
        Me.rtbInput.Size = New System.Drawing.Size(742, 474)
        Me.rtbInput.TabIndex = 1
        Me.rtbInput.TabStop = False
        Me.rtbInput.Text = ""
        Me.rtbInput.WordWrap = False
        '
        'tabOutput
        '
        Me.tabOutput.Controls.Add(Me.rtbOutput)
        Me.tabOutput.Location = New System.Drawing.Point(4, 22)
        Me.tabOutput.Name = "tabOutput"
        Me.tabOutput.Size = New System.Drawing.Size(742, 474)
        Me.tabOutput.TabIndex = 19
        Me.tabOutput.Text = "Output"
        Me.tabOutput.UseVisualStyleBackColor = True
        '
        'rtbOutput
        '
        Me.rtbOutput.AcceptsTab = True
        Me.rtbOutput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtbOutput.Font = New System.Drawing.Font("Lucida Console", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtbOutput.Location = New System.Drawing.Point(0, 0)
        Me.rtbOutput.Name = "rtbOutput"
        Me.rtbOutput.Size = New System.Drawing.Size(742, 474)
        Me.rtbOutput.TabIndex = 2
        Me.rtbOutput.TabStop = False
        Me.rtbOutput.Text = ""
        Me.rtbOutput.WordWrap = False
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.EditToolStripMenuItem, Me.GeneticDistancesToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(792, 24)
        Me.MenuStrip1.TabIndex = 20
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OpenGENEPOPFileToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(35, 20)
        Me.FileToolStripMenuItem.Text = "File"
        '
        'OpenGENEPOPFileToolStripMenuItem
        '
        Me.OpenGENEPOPFileToolStripMenuItem.Name = "OpenGENEPOPFileToolStripMenuItem"
        Me.OpenGENEPOPFileToolStripMenuItem.Size = New System.Drawing.Size(177, 22)
        Me.OpenGENEPOPFileToolStripMenuItem.Text = "Open GENEPOP file"
        '
        'GeneticDistancesToolStripMenuItem
        '
        Me.GeneticDistancesToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.WeirAndCockerham1984ToolStripMenuItem, Me.Nei1978ToolStripMenuItem, Me.Nei1987DaToolStripMenuItem})
        Me.GeneticDistancesToolStripMenuItem.Name = "GeneticDistancesToolStripMenuItem"
        Me.GeneticDistancesToolStripMenuItem.Size = New System.Drawing.Size(104, 20)
        Me.GeneticDistancesToolStripMenuItem.Text = "Genetic Distances"
        '
        'WeirAndCockerham1984ToolStripMenuItem
        '
        Me.WeirAndCockerham1984ToolStripMenuItem.Name = "WeirAndCockerham1984ToolStripMenuItem"
        Me.WeirAndCockerham1984ToolStripMenuItem.Size = New System.Drawing.Size(211, 22)
        Me.WeirAndCockerham1984ToolStripMenuItem.Text = "Weir and Cockerham 1984"
        '
        'Nei1978ToolStripMenuItem
        '
        Me.Nei1978ToolStripMenuItem.Name = "Nei1978ToolStripMenuItem"
        Me.Nei1978ToolStripMenuItem.Size = New System.Drawing.Size(211, 22)
        Me.Nei1978ToolStripMenuItem.Text = "Ds (Nei 1978)"
        '
        'Nei1987DaToolStripMenuItem
        '
        Me.Nei1987DaToolStripMenuItem.Name = "Nei1987DaToolStripMenuItem"
        Me.Nei1987DaToolStripMenuItem.Size = New System.Drawing.Size(211, 22)
        Me.Nei1987DaToolStripMenuItem.Text = "Da (Nei 1987)"
        '
        'EditToolStripMenuItem
        '
        Me.EditToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CopyToolStripMenuItem})
        Me.EditToolStripMenuItem.Name = "EditToolStripMenuItem"
        Me.EditToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.EditToolStripMenuItem.Text = "Edit"
        '
        'CopyToolStripMenuItem
        '
        Me.CopyToolStripMenuItem.Name = "CopyToolStripMenuItem"
        Me.CopyToolStripMenuItem.Size = New System.Drawing.Size(152, 22)
        Me.CopyToolStripMenuItem.Text = "Copy"
        '
        'frmGeneticDistances
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(792, 573)
        Me.Controls.Add(Me.tabsData)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "frmGeneticDistances"
        Me.Text = "Genetic Distances"
        Me.tabsData.ResumeLayout(False)
        Me.tabInput.ResumeLayout(False)
        Me.tabOutput.ResumeLayout(False)
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tabsData As System.Windows.Forms.TabControl
    Friend WithEvents tabInput As System.Windows.Forms.TabPage
    Friend WithEvents rtbInput As System.Windows.Forms.RichTextBox
    Friend WithEvents tabOutput As System.Windows.Forms.TabPage
    Friend WithEvents rtbOutput As System.Windows.Forms.RichTextBox
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GeneticDistancesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenGENEPOPFileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WeirAndCockerham1984ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Nei1978ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Nei1987DaToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EditToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

End Class
