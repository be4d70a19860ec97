<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmWhichLociHaveNull
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents chkAllLoci As System.Windows.Forms.CheckedListBox

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'Usage notes: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cmdOK = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.chkAllLoci = New System.Windows.Forms.CheckedListBox
        Me.SuspendLayout()
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(216, 16)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(64, 32)
        Me.cmdOK.TabIndex = 4
        Me.cmdOK.Text = "OK"
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(216, 64)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(64, 32)
        Me.cmdCancel.TabIndex = 5
        Me.cmdCancel.Text = "Cancel"
        '
        'chkAllLoci
        '
        Me.chkAllLoci.CheckOnClick = True
        Me.chkAllLoci.Location = New System.Drawing.Point(16, 16)
        Me.chkAllLoci.Name = "chkAllLoci"
        Me.chkAllLoci.Size = New System.Drawing.Size(160, 304)
        Me.chkAllLoci.TabIndex = 10
        '
        'frmWhichLociHaveNull
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(304, 333)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.chkAllLoci, Me.cmdCancel, Me.cmdOK})
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(312, 360)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(312, 360)
        Me.Name = "frmWhichLociHaveNull"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Which loci have null alleles?"
        Me.ResumeLayout(False)

    End Sub

End Class
