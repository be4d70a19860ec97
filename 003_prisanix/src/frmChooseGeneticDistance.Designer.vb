<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmChooseGeneticDistance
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
        Me.cmdOK = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.radDs = New System.Windows.Forms.RadioButton
        Me.radDa = New System.Windows.Forms.RadioButton
        Me.radDc = New System.Windows.Forms.RadioButton
        Me.radTheta = New System.Windows.Forms.RadioButton
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(350, 50)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(80, 40)
        Me.cmdOK.TabIndex = 1
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(350, 114)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(80, 40)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.radDs)
        Me.GroupBox2.Controls.Add(Me.radDa)
        Me.GroupBox2.Controls.Add(Me.radDc)
        Me.GroupBox2.Controls.Add(Me.radTheta)
        Me.GroupBox2.Location = New System.Drawing.Point(41, 23)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(268, 155)
        Me.GroupBox2.TabIndex = 6
        Me.GroupBox2.TabStop = False
        '
        'radDs
        '
        Me.radDs.AutoSize = True
        Me.radDs.Location = New System.Drawing.Point(18, 55)
        Me.radDs.Name = "radDs"
        Me.radDs.Size = New System.Drawing.Size(90, 17)
        Me.radDs.TabIndex = 3
        Me.radDs.TabStop = True
        Me.radDs.Text = "Ds (Nei 1978)"
        Me.radDs.UseVisualStyleBackColor = True
        '
        'radDa
        '
        Me.radDa.AutoSize = True
        Me.radDa.Location = New System.Drawing.Point(18, 85)
        Me.radDa.Name = "radDa"
        Me.radDa.Size = New System.Drawing.Size(91, 17)
        Me.radDa.TabIndex = 2
        Me.radDa.TabStop = True
        Me.radDa.Text = "Da (Nei 1987)"
        Me.radDa.UseVisualStyleBackColor = True
        '
        'radDc
        '
        Me.radDc.AutoSize = True
        Me.radDc.Location = New System.Drawing.Point(18, 115)
        Me.radDc.Name = "radDc"
        Me.radDc.Size = New System.Drawing.Size(142, 17)
        Me.radDc.TabIndex = 1
        Me.radDc.TabStop = True
        Me.radDc.Text = "Dc (Cavalli-Sforza 1967) "
        Me.radDc.UseVisualStyleBackColor = True
        '
        'radTheta
        '
        Me.radTheta.AutoSize = True
        Me.radTheta.Location = New System.Drawing.Point(18, 25)
        Me.radTheta.Name = "radTheta"
        Me.radTheta.Size = New System.Drawing.Size(189, 17)
        Me.radTheta.TabIndex = 0
        Me.radTheta.TabStop = True
        Me.radTheta.Text = "Theta (Weir and Cockerham 1984)"
        Me.radTheta.UseVisualStyleBackColor = True
        '
        'frmChooseGeneticDistance
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(492, 206)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Name = "frmChooseGeneticDistance"
        Me.Text = "Choose a genetic distance"
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents radDs As System.Windows.Forms.RadioButton
    Friend WithEvents radDa As System.Windows.Forms.RadioButton
    Friend WithEvents radDc As System.Windows.Forms.RadioButton
    Friend WithEvents radTheta As System.Windows.Forms.RadioButton
End Class
