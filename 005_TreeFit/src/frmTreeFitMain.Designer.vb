Imports prisanix

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTreeFitMain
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
        Me.tabsTreeFit = New System.Windows.Forms.TabControl
        Me.tabInput = New System.Windows.Forms.TabPage
        Me.rtbInput = New System.Windows.Forms.RichTextBox
        Me.tabOutput = New System.Windows.Forms.TabPage
        Me.rtbOutput = New System.Windows.Forms.RichTextBox
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.OpenGENEPOPFileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CloseDataToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.EditToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CopyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.AnalysisToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.MakeATreeviewFileOfTheTreeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ViewBranchLengthsInTreeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CalculateR2ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.EstimateBootstrapSupportForTheTreeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ResearchToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.BiasSimulationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SampleSizeVsNLociToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ViewSingleExampleOfCorrelationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.NeiTestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.WCTMISVsCLAToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.AscertainmentToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SimulateBiasedSNPsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CalculateGeneticDistancesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.tabsTreeFit.SuspendLayout()
        Me.tabInput.SuspendLayout()
        Me.tabOutput.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'tabsTreeFit
        '
        Me.tabsTreeFit.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabsTreeFit.Controls.Add(Me.tabInput)
        Me.tabsTreeFit.Controls.Add(Me.tabOutput)
        Me.tabsTreeFit.Location = New System.Drawing.Point(20, 40)
        Me.tabsTreeFit.Name = "tabsTreeFit"
        Me.tabsTreeFit.SelectedIndex = 0
        Me.tabsTreeFit.Size = New System.Drawing.Size(750, 510)
        Me.tabsTreeFit.TabIndex = 1
        '
        'tabInput
        '
        Me.tabInput.Controls.Add(Me.rtbInput)
        Me.tabInput.Location = New System.Drawing.Point(4, 22)
        Me.tabInput.Name = "tabInput"
        Me.tabInput.Size = New System.Drawing.Size(742, 484)
        Me.tabInput.TabIndex = 0
        Me.tabInput.Text = "Input"
        '
        'rtbInput
        '
        Me.rtbInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtbInput.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtbInput.Location = New System.Drawing.Point(0, 0)
        Me.rtbInput.Name = "rtbInput"
        Me.rtbInput.Size = New System.Drawing.Size(742, 484)
        Me.rtbInput.TabIndex = 0
        Me.rtbInput.TabStop = False
        Me.rtbInput.Text = ""
        Me.rtbInput.WordWrap = False
        '
        'tabOutput
        '
        Me.tabOutput.Controls.Add(Me.rtbOutput)
        Me.tabOutput.Location = New System.Drawing.Point(4, 22)
        Me.tabOutput.Name = "tabOutput"
        Me.tabOutput.Size = New System.Drawing.Size(742, 484)
        Me.tabOutput.TabIndex = 1
        Me.tabOutput.Text = "Output"
        '
        'rtbOutput
        '
        Me.rtbOutput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtbOutput.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtbOutput.Location = New System.Drawing.Point(0, 0)
        Me.rtbOutput.Name = "rtbOutput"
        Me.rtbOutput.Size = New System.Drawing.Size(742, 484)
        Me.rtbOutput.TabIndex = 1
        Me.rtbOutput.Text = ""
        Me.rtbOutput.WordWrap = False
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.EditToolStripMenuItem, Me.AnalysisToolStripMenuItem, Me.ResearchToolStripMenuItem, Me.AscertainmentToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Margin = New System.Windows.Forms.Padding(0, 0, 0, 20)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(792, 24)
        Me.MenuStrip1.TabIndex = 2
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OpenGENEPOPFileToolStripMenuItem, Me.CloseDataToolStripMenuItem})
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
        'CloseDataToolStripMenuItem
        '
        Me.CloseDataToolStripMenuItem.Name = "CloseDataToolStripMenuItem"
        Me.CloseDataToolStripMenuItem.Size = New System.Drawing.Size(396, 22)
        Me.CloseDataToolStripMenuItem.Text = "Close data"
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
        Me.CopyToolStripMenuItem.Size = New System.Drawing.Size(110, 22)
        Me.CopyToolStripMenuItem.Text = "Copy"
        '
        'AnalysisToolStripMenuItem
        '
        Me.AnalysisToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CalculateGeneticDistancesToolStripMenuItem, Me.MakeATreeviewFileOfTheTreeToolStripMenuItem, Me.ViewBranchLengthsInTreeToolStripMenuItem, Me.CalculateR2ToolStripMenuItem, Me.EstimateBootstrapSupportForTheTreeToolStripMenuItem})
        Me.AnalysisToolStripMenuItem.Name = "AnalysisToolStripMenuItem"
        Me.AnalysisToolStripMenuItem.Size = New System.Drawing.Size(58, 20)
        Me.AnalysisToolStripMenuItem.Text = "Analysis"
        '
        'MakeATreeviewFileOfTheTreeToolStripMenuItem
        '
        Me.MakeATreeviewFileOfTheTreeToolStripMenuItem.Name = "MakeATreeviewFileOfTheTreeToolStripMenuItem"
        Me.MakeATreeviewFileOfTheTreeToolStripMenuItem.Size = New System.Drawing.Size(275, 22)
        Me.MakeATreeviewFileOfTheTreeToolStripMenuItem.Text = "Make a TREEVIEW file of the tree"
        '
        'ViewBranchLengthsInTreeToolStripMenuItem
        '
        Me.ViewBranchLengthsInTreeToolStripMenuItem.Name = "ViewBranchLengthsInTreeToolStripMenuItem"
        Me.ViewBranchLengthsInTreeToolStripMenuItem.Size = New System.Drawing.Size(283, 22)
        Me.ViewBranchLengthsInTreeToolStripMenuItem.Text = "View branch lengths in tree"
        '
        'CalculateR2ToolStripMenuItem
        '
        Me.CalculateR2ToolStripMenuItem.Name = "CalculateR2ToolStripMenuItem"
        Me.CalculateR2ToolStripMenuItem.Size = New System.Drawing.Size(275, 22)
        Me.CalculateR2ToolStripMenuItem.Text = "Calculate R2 for tree"
        '
        'EstimateBootstrapSupportForTheTreeToolStripMenuItem
        '
        Me.EstimateBootstrapSupportForTheTreeToolStripMenuItem.Name = "EstimateBootstrapSupportForTheTreeToolStripMenuItem"
        Me.EstimateBootstrapSupportForTheTreeToolStripMenuItem.Size = New System.Drawing.Size(283, 22)
        Me.EstimateBootstrapSupportForTheTreeToolStripMenuItem.Text = "Estimate bootstrap support for the tree"
        '
        'ResearchToolStripMenuItem
        '
        Me.ResearchToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.BiasSimulationToolStripMenuItem, Me.SampleSizeVsNLociToolStripMenuItem, Me.ViewSingleExampleOfCorrelationToolStripMenuItem, Me.NeiTestToolStripMenuItem, Me.WCTMISVsCLAToolStripMenuItem})
        Me.ResearchToolStripMenuItem.Name = "ResearchToolStripMenuItem"
        Me.ResearchToolStripMenuItem.Size = New System.Drawing.Size(64, 20)
        Me.ResearchToolStripMenuItem.Text = "Research"
        '
        'BiasSimulationToolStripMenuItem
        '
        Me.BiasSimulationToolStripMenuItem.Name = "BiasSimulationToolStripMenuItem"
        Me.BiasSimulationToolStripMenuItem.Size = New System.Drawing.Size(247, 22)
        Me.BiasSimulationToolStripMenuItem.Text = "Bias simulation"
        '
        'SampleSizeVsNLociToolStripMenuItem
        '
        Me.SampleSizeVsNLociToolStripMenuItem.Name = "SampleSizeVsNLociToolStripMenuItem"
        Me.SampleSizeVsNLociToolStripMenuItem.Size = New System.Drawing.Size(247, 22)
        Me.SampleSizeVsNLociToolStripMenuItem.Text = "Sample size vs NLoci"
        '
        'ViewSingleExampleOfCorrelationToolStripMenuItem
        '
        Me.ViewSingleExampleOfCorrelationToolStripMenuItem.Name = "ViewSingleExampleOfCorrelationToolStripMenuItem"
        Me.ViewSingleExampleOfCorrelationToolStripMenuItem.Size = New System.Drawing.Size(247, 22)
        Me.ViewSingleExampleOfCorrelationToolStripMenuItem.Text = "View single example of correlation"
        '
        'NeiTestToolStripMenuItem
        '
        Me.NeiTestToolStripMenuItem.Name = "NeiTestToolStripMenuItem"
        Me.NeiTestToolStripMenuItem.Size = New System.Drawing.Size(247, 22)
        Me.NeiTestToolStripMenuItem.Text = "Nei test"
        '
        'WCTMISVsCLAToolStripMenuItem
        '
        Me.WCTMISVsCLAToolStripMenuItem.Name = "WCTMISVsCLAToolStripMenuItem"
        Me.WCTMISVsCLAToolStripMenuItem.Size = New System.Drawing.Size(247, 22)
        Me.WCTMISVsCLAToolStripMenuItem.Text = "WCT: MIS vs CLA"
        '
        'AscertainmentToolStripMenuItem
        '
        Me.AscertainmentToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.SimulateBiasedSNPsToolStripMenuItem})
        Me.AscertainmentToolStripMenuItem.Name = "AscertainmentToolStripMenuItem"
        Me.AscertainmentToolStripMenuItem.Size = New System.Drawing.Size(88, 20)
        Me.AscertainmentToolStripMenuItem.Text = "Ascertainment"
        '
        'SimulateBiasedSNPsToolStripMenuItem
        '
        Me.SimulateBiasedSNPsToolStripMenuItem.Name = "SimulateBiasedSNPsToolStripMenuItem"
        Me.SimulateBiasedSNPsToolStripMenuItem.Size = New System.Drawing.Size(186, 22)
        Me.SimulateBiasedSNPsToolStripMenuItem.Text = "Simulate biased SNPs"
        '
        'CalculateGeneticDistancesToolStripMenuItem
        '
        Me.CalculateGeneticDistancesToolStripMenuItem.Name = "CalculateGeneticDistancesToolStripMenuItem"
        Me.CalculateGeneticDistancesToolStripMenuItem.Size = New System.Drawing.Size(283, 22)
        Me.CalculateGeneticDistancesToolStripMenuItem.Text = "Calculate genetic distances"
        '
        'frmTreeFitMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(792, 573)
        Me.Controls.Add(Me.tabsTreeFit)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "frmTreeFitMain"
        Me.Text = "TreeFit 1.2"
        Me.tabsTreeFit.ResumeLayout(False)
        Me.tabInput.ResumeLayout(False)
        Me.tabOutput.ResumeLayout(False)
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tabsTreeFit As System.Windows.Forms.TabControl
    Friend WithEvents tabInput As System.Windows.Forms.TabPage
    Friend WithEvents rtbInput As System.Windows.Forms.RichTextBox
    Friend WithEvents tabOutput As System.Windows.Forms.TabPage
    Friend WithEvents rtbOutput As System.Windows.Forms.RichTextBox
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenGENEPOPFileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CloseDataToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EditToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AnalysisToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ResearchToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BiasSimulationToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SampleSizeVsNLociToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ViewSingleExampleOfCorrelationToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NeiTestToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents WCTMISVsCLAToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MakeATreeviewFileOfTheTreeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AscertainmentToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SimulateBiasedSNPsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ViewBranchLengthsInTreeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CalculateR2ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EstimateBootstrapSupportForTheTreeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CalculateGeneticDistancesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

End Class
