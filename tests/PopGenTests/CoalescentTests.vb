''' <summary>
''' Coalescent simulation through CGenotypesInSamples, as TreeFit's research commands call it.
''' </summary>
Public Class CoalescentTests

    Private Shared Sub Seed(ByVal Value As Integer)
        ' Rnd with a negative argument before Randomize with a value makes the Rnd sequence the
        ' same for each value, so every test replays the same simulation.
        Rnd(-1)
        Randomize(Value)
    End Sub

    Private Shared Function BifurcatingHistory(ByVal NLoci As Integer, ByVal Model As String, ByVal u As Double) As CIsolationHistory
        Dim IsoHist As New CIsolationHistory
        ' Four populations of 10 gene copies each, as the assertions below expect: 5 diploid
        ' individuals and sample size 10 per population and locus.
        IsoHist.MakeIsoHist_PerfectBifurcatingTree(4, 2000, NLoci, 10, Model, u, New Integer() {100, 400})
        Return IsoHist
    End Function

    <Fact>
    Public Sub Isolation_GivesThePopulationsIndividualsAndLociOfTheHistory()
        Seed(1)
        Dim IsoHist As CIsolationHistory = BifurcatingHistory(6, "IAM", 0.0005)
        ' Making the history again repeats its ancestral populations, as Bias simulation does.
        IsoHist.MakeIsoHist_PerfectBifurcatingTree(4, 2000, 6, 10, "IAM", 0.0005, New Integer() {100, 400})
        Dim Data As New CGenotypesInSamples
        Assert.True(Data.SimulateCoalescentData_Isolation(IsoHist))

        Assert.Equal(4, Data.NPops)
        Assert.Equal(6, Data.NLoci)
        Assert.Equal(New Integer() {5, 5, 5, 5}, Data.NIndsPerPop)
        For pop = 0 To 3
            For loc As Integer = 0 To 5
                Assert.Equal(10, Data.SampleSizes(pop, loc))
                Dim Sum As Double = 0
                For a = 0 To Data.NAlleles(loc) - 1
                    Sum += Data.AlleleFrequencies(pop, loc, a)
                Next
                ' Frequencies are allele counts over the 10 copies, so at each locus they must add
                ' to 1, checked to 10 decimals.
                Assert.Equal(1.0, Sum, 10)
            Next
        Next
        ' The simulated data feeds the distances and the genotype listing unchanged.
        Assert.False(Double.IsNaN(Data.Da()(0, 3)))
        Assert.Contains("Pop4", Data.GenotypesToString)
    End Sub

    <Fact>
    Public Sub Isolation_KIAMWithTwoGivesTwoAllelesAtEveryLocus()
        Seed(2)
        Dim Data As New CGenotypesInSamples
        Data.SimulateCoalescentData_Isolation(BifurcatingHistory(20, "K_IAM", 2))
        For loc As Integer = 0 To 19
            ' The test expects K_IAM to read u as an exact allele count, so u = 2 gives two
            ' alleles at each of the 20 loci.
            Assert.Equal(2, Data.NAlleles(loc))
        Next
    End Sub

    <Fact>
    Public Sub Isolation_SNPIsPolymorphicInTheAscertainedPopulation()
        Seed(3)
        Dim IsoHist As New CIsolationHistory
        IsoHist.AscertainmentPops = New Boolean() {False, False, True, False}
        ' Only population index 2 is ascertained; the SNP_ASC case of CGenotypesCoalescent.Mutate
        ' does not use u, so 999 leaves the two-allele SNP unchanged.
        IsoHist.MakeIsoHist_PerfectBifurcatingTree(4, 2000, 30, 10, "SNP_ASC", 999, New Integer() {100, 3200})
        Dim Data As New CGenotypesInSamples
        Data.SimulateCoalescentData_Isolation(IsoHist)
        For loc As Integer = 0 To 29
            Dim NPresent As Integer = 0
            For a = 0 To Data.NAlleles(loc) - 1
                If Data.AlleleCounts(2, loc, a) > 0 Then NPresent += 1
            Next
            Assert.Equal(2, NPresent)
        Next
    End Sub

    <Fact>
    Public Sub Isolation_NoMutationLeavesOneAllele()
        Seed(4)
        Dim IsoHist As CIsolationHistory = BifurcatingHistory(5, "IAM", 0.0005)
        ' With u = 0, IAM adds no mutations, so every tip keeps one value and each locus shows a
        ' single allele.
        IsoHist.u = 0
        Dim Data As New CGenotypesInSamples
        Data.SimulateCoalescentData_Isolation(IsoHist)
        For loc As Integer = 0 To 4
            Assert.Equal(1, Data.NAlleles(loc))
        Next
    End Sub

    <Fact>
    Public Sub Migration_GivesThePopulationsAndLociOfTheHistory()
        Seed(5)
        Dim MigHist As New CMigrationHistory
        MigHist.MakeMigEvoHist_IslandModel(8, New Integer() {6, 10, 4}, 3, 500, 0.01, 0.001, "SSM")
        Dim Data As New CGenotypesInSamples
        Data.SimulateCoalescentData_Migration(MigHist)
        Assert.Equal(3, Data.NPops)
        Assert.Equal(8, Data.NLoci)
        ' Gene copies 6, 10 and 4 halve into 3, 5 and 2 individuals; SampleSizes counts copies, so
        ' population 2 has 4 at locus 7.
        Assert.Equal(New Integer() {3, 5, 2}, Data.NIndsPerPop)
        Assert.Equal(5, Data.MaxNIndsPerPop)
        Assert.Equal(4, Data.SampleSizes(2, 7))
    End Sub

End Class
