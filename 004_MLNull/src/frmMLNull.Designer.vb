Partial Class frmMLNull
    Inherits System.Windows.Forms.Form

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
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents menuFile As System.Windows.Forms.MenuItem
    Friend WithEvents menuEdit As System.Windows.Forms.MenuItem
    Friend WithEvents tabsData As System.Windows.Forms.TabControl
    Friend WithEvents tabGenotypes As System.Windows.Forms.TabPage
    Friend WithEvents rtbGenotypes As System.Windows.Forms.RichTextBox
    Friend WithEvents menuCopy As System.Windows.Forms.MenuItem
    Friend WithEvents menuOpen As System.Windows.Forms.MenuItem
    Friend WithEvents menuClose As System.Windows.Forms.MenuItem
    Friend WithEvents rtbNulls As System.Windows.Forms.RichTextBox
    Friend WithEvents menuNulls As System.Windows.Forms.MenuItem
    Friend WithEvents menuSampleSizes As System.Windows.Forms.MenuItem
    Friend WithEvents menuAlleleList As System.Windows.Forms.MenuItem
    Friend WithEvents menuObservedAlleleFreqs As System.Windows.Forms.MenuItem
    Friend WithEvents menuSpecifyLociWithNulls As System.Windows.Forms.MenuItem
    Friend WithEvents menuHWTest As System.Windows.Forms.MenuItem
    Friend WithEvents tabNulls As System.Windows.Forms.TabPage
    Friend WithEvents rtbGeneral As System.Windows.Forms.RichTextBox
    Friend WithEvents tabGeneral As System.Windows.Forms.TabPage
    Friend WithEvents menuEstimateNullFrequency As System.Windows.Forms.MenuItem
    Friend WithEvents menuGeneral As System.Windows.Forms.MenuItem
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.menuFile = New System.Windows.Forms.MenuItem
        Me.menuOpen = New System.Windows.Forms.MenuItem
        Me.menuClose = New System.Windows.Forms.MenuItem
        Me.menuEdit = New System.Windows.Forms.MenuItem
        Me.menuCopy = New System.Windows.Forms.MenuItem
        Me.menuGeneral = New System.Windows.Forms.MenuItem
        Me.menuSampleSizes = New System.Windows.Forms.MenuItem
        Me.menuAlleleList = New System.Windows.Forms.MenuItem
        Me.menuObservedAlleleFreqs = New System.Windows.Forms.MenuItem
        Me.menuNulls = New System.Windows.Forms.MenuItem
        Me.menuHWTest = New System.Windows.Forms.MenuItem
        Me.menuSpecifyLociWithNulls = New System.Windows.Forms.MenuItem
        Me.menuEstimateNullFrequency = New System.Windows.Forms.MenuItem
        Me.tabsData = New System.Windows.Forms.TabControl
        Me.tabGenotypes = New System.Windows.Forms.TabPage
        Me.rtbGenotypes = New System.Windows.Forms.RichTextBox
        Me.tabGeneral = New System.Windows.Forms.TabPage
        Me.rtbGeneral = New System.Windows.Forms.RichTextBox
        Me.tabNulls = New System.Windows.Forms.TabPage
        Me.rtbNulls = New System.Windows.Forms.RichTextBox
        Me.tabsData.SuspendLayout()
        Me.tabGenotypes.SuspendLayout()
        Me.tabGeneral.SuspendLayout()
        Me.tabNulls.SuspendLayout()
        Me.SuspendLayout()
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.menuFile, Me.menuEdit, Me.menuGeneral, Me.menuNulls})
        '
        'menuFile
        '
        Me.menuFile.Index = 0
        Me.menuFile.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.menuOpen, Me.menuClose})
        Me.menuFile.Text = "File"
        '
        'menuOpen
        '
        Me.menuOpen.Index = 0
        Me.menuOpen.Text = "Open"
        '
        'menuClose
        '
        Me.menuClose.Index = 1
        Me.menuClose.Text = "Close"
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
        'menuGeneral
        '
        Me.menuGeneral.Index = 2
        Me.menuGeneral.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.menuSampleSizes, Me.menuAlleleList, Me.menuObservedAlleleFreqs})
        Me.menuGeneral.Text = "Summary"
        '
        'menuSampleSizes
        '
        Me.menuSampleSizes.Index = 0
        Me.menuSampleSizes.Text = "Sample sizes"
        '
        'menuAlleleList
        '
        Me.menuAlleleList.Index = 1
        Me.menuAlleleList.Text = "List of alleles at each locus"
        '
        'menuObservedAlleleFreqs
        '
        Me.menuObservedAlleleFreqs.Index = 2
        Me.menuObservedAlleleFreqs.Text = "Allele Frequencies OBSERVED"
        '
        'menuNulls
        '
        Me.menuNulls.Index = 3
        Me.menuNulls.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.menuHWTest, Me.menuSpecifyLociWithNulls, Me.menuEstimateNullFrequency})
        Me.menuNulls.Text = "Nulls"
        '
        'menuHWTest
        '
        Me.menuHWTest.Index = 0
        Me.menuHWTest.Text = "Hardy-Weinberg test for excess homozygotes"
        '
        'menuSpecifyLociWithNulls
        '
        Me.menuSpecifyLociWithNulls.Index = 1
        Me.menuSpecifyLociWithNulls.Text = "Specify which loci have null alleles"
        '
        'menuEstimateNullFrequency
        '
        Me.menuEstimateNullFrequency.Index = 2
        Me.menuEstimateNullFrequency.Text = "Estimate allele frequecies with NULL allele PRESENT"
        '
        'tabsData
        '
        Me.tabsData.Controls.AddRange(New System.Windows.Forms.Control() {Me.tabGenotypes, Me.tabGeneral, Me.tabNulls})
        Me.tabsData.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabsData.ItemSize = New System.Drawing.Size(67, 18)
        Me.tabsData.Location = New System.Drawing.Point(20, 20)
        Me.tabsData.Name = "tabsData"
        Me.tabsData.SelectedIndex = 0
        Me.tabsData.Size = New System.Drawing.Size(622, 553)
        Me.tabsData.TabIndex = 17
        Me.tabsData.TabStop = False
        '
        'tabGenotypes
        '
        Me.tabGenotypes.Controls.AddRange(New System.Windows.Forms.Control() {Me.rtbGenotypes})
        Me.tabGenotypes.Location = New System.Drawing.Point(4, 22)
        Me.tabGenotypes.Name = "tabGenotypes"
        Me.tabGenotypes.Size = New System.Drawing.Size(614, 527)
        Me.tabGenotypes.TabIndex = 16
        Me.tabGenotypes.Text = "Genotypes"
        '
        'rtbGenotypes
        '
        Me.rtbGenotypes.AcceptsTab = True
        Me.rtbGenotypes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtbGenotypes.Font = New System.Drawing.Font("Lucida Console", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtbGenotypes.Name = "rtbGenotypes"
        Me.rtbGenotypes.Size = New System.Drawing.Size(614, 527)
        Me.rtbGenotypes.TabIndex = 0
        Me.rtbGenotypes.TabStop = False
        Me.rtbGenotypes.Text = ""
        Me.rtbGenotypes.WordWrap = False
        '
        'tabGeneral
        '
        Me.tabGeneral.Controls.AddRange(New System.Windows.Forms.Control() {Me.rtbGeneral})
        Me.tabGeneral.Location = New System.Drawing.Point(4, 22)
        Me.tabGeneral.Name = "tabGeneral"
        Me.tabGeneral.Size = New System.Drawing.Size(614, 527)
        Me.tabGeneral.TabIndex = 22
        Me.tabGeneral.Text = "Summary"
        '
        'rtbGeneral
        '
        Me.rtbGeneral.AcceptsTab = True
        Me.rtbGeneral.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtbGeneral.Font = New System.Drawing.Font("Lucida Console", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtbGeneral.Name = "rtbGeneral"
        Me.rtbGeneral.Size = New System.Drawing.Size(614, 527)
        Me.rtbGeneral.TabIndex = 3
        Me.rtbGeneral.TabStop = False
        Me.rtbGeneral.Text = ""
        Me.rtbGeneral.WordWrap = False
        '
        'tabNulls
        '
        Me.tabNulls.Controls.AddRange(New System.Windows.Forms.Control() {Me.rtbNulls})
        Me.tabNulls.Location = New System.Drawing.Point(4, 22)
        Me.tabNulls.Name = "tabNulls"
        Me.tabNulls.Size = New System.Drawing.Size(614, 527)
        Me.tabNulls.TabIndex = 21
        Me.tabNulls.Text = "Nulls"
        '
        'rtbNulls
        '
        Me.rtbNulls.AcceptsTab = True
        Me.rtbNulls.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtbNulls.Font = New System.Drawing.Font("Lucida Console", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rtbNulls.Name = "rtbNulls"
        Me.rtbNulls.Size = New System.Drawing.Size(614, 527)
        Me.rtbNulls.TabIndex = 2
        Me.rtbNulls.TabStop = False
        Me.rtbNulls.Text = ""
        Me.rtbNulls.WordWrap = False
        '
        'frmMLNull
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(662, 593)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.tabsData})
        Me.DockPadding.Bottom = 20
        Me.DockPadding.Left = 20
        Me.DockPadding.Right = 20
        Me.DockPadding.Top = 20
        Me.Menu = Me.MainMenu1
        Me.MinimumSize = New System.Drawing.Size(670, 620)
        Me.Name = "frmMLNull"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "ML-Null"
        Me.tabsData.ResumeLayout(False)
        Me.tabGenotypes.ResumeLayout(False)
        Me.tabGeneral.ResumeLayout(False)
        Me.tabNulls.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
