Public Class GenepopReadingTests

    <Fact>
    Public Sub ReadGENEPOPFile_ReadsPopulationsLociIndividualsAndFrequencies()
        Dim Data As New CGenotypesInSamples
        Assert.True(Data.ReadGENEPOPFile(WriteTwoPopFile()))
        Assert.Equal(2, Data.NPops)
        Assert.Equal(2, Data.NLoci)
        Assert.Equal(New String() {"L1", "L2"}, Data.LocusIDs)
        Assert.Equal(New Integer() {3, 2}, Data.NIndsPerPop)
        ' L1 alleles 01, 02, 03; b1 and b2 carry 03 three times in four copies.
        Assert.Equal("3", Data.AlleleIDs(0, 2))
        Assert.Equal(0.75, Data.AlleleFrequencies(1, 0, 2), 10)
        ' a3 is missing at L2, so population 1 has 4 gene copies there.
        Assert.Equal(4, Data.SampleSizes(0, 1))
    End Sub

End Class
