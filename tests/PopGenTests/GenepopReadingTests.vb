Public Class GenepopReadingTests

    <Fact>
    Public Sub ReadGENEPOPFile_ReadsPopulationsLociIndividualsAndFrequencies()
        Dim Data As CGenotypesInSamples = ReadTwoPopFile()
        Assert.Equal(2, Data.NPops)
        Assert.Equal(2, Data.NLoci)
        Assert.Equal(New String() {"L1", "L2"}, Data.LocusIDs)
        Assert.Equal(New Integer() {3, 2}, Data.NIndsPerPop)
        ' L1 alleles 01, 02, 03; b1 and b2 carry 03 three times in four copies.
        Assert.Equal("3", Data.AlleleIDs(0, 2))
        Assert.Equal(0.75, Data.AlleleFrequencies(1, 0, 2), 10)
        ' a3 is missing at L2, so population a1 has 4 gene copies there.
        Assert.Equal(4, Data.SampleSizes(0, 1))
    End Sub

    <Fact>
    Public Sub ReadGENEPOPFile_TakesAGenotypeWithAQuestionMarkOnEitherSideAsMissing()
        Dim Data As New CGenotypesInSamples
        Assert.True(Data.ReadGENEPOPFile(WriteTempFile("Title", "L1", "POP", "a1, ?/12", "a2, 12/?", "a3, 12/14")))
        Assert.Equal(2, Data.SampleSizes(0, 0))
        Assert.Equal(New Integer() {-1, -1}, {Data.Genotypes(0, 0, 0, 0), Data.Genotypes(0, 0, 0, 1)})
    End Sub

    <Fact>
    Public Sub ReadGENEPOPFile_RefusesFilesItCannotRead()
        Dim NoPopLine As String = WriteTempFile("Title", "L1", "a1, 0101")
        Dim Empty As String = WriteTempFile()
        Dim BadGenotype As String = WriteTempFile("Title", "L1", "POP", "a1, 01012")
        For Each Path As String In {NoPopLine, Empty, BadGenotype}
            Dim Data As New CGenotypesInSamples
            Assert.False(WithMessageBoxesAnswered(Function() Data.ReadGENEPOPFile(Path)), Path)
        Next
        ' An empty file reads as no lines, which the reader then reports as empty.
        Dim NoLines() As String
        Assert.True(FileProcedures.Files_ReadArrayFromFilePath(Empty, NoLines))
        Assert.Empty(NoLines)
    End Sub

End Class
