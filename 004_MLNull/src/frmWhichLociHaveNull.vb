' Lists each locus of Data in a checked list, prechecked where Data.NullPresent is set. OK
' rebuilds this form's NullPresent from the checked boxes. Callers read blnOK after closing to
' tell OK from Cancel.
Imports prisanix

Public Class frmWhichLociHaveNull

    Public Data As GenotypesInSamples_WithNulls
    Public NLociWithNull As Integer
    Public NullPresent() As Boolean
    Public blnOK As Boolean

    Private Sub frmWhichLociHaveNulls_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim lngLocus As Integer
        For lngLocus = 0 To Data.NLoci - 1
            chkAllLoci.Items.Add(Data.LocusIDs(lngLocus))
            ' Items are added in locus order, so the item index equals lngLocus.
            If Data.NullPresent(lngLocus) Then chkAllLoci.SetItemChecked(lngLocus, True)
        Next lngLocus
        blnOK = False
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim lngI As Integer
        ' ReDim clears every flag to False, so only checked loci become True.
        ReDim NullPresent(Data.NLoci - 1)

        For Each lngI In chkAllLoci.CheckedIndices
            NullPresent(lngI) = True
        Next lngI

        blnOK = True
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        blnOK = False
        NLociWithNull = 0
        Me.Close()
    End Sub
End Class
