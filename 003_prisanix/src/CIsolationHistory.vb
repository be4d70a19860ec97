''' <summary>
''' Describes a population history as a tree: sampled populations, the ancestral populations they
''' merge into going back in time, the time of each merge period, and the effective size, mutation
''' rate and model, locus count and genes per sample. The two builder methods fill the tree and
''' parameter fields from their arguments; ID and AscertainmentPops are left untouched. Samples get
''' indices 0 to NSamples-1 and ancestors take the following indices in creation order. Each
''' ancestor entry in AncestralPopulations names the two indices it joins and its period, which
''' indexes TimePeriods directly.
''' </summary>
Public Class CIsolationHistory
    Public ID As String
    Public NSamples As Integer
    Public Ne As Integer
    Public NTimePeriods As Integer
    ''' <summary>
    ''' Index 0 is 0 for the sampling period; index j holds the time given for merge period j, so
    ''' there are NTimePeriods entries.
    ''' </summary>
    Public TimePeriods() As Integer
    'If samples are randomly taken from populations, then NPopsTotal=NSamples.
    Public NPopsTotal As Integer
    ''' <summary>
    ''' Holds boxed AncestralPopulation values in creation order, so an ancestor can name an earlier
    ''' one by PopIndex; a Collection is 1-based when read back.
    ''' </summary>
    Public AncestralPopulations As New Collection
    ''' <summary>
    ''' One merge: at period TimePeriod, the populations in DescendantPopulations
    ''' (sample-then-ancestor numbering) join into population PopIndex.
    ''' </summary>
    Structure AncestralPopulation
        Public TimePeriod As Integer
        Public PopIndex As Integer
        Public NDescendantPopulations As Integer
        Public DescendantPopulations() As Integer
    End Structure
    Public u As Double
    Public MutationModel As String
    Public NLoci As Integer
    ''' <summary>
    ''' Genes per sampled population, indexed 0 to NSamples-1.
    ''' </summary>
    Public SampleSizes() As Integer
    Public AscertainmentPops() As Boolean


    ''' <summary>
    ''' Builds a balanced tree. mmNPops must be a power of two, and mmTimes needs log2(mmNPops)
    ''' values, one per level; each level halves the lineages by pairing consecutive indices. With 4
    ''' samples and times 10, 20: TimePeriods is 0, 10, 20; ancestors 4 (from 0, 1) and 5 (from 2,
    ''' 3) are at period 1, and ancestor 6 (from 4, 5) is at period 2.
    ''' </summary>
    Public Sub MakeIsoHist_PerfectBifurcatingTree(ByVal mmNPops As Integer, ByVal mmNe As Integer, ByVal mmNLoci As Integer, ByVal mmNGenesPerSample As Integer, ByVal mmMutationModel As String, ByVal mmu As Double, ByVal ParamArray mmTimes() As Integer)
        Debug.Assert(mmNPops >= 2)
        Debug.Assert(mmNLoci >= 1)
        Debug.Assert(mmu > 0)
        Debug.Assert(mmMutationModel = "IAM" Or mmMutationModel = "SSM" Or mmMutationModel = "K_IAM" Or mmMutationModel = "SNP_ASC")
        Debug.Assert(Arrays_Sum(mmTimes) > 0)

        Dim i, j, k As Integer
        With Me
            ' CInt rounds to nearest, which absorbs floating error in the logarithm ratio.
            .NTimePeriods = CInt(Math.Log(mmNPops) / Math.Log(2) + 1)
            Debug.Assert(2 ^ (.NTimePeriods - 1) = mmNPops)
            Debug.Assert(.NTimePeriods - 1 = mmTimes.Length)
            Dim NInds(.NTimePeriods - 1) As Integer
            NInds(0) = mmNPops
            For i = 1 To .NTimePeriods - 1
                NInds(i) = CInt(NInds(i - 1) / 2)
            Next i

            ' Shifts the times up one slot and puts 0 in slot 0, so TimePeriods(j) is the time of
            ' merge period j.
            ReDim Preserve mmTimes(.NTimePeriods - 1)
            For i = .NTimePeriods - 1 To 1 Step -1
                mmTimes(i) = mmTimes(i - 1)
            Next i
            mmTimes(0) = 0

            Dim mmPopIDCounter As Integer
            Dim mmSampleID As Integer
            ' mmSampleID walks the same numbering from 0 that ancestors continue from mmNPops, so
            ' each pair taken is the next two unmerged populations: samples first, then earlier
            ' ancestors.
            mmPopIDCounter = mmNPops
            mmSampleID = 0

            Dim mp1 As AncestralPopulation
            For j = 1 To .NTimePeriods - 1
                For k = 1 To NInds(j)
                    mp1 = Nothing
                    ReDim mp1.DescendantPopulations(1)
                    mp1.PopIndex = mmPopIDCounter
                    mmPopIDCounter += 1
                    mp1.TimePeriod = j
                    mp1.NDescendantPopulations = 2
                    mp1.DescendantPopulations(0) = mmSampleID
                    mmSampleID += 1
                    mp1.DescendantPopulations(1) = mmSampleID
                    mmSampleID += 1
                    .AncestralPopulations.Add(mp1)
                Next k
            Next j

            Dim mmNGenes() As Integer
            ReDim mmNGenes(mmNPops - 1)
            For k = 0 To mmNPops - 1
                mmNGenes(k) = mmNGenesPerSample
            Next k

            .u = mmu
            .NLoci = mmNLoci
            .MutationModel = mmMutationModel
            .TimePeriods = mmTimes
            ' A full binary tree over n leaves has n-1 internal nodes, giving 2n-1 populations.
            .NPopsTotal = 2 * mmNPops - 1
            .Ne = mmNe
            .NSamples = mmNPops
            .SampleSizes = mmNGenes
        End With
    End Sub
    ''' <summary>
    ''' Builds a ladder tree with one merge per period. The first ancestor joins the two
    ''' highest-numbered samples, and each later one joins the previous ancestor with the next lower
    ''' sample. With 4 samples: 4 joins 3 and 2, 5 joins 4 and 1, and 6 joins 5 and 0.
    ''' </summary>
    Public Sub MakeIsoHist_PerfectLadderTree(ByVal mmNPops As Integer, ByVal mmNe As Integer, ByVal mmNLoci As Integer, ByVal mmNInds() As Integer, ByVal mmMutationModel As String, ByVal mmu As Double, ByVal mmTimes() As Integer)
        Debug.Assert(mmNPops >= 2)
        Debug.Assert(mmNLoci >= 1)
        Debug.Assert(mmu > 0)
        Debug.Assert(mmMutationModel = "IAM" Or mmMutationModel = "SSM" Or mmMutationModel = "K_IAM")
        Debug.Assert(Arrays_Sum(mmTimes) > 0)
        Debug.Assert(mmTimes.Length = mmNPops - 1)

        Dim j As Integer
        With Me
            .NTimePeriods = mmNPops
            Dim NInds(.NTimePeriods - 1) As Integer
            NInds(0) = mmNPops
            For j = 1 To .NTimePeriods - 1
                NInds(j) = NInds(j - 1) - 1
            Next j

            ReDim Preserve mmTimes(.NTimePeriods - 1)
            For j = .NTimePeriods - 1 To 1 Step -1
                mmTimes(j) = mmTimes(j - 1)
            Next j
            mmTimes(0) = 0

            Dim mp1 As AncestralPopulation
            Dim mmPopIDCounter As Integer
            For j = 1 To .NTimePeriods - 1
                mp1 = Nothing
                ReDim mp1.DescendantPopulations(1)
                mmPopIDCounter = mmNPops + j - 1
                mp1.PopIndex = mmPopIDCounter
                mp1.TimePeriod = j
                mp1.NDescendantPopulations = 2
                ' PopIndex-1 is the ancestor made in the previous step (sample mmNPops-1 when j is
                ' 1); PopIndex-2j equals mmNPops-1-j, the next sample down.
                mp1.DescendantPopulations(0) = mmPopIDCounter - 1
                mp1.DescendantPopulations(1) = mmPopIDCounter - 2 * j
                .AncestralPopulations.Add(mp1)
            Next j

            Dim mmNGenes() As Integer
            ReDim mmNGenes(mmNPops - 1)
            Dim k As Integer
            For k = 0 To mmNPops - 1
                ' mmNInds counts individuals; each contributes two genes.
                mmNGenes(k) = 2 * mmNInds(k)
            Next k

            .u = mmu
            .NLoci = mmNLoci
            .MutationModel = mmMutationModel
            .TimePeriods = mmTimes
            .NPopsTotal = mmNPops + (mmNPops - 1)
            .Ne = mmNe
            .NSamples = mmNPops
            .SampleSizes = mmNGenes
        End With
    End Sub
End Class
