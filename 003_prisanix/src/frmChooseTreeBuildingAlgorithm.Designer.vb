<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmChooseTreeBuildingAlgorithm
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
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdOK = New System.Windows.Forms.Button
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.radNJ = New System.Windows.Forms.RadioButton
        Me.radUPGMA = New System.Windows.Forms.RadioButton
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(354, 110)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(80, 40)
        Me.cmdCancel.TabIndex = 4
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(354, 46)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(80, 40)
        Me.cmdOK.TabIndex = 3
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.radNJ)
        Me.GroupBox1.Controls.Add(Me.radUPGMA)
        Me.GroupBox1.Location = New System.Drawing.Point(39, 46)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(268, 104)
        Me.GroupBox1.TabIndex = 5
        Me.GroupBox1.TabStop = False
        '
        'radNJ
        '
        Me.radNJ.AutoSize = True
        Me.radNJ.Location = New System.Drawing.Point(18, 55)
        Me.radNJ.Name = "radNJ"
        Me.radNJ.Size = New System.Drawing.Size(104, 17)
        Me.radNJ.TabIndex = 3
        Me.radNJ.TabStop = True
        Me.radNJ.Text = "Neighbor-Joining"
        Me.radNJ.UseVisualStyleBackColor = True
        '
        'radUPGMA
        '
        Me.radUPGMA.AutoSize = True
        Me.radUPGMA.Location = New System.Drawing.Point(18, 20)
        Me.radUPGMA.Name = "radUPGMA"
        Me.radUPGMA.Size = New System.Drawing.Size(64, 17)
        Me.radUPGMA.TabIndex = 0
        Me.radUPGMA.TabStop = True
        Me.radUPGMA.Text = "UPGMA"
        Me.radUPGMA.UseVisualStyleBackColor = True
        '
        'frmChooseTreeBuildingAlgorithm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(492, 204)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Name = "frmChooseTreeBuildingAlgorithm"
        Me.Text = "Choose an algorithm to build a tree"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents radNJ As System.Windows.Forms.RadioButton
    Friend WithEvents radUPGMA As System.Windows.Forms.RadioButton
End Class
