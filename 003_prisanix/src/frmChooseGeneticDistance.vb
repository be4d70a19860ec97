' Dialog whose caller reads two public fields after it closes. GeneticDistanceSelected is reset on
' load and then overwritten by whichever radio-button handler fired, and blnOK tells whether OK or
' Cancel closed the dialog.
Imports prisanix.ArrayProcedures
Imports prisanix.StringProcedures
Public Class frmChooseGeneticDistance
    ''' <summary>
    ''' Stays NoneSelected when no button is checked. Otherwise it holds the value set by the last
    ''' CheckedChanged handler that fired.
    ''' </summary>
    Public GeneticDistanceSelected As PopulationGenetics.GeneticDistanceID
    ''' <summary>
    ''' Only the two buttons set this field. Closing the window any other way leaves its earlier
    ''' value, which is False on a fresh instance, and Load does not reset it.
    ''' </summary>
    Public blnOK As Boolean
    Private Sub frmChooseGeneticDistance_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        GeneticDistanceSelected = PopulationGenetics.GeneticDistanceID.NoneSelected

    End Sub

    ''' <summary>
    ''' CheckedChanged also fires when a button is unchecked, and each handler writes its value
    ''' without testing Checked.
    ''' </summary>
    Private Sub radTheta_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles radTheta.CheckedChanged
        GeneticDistanceSelected = PopulationGenetics.GeneticDistanceID.ThetaWC
    End Sub

    Private Sub radDs_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles radDs.CheckedChanged
        GeneticDistanceSelected = PopulationGenetics.GeneticDistanceID.Ds
    End Sub

    Private Sub radDa_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles radDa.CheckedChanged
        GeneticDistanceSelected = PopulationGenetics.GeneticDistanceID.Da
    End Sub

    Private Sub radDc_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles radDc.CheckedChanged
        GeneticDistanceSelected = PopulationGenetics.GeneticDistanceID.Dc
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        blnOK = False
        Me.Close()
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        blnOK = True
        Me.Close()
    End Sub
End Class
