''' <summary>
''' 001 Genetic Distances: the calls each menu handler makes, on the two-population file. The
''' expected values were worked out by hand from the frequencies in TestFiles.
''' </summary>
Public Class GeneticDistancesTests

    <Fact>
    Public Sub OpenGenepopFile_ListsTheGenotypes()
        Dim Data As CGenotypesInSamples = ReadTwoPopFile()
        Assert.Equal(5, Data.NIndsTotal)
        Dim Shown() As String = Lines(Data.GenotypesToString)
        Assert.Equal("a1", Shown(0))
        Assert.Equal("a1" & vbTab & "  1/1  " & vbTab & "  1/2", Shown(1))
        Assert.Equal("a3" & vbTab & "  2/2  " & vbTab & "  ?/?", Shown(3))
        Assert.Equal("b2" & vbTab & "  1/3  " & vbTab & "  1/1", Shown(6))
    End Sub

    ''' <summary>
    ''' Weir and Cockerham: per allele, nbar, nc, pbar, s2 and hbar from the typed individuals (3
    ''' and 2 at L1, 2 and 2 at L2), summed a / (a + b + c) over alleles and loci = 0.4685.
    ''' </summary>
    <Fact>
    Public Sub WeirAndCockerham1984_GivesThetaMatrix()
        Dim Data As CGenotypesInSamples = ReadTwoPopFile()
        Dim Shown() As String = Lines(Data.GeneticDistanceMatrixToString(Data.ThetaWCPairwise, False))
        Assert.Equal("  " & vbTab & "a1" & vbTab & "b1", Shown(0))
        Assert.Equal("a1" & vbTab & "      " & vbTab & "0.4685", Shown(1))
        Assert.Equal("b1" & vbTab & "0.4685", Shown(2))
    End Sub

    ''' <summary>
    ''' Unbiased homozygosities a1 0.4 and 0.5, b1 0.5 and 1, cross 0.125 and 0.25:
    ''' -ln(0.1875 / sqrt(0.45 * 0.75)) = 1.1309.
    ''' </summary>
    <Fact>
    Public Sub Nei1978_GivesDsMatrix()
        Dim Data As CGenotypesInSamples = ReadTwoPopFile()
        Assert.Equal(1.13088, Data.Ds()(0, 1), 5)
        Assert.Equal("b1" & vbTab & "1.1309", Lines(Data.GeneticDistanceMatrixToString(Data.Ds, False))(2))
    End Sub

    ''' <summary>
    ''' 1 - (sqrt(0.5 * 0.25) + sqrt(0.25 * 1)) / 2 = 0.5732.
    ''' </summary>
    <Fact>
    Public Sub Nei1987_GivesDaMatrix()
        Dim Data As CGenotypesInSamples = ReadTwoPopFile()
        Assert.Equal(0.57322, Data.Da()(1, 0), 5)
        Assert.Equal("b1" & vbTab & "0.5732", Lines(Data.GeneticDistanceMatrixToString(Data.Da, False))(2))
    End Sub

End Class
