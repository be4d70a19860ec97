''' <summary>
''' Dialog that records the chosen tree-building method in the public TreeAlgorithm field, which the
''' caller reads after the dialog closes. The field is empty after loading, "UPGMA" or "NJ" from the
''' radio handlers, which fire on check and uncheck alike, and "NONE" after Cancel; OK only closes
''' the dialog.
''' </summary>
Public Class frmChooseTreeBuildingAlgorithm

    Public TreeAlgorithm As String

    Private Sub frmChooseTreeBuildingAlgorithm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        TreeAlgorithm = ""
    End Sub

    Private Sub radUPGMA_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles radUPGMA.CheckedChanged
        TreeAlgorithm = "UPGMA"

    End Sub

    Private Sub radNJ_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles radNJ.CheckedChanged
        TreeAlgorithm = "NJ"

    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        TreeAlgorithm = "NONE"
        Me.Close()
    End Sub
End Class
