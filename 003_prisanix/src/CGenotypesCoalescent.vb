''' <summary>
''' Diploid genotypes simulated by the coalescent for the samples of a CIsolationHistory or a
''' CMigrationHistory. Each locus gets its own genealogy, built into a Tree (tips in sample order,
''' consecutive tips pairing into individuals) and mutated by the Tree's own routines. The arrays
''' have the shapes CGENEPOPGenotypes gives for a read file: Genotypes(pop, ind, locus, copy) holds
''' an index into AlleleIDs(locus, ·), and SampleSizes counts gene copies.
''' </summary>
Public Class CGenotypesCoalescent
    Inherits CGenotypeData
    Private mNPops As Integer
    Private mPopIDs() As String
    Private mNIndsPerPop() As Integer
    Private mMaxNIndsPerPop As Integer
    Private mGenotypes(,,,) As Integer
    Private mAlleleCounts(,,) As Integer
    Private mAlleleFrequencies(,,) As Double
    Private mSampleSizes(,) As Integer

    ' The allele values (Tree GeneticIDs) found at each locus, in increasing order.
    Private mAlleleValues()() As Integer
    ' The first tip of each sampled population; tips of population k run to mFirstTip(k + 1) - 1.
    Private mFirstTip() As Integer
    Private mNTips As Integer

    ' Genealogy under construction: the lineages (tree nodes) in each deme, going back in time.
    Private mTree As Tree
    Private mLineages()() As Integer
    Private mNLineages() As Integer
    Private mNLineagesTotal As Integer
    Private mNextNode As Integer
    Private mTime As Double
    ' The history's ancestral populations, each listed once.
    Private mJoins As List(Of CIsolationHistory.AncestralPopulation)

    Public ReadOnly Property LocusNames() As String()
        Get
            Return mLocusIDs
        End Get
    End Property
    Public ReadOnly Property NPops() As Integer
        Get
            Return mNPops
        End Get
    End Property
    Public ReadOnly Property PopIDs() As String()
        Get
            Return mPopIDs
        End Get
    End Property
    Public ReadOnly Property NIndsPerPop() As Integer()
        Get
            Return mNIndsPerPop
        End Get
    End Property
    Public ReadOnly Property MaxNIndsPerPop() As Integer
        Get
            Return mMaxNIndsPerPop
        End Get
    End Property
    Public ReadOnly Property Genotypes() As Integer(,,,)
        Get
            Return mGenotypes
        End Get
    End Property
    Public ReadOnly Property AlleleCounts() As Integer(,,)
        Get
            Return mAlleleCounts
        End Get
    End Property
    Public ReadOnly Property AlleleFrequencies() As Double(,,)
        Get
            Return mAlleleFrequencies
        End Get
    End Property
    Public ReadOnly Property SampleSizes() As Integer(,)
        Get
            Return mSampleSizes
        End Get
    End Property

    ''' <summary>
    ''' Populations split going forward in time: at TimePeriods(p) generations back, each
    ''' AncestralPopulation of period p gathers the lineages of its descendants. All populations
    ''' have Ne genomes.
    ''' </summary>
    Public Sub SimulateIsolationData(ByVal IsoHist As CIsolationHistory)
        Dim NDemes As Integer = IsoHist.NPopsTotal
        Dim Ne(NDemes - 1) As Double
        For k As Integer = 0 To NDemes - 1
            Ne(k) = IsoHist.Ne
        Next
        Dim CountGene() As Boolean = Nothing
        StartData(IsoHist.NSamples, IsoHist.SampleSizes, IsoHist.NLoci)
        If IsoHist.AscertainmentPops IsNot Nothing Then CountGene = AscertainedTips(IsoHist.AscertainmentPops)
        ' Making a history again adds its ancestral populations again; a repeat changes nothing,
        ' so it is dropped here rather than visited at every split of every locus.
        mJoins = New List(Of CIsolationHistory.AncestralPopulation)
        Dim Listed As New HashSet(Of String)
        For Each Ancestor As CIsolationHistory.AncestralPopulation In IsoHist.AncestralPopulations
            If Listed.Add(Ancestor.TimePeriod & ":" & Ancestor.PopIndex & ":" & String.Join(",", Ancestor.DescendantPopulations)) Then mJoins.Add(Ancestor)
        Next
        For loc As Integer = 0 To mNLoci - 1
            BuildGenealogy(NDemes, Ne, Nothing, IsoHist)
            Mutate(IsoHist.MutationModel, IsoHist.u, CountGene)
            StoreLocus(loc)
        Next
        FinishData()
    End Sub

    ''' <summary>
    ''' Structured coalescent: a lineage in population i moves back to population j at rate
    ''' M(i, j) per generation (the diagonal is not used), and population i has Ne(i) genomes.
    ''' </summary>
    Public Sub SimulateMigrationData(ByVal MigHist As CMigrationHistory)
        Dim NDemes As Integer = MigHist.NSamples
        Dim Ne(NDemes - 1) As Double
        For k As Integer = 0 To NDemes - 1
            Ne(k) = MigHist.Ne(k)
        Next
        StartData(MigHist.NSamples, MigHist.NGenesPerSample, MigHist.NLoci)
        For loc As Integer = 0 To mNLoci - 1
            BuildGenealogy(NDemes, Ne, MigHist.M, Nothing)
            Mutate(MigHist.MutationModel, MigHist.u, Nothing)
            StoreLocus(loc)
        Next
        FinishData()
    End Sub

    Private Sub StartData(ByVal NSamples As Integer, ByVal GenesPerSample() As Integer, ByVal NLoci As Integer)
        mNPops = NSamples
        mNLoci = NLoci
        ReDim mPopIDs(mNPops - 1), mNIndsPerPop(mNPops - 1), mFirstTip(mNPops)
        For k As Integer = 0 To mNPops - 1
            mPopIDs(k) = "Pop" & CStr(k + 1)
            mNIndsPerPop(k) = GenesPerSample(k) \ 2
            If mNIndsPerPop(k) > mMaxNIndsPerPop Then mMaxNIndsPerPop = mNIndsPerPop(k)
            mFirstTip(k + 1) = mFirstTip(k) + 2 * mNIndsPerPop(k)
        Next
        mNTips = mFirstTip(mNPops)
        ReDim mLocusIDs(mNLoci - 1), mAlleleValues(mNLoci - 1)
        For loc As Integer = 0 To mNLoci - 1
            mLocusIDs(loc) = "Locus" & CStr(loc + 1)
        Next
        ReDim mGenotypes(mNPops - 1, mMaxNIndsPerPop - 1, mNLoci - 1, 1)
    End Sub

    ''' <summary>
    ''' True for the tips of the populations flagged in AscertainmentPops.
    ''' </summary>
    Private Function AscertainedTips(ByVal AscertainmentPops() As Boolean) As Boolean()
        Dim CountGene(mNTips - 1) As Boolean
        For k As Integer = 0 To mNPops - 1
            For tip As Integer = mFirstTip(k) To mFirstTip(k + 1) - 1
                CountGene(tip) = AscertainmentPops(k)
            Next
        Next
        Return CountGene
    End Function

    ''' <summary>
    ''' Runs the coalescent back from the sampled tips until one lineage is left, in mTree.
    ''' M is Nothing without migration; IsoHist is Nothing without population splits.
    ''' </summary>
    Private Sub BuildGenealogy(ByVal NDemes As Integer, ByVal Ne() As Double, ByVal M(,) As Double, ByVal IsoHist As CIsolationHistory)
        Dim k, j As Integer
        Dim NNodes As Integer = 2 * mNTips - 1
        mTree = New Tree
        mTree.Dimension(NNodes)
        mTree.NNodes = NNodes
        mTree.Ancestors(NNodes - 1) = -1
        mNextNode = mNTips
        mTime = 0

        If mLineages Is Nothing OrElse mLineages.Length <> NDemes Then ReDim mLineages(NDemes - 1)
        ReDim mNLineages(NDemes - 1)
        For k = 0 To NDemes - 1
            If mLineages(k) Is Nothing OrElse mLineages(k).Length < mNTips Then ReDim mLineages(k)(mNTips - 1)
        Next
        For k = 0 To mNPops - 1
            For tip As Integer = mFirstTip(k) To mFirstTip(k + 1) - 1
                mLineages(k)(mNLineages(k)) = tip
                mNLineages(k) += 1
            Next
        Next
        mNLineagesTotal = mNTips

        ' Total rate at which a lineage of deme k moves away.
        Dim MigrationOut(NDemes - 1) As Double
        If M IsNot Nothing Then
            For k = 0 To NDemes - 1
                For j = 0 To NDemes - 1
                    If j <> k Then MigrationOut(k) += M(k, j)
                Next
            Next
        End If

        Dim CoalescenceRate(NDemes - 1) As Double
        Dim Period As Integer = 1
        Do While mNLineagesTotal > 1
            Dim Rate As Double = 0
            For k = 0 To NDemes - 1
                Dim n As Double = mNLineages(k)
                CoalescenceRate(k) = n * (n - 1) / 2 / Ne(k)
                Rate += CoalescenceRate(k) + n * MigrationOut(k)
            Next
            Dim NextSplit As Double = Double.PositiveInfinity
            If IsoHist IsNot Nothing AndAlso Period < IsoHist.NTimePeriods Then NextSplit = IsoHist.TimePeriods(Period)
            If Rate = 0 And Double.IsInfinity(NextSplit) Then Err.Raise(9999, , "The sampled lineages can never meet in this history.")

            Dim Wait As Double = Double.PositiveInfinity
            If Rate > 0 Then Wait = ExponentialWait(Rate)
            If mTime + Wait >= NextSplit Then
                mTime = NextSplit
                JoinDescendants(Period)
                Period += 1
                Continue Do
            End If
            mTime += Wait

            ' Pick the event in proportion to its rate.
            Dim r As Double = RandomDouble() * Rate
            For k = 0 To NDemes - 1
                If r < CoalescenceRate(k) Then
                    CoalesceTwoLineages(k)
                    Exit For
                End If
                r -= CoalescenceRate(k)
                Dim MigrationRate As Double = mNLineages(k) * MigrationOut(k)
                If r < MigrationRate Then
                    MigrateOneLineage(k, M, r / mNLineages(k))
                    Exit For
                End If
                r -= MigrationRate
            Next
        Loop
    End Sub

    ''' <summary>
    ''' Moves the lineages of every descendant of the period's ancestral populations into the
    ''' ancestor.
    ''' </summary>
    Private Sub JoinDescendants(ByVal Period As Integer)
        For Each Ancestor As CIsolationHistory.AncestralPopulation In mJoins
            If Ancestor.TimePeriod <> Period Then Continue For
            Dim a As Integer = Ancestor.PopIndex
            For Each d As Integer In Ancestor.DescendantPopulations
                For i As Integer = 0 To mNLineages(d) - 1
                    mLineages(a)(mNLineages(a)) = mLineages(d)(i)
                    mNLineages(a) += 1
                Next
                mNLineages(d) = 0
            Next
        Next
    End Sub

    Private Sub CoalesceTwoLineages(ByVal k As Integer)
        Dim n As Integer = mNLineages(k)
        Dim i As Integer = RandomInteger(0, n - 1)
        Dim j As Integer = RandomInteger(0, n - 2)
        If j >= i Then j += 1
        Dim Parent As Integer = mNextNode
        mNextNode += 1
        mTree.Times(Parent) = mTime
        mTree.Ancestors(mLineages(k)(i)) = Parent
        mTree.Ancestors(mLineages(k)(j)) = Parent
        mLineages(k)(i) = Parent
        mLineages(k)(j) = mLineages(k)(n - 1)
        mNLineages(k) = n - 1
        mNLineagesTotal -= 1
    End Sub

    ''' <summary>
    ''' Moves a random lineage of deme k to the deme j where r falls among the rates M(k, j).
    ''' </summary>
    Private Sub MigrateOneLineage(ByVal k As Integer, ByVal M(,) As Double, ByVal r As Double)
        Dim Dest As Integer = -1
        For j As Integer = 0 To M.GetUpperBound(1)
            If j = k Or M(k, j) <= 0 Then Continue For
            Dest = j
            If r < M(k, j) Then Exit For
            r -= M(k, j)
        Next
        Dim i As Integer = RandomInteger(0, mNLineages(k) - 1)
        mLineages(Dest)(mNLineages(Dest)) = mLineages(k)(i)
        mNLineages(Dest) += 1
        mLineages(k)(i) = mLineages(k)(mNLineages(k) - 1)
        mNLineages(k) -= 1
    End Sub

    ''' <summary>
    ''' IAM and SSM mutate at rate u; K_IAM gives exactly CInt(u) alleles; SNP_ASC places one SNP
    ''' that is polymorphic among the CountGene tips (all tips when CountGene is Nothing).
    ''' </summary>
    Private Sub Mutate(ByVal MutationModel As String, ByVal u As Double, ByVal CountGene() As Boolean)
        Select Case MutationModel
            Case "IAM"
                mTree.MutateIAM(u)
            Case "SSM"
                mTree.MutateSSM(u)
            Case "K_IAM"
                mTree.MutateK_IAM(CInt(u))
            Case "SNP_ASC"
                mTree.MutateK_IAM(2, CountGene)
            Case Else
                Err.Raise(9999, , "Unknown mutation model: " & MutationModel)
        End Select
    End Sub

    ''' <summary>
    ''' Numbers the allele values at the tips in increasing order and writes each tip's index into
    ''' the genotypes of its individual.
    ''' </summary>
    Private Sub StoreLocus(ByVal loc As Integer)
        Dim IDs() As Integer = mTree.GeneticIDs
        Dim lo As Integer = Integer.MaxValue, hi As Integer = Integer.MinValue
        Dim tip As Integer
        For tip = 0 To mNTips - 1
            If IDs(tip) < lo Then lo = IDs(tip)
            If IDs(tip) > hi Then hi = IDs(tip)
        Next
        Dim AlleleIndex(hi - lo) As Integer
        For tip = 0 To mNTips - 1
            AlleleIndex(IDs(tip) - lo) = 1
        Next
        Dim Values As New List(Of Integer)
        For v As Integer = 0 To hi - lo
            If AlleleIndex(v) = 1 Then
                AlleleIndex(v) = Values.Count
                Values.Add(v + lo)
            End If
        Next
        mAlleleValues(loc) = Values.ToArray
        For k As Integer = 0 To mNPops - 1
            For tip = mFirstTip(k) To mFirstTip(k + 1) - 1
                Dim Copy As Integer = tip - mFirstTip(k)
                mGenotypes(k, Copy \ 2, loc, Copy Mod 2) = AlleleIndex(IDs(tip) - lo)
            Next
        Next
    End Sub

    Private Sub FinishData()
        Dim loc, k, a As Integer
        ReDim mNAlleles(mNLoci - 1)
        For loc = 0 To mNLoci - 1
            mNAlleles(loc) = mAlleleValues(loc).Length
            If mNAlleles(loc) > mMaxNAlleles Then mMaxNAlleles = mNAlleles(loc)
        Next
        ReDim mAlleleIDs(mNLoci - 1, mMaxNAlleles - 1)
        ReDim mAlleleCounts(mNPops - 1, mNLoci - 1, mMaxNAlleles - 1)
        ReDim mAlleleFrequencies(mNPops - 1, mNLoci - 1, mMaxNAlleles - 1)
        ReDim mSampleSizes(mNPops - 1, mNLoci - 1)
        For loc = 0 To mNLoci - 1
            For a = 0 To mNAlleles(loc) - 1
                mAlleleIDs(loc, a) = CStr(mAlleleValues(loc)(a))
            Next
            For k = 0 To mNPops - 1
                For ind As Integer = 0 To mNIndsPerPop(k) - 1
                    mAlleleCounts(k, loc, mGenotypes(k, ind, loc, 0)) += 1
                    mAlleleCounts(k, loc, mGenotypes(k, ind, loc, 1)) += 1
                Next
                mSampleSizes(k, loc) = 2 * mNIndsPerPop(k)
                For a = 0 To mNAlleles(loc) - 1
                    mAlleleFrequencies(k, loc, a) = mAlleleCounts(k, loc, a) / mSampleSizes(k, loc)
                Next
            Next
        Next
        mAlleleValues = Nothing
    End Sub

End Class
