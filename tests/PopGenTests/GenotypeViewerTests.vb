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

End Class
