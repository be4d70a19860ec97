''' <summary>
''' 002 Genotype Viewer: File > Open fills every tab from these calls, in the handler's order.
''' </summary>
Public Class GenotypeViewerTests

    <Fact>
    Public Sub OpenGenepopFile_FillsEveryTab()
        Dim Data As CGenotypesInSamples = ReadTwoPopFile()

        ' Individuals with at least one allele at each locus; a3 has none at L2.
        Dim SampleSizes() As String = Lines(Data.SampleSizesToString)
        Assert.Equal("a1" & vbTab & "3    " & vbTab & "3    " & vbTab & "2", SampleSizes(2))
        Assert.Equal("b1" & vbTab & "2    " & vbTab & "2    " & vbTab & "2", SampleSizes(3))

        Dim Missing() As String = Lines(Data.MissingDataCountsToString)
        Assert.Equal("a1" & vbTab & "-    " & vbTab & "1", Missing(1))
        Assert.Equal("b1" & vbTab & "-    " & vbTab & "-", Missing(2))

        Dim Alleles() As String = Lines(Data.AlleleListToString)
        Assert.Equal("L1   " & vbTab & "(3)" & vbTab & "1  2  3", Alleles(1))
        Assert.Equal("L2   " & vbTab & "(2)" & vbTab & "1  2", Alleles(2))

        ' Hexp = (1 - sum p^2) * n / (n - 1): a1 0.5 * 6/5 = 0.60 and 0.375 * 4/3 = 0.50; b1 0.50
        ' and 0; the mean of the four is 0.40.
        Dim Hexp() As String = Lines(Data.HexpToString)
        Assert.Equal("a1" & vbTab & "0.60 " & vbTab & "0.50 " & vbTab & vbTab & "0.55", Hexp(1))
        Assert.Equal("b1" & vbTab & "0.50 " & vbTab & "0.00 " & vbTab & vbTab & "0.25", Hexp(2))
        Assert.Equal("Avg across all populations and loci: 0.4000", Hexp(4))

        Dim Counts() As String = Lines(Data.AlleleCountsToString)
        Assert.Equal("a1         3     3     0", Counts(2))
        Assert.Equal("b1         4     0", Counts(7))

        Dim Frequencies() As String = Lines(Data.AlleleFrequenciesToString)
        Assert.Equal("b1" & vbTab & "0.25" & vbTab & "0.00" & vbTab & "0.75", Frequencies(3))
        Assert.Equal("a1" & vbTab & "0.25" & vbTab & "0.75", Frequencies(6))

        Dim Fst() As String = Lines(Data.ThetaWCPairwiseToString)
        Assert.Equal("b1" & vbTab & "0.4685", Fst(2))
        Assert.Equal("Overall theta = 0.4685", Fst(3))
    End Sub

    <Fact>
    Public Sub OpenGenepopFile_LeavesOutALocusWhereAPopulationHasOneGeneCopy()
        ' b1 has one gene copy at L1, where Hexp * n / (n - 1) is undefined. The rest: a1 0.50 at
        ' both loci, b1 0.67 at L2; so L1 averages 0.50, L2 0.5833 and all cells 0.5556.
        Dim Data As New CGenotypesInSamples
        Assert.True(Data.ReadGENEPOPFile(WriteTempFile("Test data", "L1, L2", "POP", "a1, 0102 0101", "a2, 0101 0102",
                                                       "POP", "b1, 0100 0102", "b2, 0000 0102")))
        Dim Hexp() As String = Lines(Data.HexpToString)
        Assert.Equal("Avg" & vbTab & "0.5000" & vbTab & "0.5833", Hexp(3))
        Assert.Equal("Avg across all populations and loci: 0.5556", Hexp(4))
        ' b1 has no complete genotype at L1, so theta rests on L2, where both samples give a = 0.
        Dim Fst() As String = Lines(Data.ThetaWCPairwiseToString)
        Assert.Equal("b1" & vbTab & "0.0000", Fst(2))
        Assert.Equal("Overall theta = 0.0000", Fst(3))
    End Sub

End Class
