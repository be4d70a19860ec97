' Loads genotype data from a GENEPOP text file and shows matrices of pairwise genetic distances
' between samples. Opening a file replaces the form-level mData object, which each analysis
' handler reads. Each analysis handler shows a message and stops if mData is still Nothing.
' Results are written to the output box and that tab is brought forward.
Option Explicit On

Imports prisanix

Public Class frmGeneticDistances

    ''' <summary>
    ''' Stays Nothing until the first open attempt, which the analysis handlers test for.
    ''' </summary>
    Dim mData As CGenotypesInSamples

    Private Sub FileToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FileToolStripMenuItem.Click

    End Sub

    Private Sub OpenGENEPOPFileToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OpenGENEPOPFileToolStripMenuItem.Click
        Dim fn As String

        fn = FileProcedures.Files_GetFileNameToOpen("GENEPOP file (*.txt) | *.txt", "Name of file to open?")
        ' Repaints the form after the file dialog closes, before the read that may take a while.
        Me.Refresh()

        ' A new object replaces earlier data before reading; if the read returns False the handler
        ' exits and the input box keeps its old text.
        mData = New CGenotypesInSamples()
        If Not mData.ReadGENEPOPFile(fn) Then Exit Sub

        ' Large files show only their name, not the full genotype listing; 2500 individuals, for
        ' example, gives just "name.txt open."
        If mData.NIndsTotal > 2000 Then
            Me.rtbInput.Text = fn & " open."
        Else
            Me.rtbInput.Text = mData.GenotypesToString
        End If
        tabsData.SelectedTab = tabInput
        Beep()

    End Sub

    Private Sub WeirAndCockerham1984ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WeirAndCockerham1984ToolStripMenuItem.Click
        If mData Is Nothing Then
            MessageBox.Show("You need to open some data first.", "Genotype Analysis", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Me.rtbOutput.Text = "Theta (Weir and Cockerham 1984)" & vbCrLf & vbCrLf & _
        mData.GeneticDistanceMatrixToString(mData.ThetaWCPairwise, False)
        tabsData.SelectedTab = tabOutput

    End Sub

    Private Sub Nei1978ToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Nei1978ToolStripMenuItem.Click
        If mData Is Nothing Then
            MessageBox.Show("You need to open some data first.", "Genotype Analysis", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Me.rtbOutput.Text = "Ds (Nei 1978)" & vbCrLf & vbCrLf & _
        mData.GeneticDistanceMatrixToString(mData.Ds, False)
        tabsData.SelectedTab = tabOutput
    End Sub

    Private Sub Nei1987DaToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Nei1987DaToolStripMenuItem.Click
        If mData Is Nothing Then
            MessageBox.Show("You need to open some data first.", "Genotype Analysis", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Me.rtbOutput.Text = "Da (Nei 1987)" & vbCrLf & vbCrLf & _
        mData.GeneticDistanceMatrixToString(mData.Da, False)
        tabsData.SelectedTab = tabOutput
    End Sub

    Private Sub CopyToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyToolStripMenuItem.Click

        ' Only the focused box is copied; if neither has focus, the clipboard is left as it was.
        If Me.ActiveControl Is rtbInput Then
            Clipboard.SetDataObject(rtbInput.SelectedText)
        End If

        If Me.ActiveControl Is rtbOutput Then
            Clipboard.SetDataObject(rtbOutput.SelectedText)
        End If

    End Sub
End Class
