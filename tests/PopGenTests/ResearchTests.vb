''' <summary>
''' What TreeFit's Research commands rest on, short of their long loops.
''' </summary>
Public Class ResearchTests

    ''' <summary>
    ''' Sample size vs NLoci's cell: the 3-population ladder where populations 1 and 2 split at
    ''' 400 generations and population 0 at 1600, so Da(2, 0) should clearly exceed Da(2, 1).
    ''' </summary>
    <Fact>
    Public Sub LadderHistory_PutsTheOldestSplitFarthest()
        Rnd(-1)
        Randomize(10)
        Dim Da20, Da21 As Double
        For Replicate = 1 To 3
            Dim IsoHist As New CIsolationHistory
            IsoHist.MakeIsoHist_PerfectLadderTree(3, 2000, 30, New Integer() {20, 20, 20}, "SSM", 0.0015, New Integer() {400, 1600})
            Dim Genotypes As New CGenotypesInSamples
            Genotypes.SimulateCoalescentData_Isolation(IsoHist)
            Assert.Equal(3, Genotypes.NPops)
            Da20 += Genotypes.Da()(2, 0)
            Da21 += Genotypes.Da()(2, 1)
        Next
        Assert.True(Da20 > 1.5 * Da21, Da20 & " vs " & Da21)
    End Sub

    <Fact>
    Public Sub BootstrapOverLoci_KeepsThePopulationsAndLociOfItsSource()
        Rnd(-1)
        Randomize(11)
        Dim Source As CGenotypesInSamples = ReadTwoPopFile()
        Dim Boot As New CGenotypesInSamples
        Boot.BootstrapOverLoci(Source)
        Assert.Equal(Source.NPops, Boot.NPops)
        Assert.Equal(Source.NLoci, Boot.NLoci)
        Assert.Equal(Source.NIndsPerPop, Boot.NIndsPerPop)
        Assert.Equal(Source.PopIDs, Boot.PopIDs)
        For loc As Integer = 0 To Boot.NLoci - 1
            Dim From As Integer = Array.IndexOf(Source.LocusIDs, Boot.LocusIDs(loc))
            For pop = 0 To 1
                For ind = 0 To Source.NIndsPerPop(pop) - 1
                    Assert.Equal(Source.Genotypes(pop, ind, From, 0), Boot.Genotypes(pop, ind, loc, 0))
                    Assert.Equal(Source.Genotypes(pop, ind, From, 1), Boot.Genotypes(pop, ind, loc, 1))
                Next
            Next
            Assert.Equal(Source.SampleSizes(0, From), Boot.SampleSizes(0, loc))
        Next
    End Sub

End Class
