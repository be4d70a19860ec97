''' <summary>
''' Genetic distance choices and the allele-sharing measure used by CGenotypesInSamples.
''' </summary>
Public Module PopulationGenetics

    Public Enum GeneticDistanceID
        NoneSelected
        ThetaWC
        Ds
        Da
        Dc
        _Future3
        _Future4
    End Enum

    ''' <summary>
    ''' Shows frmChooseGeneticDistance modally. Cancel, closing the window or OK with no choice
    ''' give NoneSelected.
    ''' </summary>
    Public Function DistanceIDSelectedByUser() As GeneticDistanceID
        Using frm As New frmChooseGeneticDistance
            frm.ShowDialog()
            If Not frm.blnOK Then Return GeneticDistanceID.NoneSelected
            Return frm.GeneticDistanceSelected
        End Using
    End Function

    ''' <summary>
    ''' The name frmChooseGeneticDistance shows for each distance.
    ''' </summary>
    Public Function DistanceIDToString(ByVal ID As GeneticDistanceID) As String
        Select Case ID
            Case GeneticDistanceID.ThetaWC
                Return "Theta (Weir and Cockerham 1984)"
            Case GeneticDistanceID.Ds
                Return "Ds (Nei 1978)"
            Case GeneticDistanceID.Da
                Return "Da (Nei 1987)"
            Case GeneticDistanceID.Dc
                Return "Dc (Cavalli-Sforza 1967)"
            Case Else
                Return ID.ToString
        End Select
    End Function

    ''' <summary>
    ''' Proportion of alleles two diploid genotypes (a11/a12 and a21/a22) share: the number of
    ''' alleles matched one to one, over 2. Example: 1/2 against 2/3 gives 0.5, 1/1 against 1/2
    ''' gives 0.5, 1/2 against 2/1 gives 1. intMethod is passed on by the callers; this measure is
    ''' the only one defined.
    ''' </summary>
    Public Function PAllelesShared(ByVal intMethod As Integer, ByVal a11 As Integer, ByVal a12 As Integer, _
                                   ByVal a21 As Integer, ByVal a22 As Integer) As Double
        Dim NShared As Integer
        If a11 = a21 Then
            NShared = 1
            If a12 = a22 Then NShared = 2
        ElseIf a11 = a22 Then
            NShared = 1
            If a12 = a21 Then NShared = 2
        ElseIf a12 = a21 Or a12 = a22 Then
            NShared = 1
        End If
        Return NShared / 2
    End Function

End Module
