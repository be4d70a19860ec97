Partial Class frmGenotypeViewer
    Inherits System.Windows.Forms.Form

    Friend WithEvents rtbInput As System.Windows.Forms.RichTextBox
    Friend WithEvents tabInput As System.Windows.Forms.TabPage
    Friend WithEvents tabHObsHexp As System.Windows.Forms.TabPage
    Friend WithEvents rtbHeterozygosity As System.Windows.Forms.RichTextBox
    Friend WithEvents tabFst As System.Windows.Forms.TabPage
    Friend WithEvents menuOpenGENEPOP As System.Windows.Forms.MenuItem
    Friend WithEvents tabNAlleles As System.Windows.Forms.TabPage
    Friend WithEvents tabSampleSizes As System.Windows.Forms.TabPage
    Friend WithEvents tabAlleleCounts As System.Windows.Forms.TabPage
    Friend WithEvents MainMenu As System.Windows.Forms.MainMenu
    Friend WithEvents menuCopy As System.Windows.Forms.MenuItem
    Friend WithEvents tabAlleleFreqs As System.Windows.Forms.TabPage
    Friend WithEvents rtbAlleleCounts As System.Windows.Forms.RichTextBox
    Friend WithEvents rtbSampleSizes As System.Windows.Forms.RichTextBox
    Friend WithEvents menuFile As System.Windows.Forms.MenuItem
    Friend WithEvents rtbAlleles As System.Windows.Forms.RichTextBox
    Friend WithEvents rtbFst As System.Windows.Forms.RichTextBox
    Friend WithEvents rtbAlleleFreqs As System.Windows.Forms.RichTextBox
    Friend WithEvents menuEdit As System.Windows.Forms.MenuItem
    Friend WithEvents tabsGenotypeViewer As System.Windows.Forms.TabControl
    Friend WithEvents tabMissingData As System.Windows.Forms.TabPage
    Friend WithEvents rtbMissingData As System.Windows.Forms.RichTextBox

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.tabsGenotypeViewer = New System.Windows.Forms.TabControl
        Me.tabInput = New System.Windows.Forms.TabPage
        Me.rtbInput = New System.Windows.Forms.RichTextBox
        Me.tabSampleSizes = New System.Windows.Forms.TabPage
        Me.rtbSampleSizes = New System.Windows.Forms.RichTextBox
        Me.tabAlleleCounts = New System.Windows.Forms.TabPage
        Me.rtbAlleleCounts = New System.Windows.Forms.RichTextBox
        Me.tabAlleleFreqs = New System.Windows.Forms.TabPage
        Me.rtbAlleleFreqs = New System.Windows.Forms.RichTextBox
        Me.tabNAlleles = New System.Windows.Forms.TabPage
        Me.rtbAlleles = New System.Windows.Forms.RichTextBox
        Me.tabHObsHexp = New System.Windows.Forms.TabPage
        Me.rtbHeterozygosity = New System.Windows.Forms.RichTextBox
        Me.tabFst = New System.Windows.Forms.TabPage
        Me.rtbFst = New System.Windows.Forms.RichTextBox
        Me.tabMissingData = New System.Windows.Forms.TabPage
        Me.rtbMissingData = New System.Windows.Forms.RichTextBox
        Me.MainMenu = New System.Windows.Forms.MainMenu
        Me.menuFile = New System.Windows.Forms.MenuItem
        Me.menuOpenGENEPOP = New System.Windows.Forms.MenuItem
        Me.menuEdit = New System.Windows.Forms.MenuItem
        Me.menuCopy = New System.Windows.Forms.MenuItem
        Me.tabsGenotypeViewer.SuspendLayout()
        Me.tabInput.SuspendLayout()
        Me.tabSampleSizes.SuspendLayout()
        Me.tabAlleleCounts.SuspendLayout()
        Me.tabAlleleFreqs.SuspendLayout()
        Me.tabNAlleles.SuspendLayout()
        Me.tabHObsHexp.SuspendLayout()
        Me.tabFst.SuspendLayout()
        Me.tabMissingData.SuspendLayout()
        Me.SuspendLayout()
        '
        'tabsGenotypeViewer
        '
        Me.tabsGenotypeViewer.Controls.AddRange(New System.Windows.Forms.Control() {Me.tabInput, Me.tabSampleSizes, Me.tabAlleleCounts, Me.tabAlleleFreqs, Me.tabNAlleles, Me.tabHObsHexp, Me.tabFst, Me.tabMissingData})
        Me.tabsGenotypeViewer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabsGenotypeViewer.Location = New System.Drawing.Point(20, 20)
        Me.tabsGenotypeViewer.Name = "tabsGenotypeViewer"
        Me.tabsGenotypeViewer.SelectedIndex = 0
        Me.tabsGenotypeViewer.Size = New System.Drawing.Size(552, 381)
        Me.tabsGenotypeViewer.TabIndex = 0
        '
        'tabInput
        '
        Me.tabInput.Controls.AddRange(New System.Windows.Forms.Control() {Me.rtbInput})
        Me.tabInput.Location = New System.Drawing.Point(4, 22)
        Me.tabInput.Name = "tabInput"
        Me.tabInput.Size = New System.Drawing.Size(544, 355)
        Me.tabInput.TabIndex = 0
        Me.tabInput.Text = "Genotypes"
        '
        'rtbInput
        '
        Me.rtbInput.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtbInput.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtbInput.Name = "rtbInput"
        Me.rtbInput.Size = New System.Drawing.Size(544, 355)
        Me.rtbInput.TabIndex = 0
        Me.rtbInput.TabStop = False
        Me.rtbInput.Text = ""
        Me.rtbInput.WordWrap = False
        '
        'tabSampleSizes
        '
        Me.tabSampleSizes.Controls.AddRange(New System.Windows.Forms.Control() {Me.rtbSampleSizes})
        Me.tabSampleSizes.Location = New System.Drawing.Point(4, 22)
        Me.tabSampleSizes.Name = "tabSampleSizes"
        Me.tabSampleSizes.Size = New System.Drawing.Size(544, 355)
        Me.tabSampleSizes.TabIndex = 4
        Me.tabSampleSizes.Text = "Sample Sizes"
        '
        'rtbSampleSizes
        '
        Me.rtbSampleSizes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtbSampleSizes.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtbSampleSizes.Name = "rtbSampleSizes"
        Me.rtbSampleSizes.Size = New System.Drawing.Size(544, 355)
        Me.rtbSampleSizes.TabIndex = 1
        Me.rtbSampleSizes.TabStop = False
        Me.rtbSampleSizes.Text = ""
        Me.rtbSampleSizes.WordWrap = False
        '
        'tabAlleleCounts
        '
        Me.tabAlleleCounts.Controls.AddRange(New System.Windows.Forms.Control() {Me.rtbAlleleCounts})
        Me.tabAlleleCounts.Location = New System.Drawing.Point(4, 22)
        Me.tabAlleleCounts.Name = "tabAlleleCounts"
        Me.tabAlleleCounts.Size = New System.Drawing.Size(544, 355)
        Me.tabAlleleCounts.TabIndex = 5
        Me.tabAlleleCounts.Text = "Allele Counts"
        '
        'rtbAlleleCounts
        '
        Me.rtbAlleleCounts.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtbAlleleCounts.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtbAlleleCounts.Name = "rtbAlleleCounts"
        Me.rtbAlleleCounts.Size = New System.Drawing.Size(544, 355)
        Me.rtbAlleleCounts.TabIndex = 1
        Me.rtbAlleleCounts.TabStop = False
        Me.rtbAlleleCounts.Text = ""
        Me.rtbAlleleCounts.WordWrap = False
        '
        'tabAlleleFreqs
        '
        Me.tabAlleleFreqs.Controls.AddRange(New System.Windows.Forms.Control() {Me.rtbAlleleFreqs})
        Me.tabAlleleFreqs.Location = New System.Drawing.Point(4, 22)
        Me.tabAlleleFreqs.Name = "tabAlleleFreqs"
        Me.tabAlleleFreqs.Size = New System.Drawing.Size(544, 355)
        Me.tabAlleleFreqs.TabIndex = 6
        Me.tabAlleleFreqs.Text = "Allele Frequencies"
        '
        'rtbAlleleFreqs
        '
        Me.rtbAlleleFreqs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtbAlleleFreqs.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtbAlleleFreqs.Name = "rtbAlleleFreqs"
        Me.rtbAlleleFreqs.Size = New System.Drawing.Size(544, 355)
        Me.rtbAlleleFreqs.TabIndex = 1
        Me.rtbAlleleFreqs.TabStop = False
        Me.rtbAlleleFreqs.Text = ""
        Me.rtbAlleleFreqs.WordWrap = False
        '
        'tabNAlleles
        '
        Me.tabNAlleles.Controls.AddRange(New System.Windows.Forms.Control() {Me.rtbAlleles})
        Me.tabNAlleles.Location = New System.Drawing.Point(4, 22)
        Me.tabNAlleles.Name = "tabNAlleles"
        Me.tabNAlleles.Size = New System.Drawing.Size(544, 355)
        Me.tabNAlleles.TabIndex = 3
        Me.tabNAlleles.Text = "Alleles"
        '
        'rtbAlleles
        '
        Me.rtbAlleles.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtbAlleles.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtbAlleles.Name = "rtbAlleles"
        Me.rtbAlleles.Size = New System.Drawing.Size(544, 355)
        Me.rtbAlleles.TabIndex = 1
        Me.rtbAlleles.TabStop = False
        Me.rtbAlleles.Text = ""
        Me.rtbAlleles.WordWrap = False
        '
        'tabHObsHexp
        '
        Me.tabHObsHexp.Controls.AddRange(New System.Windows.Forms.Control() {Me.rtbHeterozygosity})
        Me.tabHObsHexp.Location = New System.Drawing.Point(4, 22)
        Me.tabHObsHexp.Name = "tabHObsHexp"
        Me.tabHObsHexp.Size = New System.Drawing.Size(544, 355)
        Me.tabHObsHexp.TabIndex = 1
        Me.tabHObsHexp.Text = "Heterozygosity"
        '
        'rtbHeterozygosity
        '
        Me.rtbHeterozygosity.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtbHeterozygosity.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtbHeterozygosity.Name = "rtbHeterozygosity"
        Me.rtbHeterozygosity.Size = New System.Drawing.Size(544, 355)
        Me.rtbHeterozygosity.TabIndex = 1
        Me.rtbHeterozygosity.Text = ""
        Me.rtbHeterozygosity.WordWrap = False
        '
        'tabFst
        '
        Me.tabFst.Controls.AddRange(New System.Windows.Forms.Control() {Me.rtbFst})
        Me.tabFst.Location = New System.Drawing.Point(4, 22)
        Me.tabFst.Name = "tabFst"
        Me.tabFst.Size = New System.Drawing.Size(544, 355)
        Me.tabFst.TabIndex = 2
        Me.tabFst.Text = "Fst"
        '
        'rtbFst
        '
        Me.rtbFst.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtbFst.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtbFst.Name = "rtbFst"
        Me.rtbFst.Size = New System.Drawing.Size(544, 355)
        Me.rtbFst.TabIndex = 1
        Me.rtbFst.TabStop = False
        Me.rtbFst.Text = ""
        Me.rtbFst.WordWrap = False
        '
        'tabMissingData
        '
        Me.tabMissingData.Controls.AddRange(New System.Windows.Forms.Control() {Me.rtbMissingData})
        Me.tabMissingData.Location = New System.Drawing.Point(4, 22)
        Me.tabMissingData.Name = "tabMissingData"
        Me.tabMissingData.Size = New System.Drawing.Size(544, 355)
        Me.tabMissingData.TabIndex = 7
        Me.tabMissingData.Text = "Missing Data"
        '
        'rtbMissingData
        '
        Me.rtbMissingData.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtbMissingData.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtbMissingData.Name = "rtbMissingData"
        Me.rtbMissingData.Size = New System.Drawing.Size(544, 355)
        Me.rtbMissingData.TabIndex = 2
        Me.rtbMissingData.TabStop = False
        Me.rtbMissingData.Text = ""
        Me.rtbMissingData.WordWrap = False
        '
        'MainMenu
        '
        Me.MainMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.menuFile, Me.menuEdit})
        '
        'menuFile
        '
        Me.menuFile.Index = 0
        Me.menuFile.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.menuOpenGENEPOP})
        Me.menuFile.Text = "File"
        '
        'menuOpenGENEPOP
        '
        Me.menuOpenGENEPOP.Index = 0
        Me.menuOpenGENEPOP.Text = "Open GENEPOP file"
        '
        'menuEdit
        '
        Me.menuEdit.Index = 1
        Me.menuEdit.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.menuCopy})
        Me.menuEdit.Text = "Edit"
        '
        'menuCopy
        '
        Me.menuCopy.Index = 0
        Me.menuCopy.Text = "Copy"
        '
        'frmGenotypeViewer
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(592, 421)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.tabsGenotypeViewer})
        Me.DockPadding.All = 20
        Me.Menu = Me.MainMenu
        Me.Name = "frmGenotypeViewer"
        Me.Text = "Genotype Viewer"
        Me.tabsGenotypeViewer.ResumeLayout(False)
        Me.tabInput.ResumeLayout(False)
        Me.tabSampleSizes.ResumeLayout(False)
        Me.tabAlleleCounts.ResumeLayout(False)
        Me.tabAlleleFreqs.ResumeLayout(False)
        Me.tabNAlleles.ResumeLayout(False)
        Me.tabHObsHexp.ResumeLayout(False)
        Me.tabFst.ResumeLayout(False)
        Me.tabMissingData.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
