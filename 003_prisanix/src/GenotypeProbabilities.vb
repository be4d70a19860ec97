Public Module GenotypeProbabilities
    Public Function RannalaMountainProbability(ByVal i As Integer, ByVal j As Integer, ByVal ni As Integer, ByVal nj As Integer, ByVal n As Integer, ByVal k As Integer) As Double
        'Returns probability of genotypes Ai, Aj originating from population k
        'From Ranalla and Mountain (1997)
        If i = j Then
            ' The / operator always returns Double in Visual Basic, so 1 / k is a fractional share
            ' and is not truncated to zero even though k is an Integer.
            Return (ni + 1 / k + 1) * (ni + 1 / k) / ((n + 1) * (n + 2))
        Else
            ' The factor 2 counts both orders of a heterozygote, Ai Aj and Aj Ai.
            Return (2 * (ni + 1 / k) * (nj + 1 / k)) / ((n + 1) * (n + 2))
        End If
    End Function

    ''' <summary>
    ''' Each cell is P(genotype i | pop j) * m(j) divided by the sum of that product over all pops,
    ''' so each row sums to 1 unless its denominator is 0. Example: probabilities 0.2 and 0.1 with m
    ''' = 0.5, 0.5 give 0.1 / 0.15 = 0.667 and 0.05 / 0.15 = 0.333.
    ''' </summary>
    Public Function MixturesAnalysis_ProbabilityMultilocusGenotypeInMixture(ByVal m() As Double, ByVal ProbGenotypesFromBaseline(,) As Double) As Double(,)
        'Assumes that hardy-weinberg is true
        'n is number of potential parental populations; m is proportional contribution for each population
        'returns mixing probability matrix, where i indexes individuals and j indeces 
        ' Note that indeces must start from 0 as this is how mixtures results are expexted
        Dim denominator, numerator As Double
        Dim i, j, nInd As Integer
        Dim MixingProbability(,) As Double
        Dim n, NPops As Integer

        ' Both dimensions are taken as zero-based; m must hold at least NPops entries or indexing
        ' m fails.
        nInd = ProbGenotypesFromBaseline.GetUpperBound(0) + 1
        NPops = ProbGenotypesFromBaseline.GetUpperBound(1) + 1

        ' An empty dimension has upper bound -1, so its count is 0 and error 9999 is raised.
        If nInd = 0 Then Err.Raise(9999, , "Function: ProbabilityMultilocusGenotypeInMixture")
        If NPops = 0 Then Err.Raise(9999, , "Function: ProbabilityMultilocusGenotypeInMixture")

        ReDim MixingProbability(nInd - 1, NPops - 1)

        For j = 0 To NPops - 1
            For i = 0 To nInd - 1
                numerator = 0
                denominator = 0

                numerator = ProbGenotypesFromBaseline(i, j) * m(j)

                ' The denominator is the same for every j in a row; it is recomputed here for each
                ' j.
                For n = 0 To NPops - 1
                    denominator = denominator + ProbGenotypesFromBaseline(i, n) * m(n)
                Next n
                ' A zero denominator, for example when no population has data, sets the cell to 0
                ' instead of dividing.
                If denominator = 0 Then
                    MixingProbability(i, j) = 0
                Else
                    MixingProbability(i, j) = numerator / denominator
                End If
                ' A value outside [0, 1] can only come from negative contributions or
                ' probabilities; such input raises error 9999.
                If MixingProbability(i, j) > 1 Then Err.Raise(9999, , "Function: ProbabilityMultilocusGenotypeInMixture")
                If MixingProbability(i, j) < 0 Then Err.Raise(9999, , "Function: ProbabilityMultilocusGenotypeInMixture")
            Next i
        Next j
        Return MixingProbability
    End Function
    ''' <summary>
    ''' Returns an nMixture by nPops matrix. Each cell is the product of per-locus genotype
    ''' probabilities over the loci that are used.
    ''' </summary>
    Public Function MixturesAnalysis_ProbabilityMultilocusGenotypesFromBaseline(ByVal BaselineAndMixture As BaselineMixture, ByVal strSamplingZeroStrategy As String) As Double(,)
        ' Estimates the probabilities of multilocus genotypes observed in the mixture arising from baseline populations
        Dim ArePopOrLocusUsed As Boolean = True
        Dim ai1, ai2, ip As Integer
        Dim AlleleCounts(,,) As Integer
        Dim AlleleFrequencies(,,) As Double
        Dim CountAllele1, CountAllele2 As Integer
        Dim i As Integer
        Dim j As Integer
        Dim LocusHasData() As Boolean
        Dim MixtureGenotypes(,,) As Integer
        Dim nAlleles() As Int32
        Dim nLoci As Int32
        Dim nMixture As Integer
        Dim nPops As Int32
        Dim nSamplingGenotypes As Integer
        Dim PopHasData() As Boolean
        Dim ProbMultilocusGenotypeInBaseline As Double
        Dim ProbGenotypesBaseline(,,) As Double
        Dim ProbGenotypesFromBaseline(,) As Double
        Dim ProbRminus As Double
        Dim ProbS2minus As Double
        Dim SampleSizes(,) As Int32
        Dim VariableBaselineInMixture(,) As Boolean

        ' Get data structures
        nPops = BaselineAndMixture.NPops
        MixtureGenotypes = BaselineAndMixture.MixtureGenotypes
        AlleleFrequencies = BaselineAndMixture.AlleleFrequencies
        AlleleCounts = BaselineAndMixture.AlleleCounts
        SampleSizes = BaselineAndMixture.SampleSizes
        nAlleles = BaselineAndMixture.NAlleles
        nMixture = BaselineAndMixture.NMixture
        nLoci = BaselineAndMixture.NLoci
        PopHasData = BaselineAndMixture.UsePop
        LocusHasData = BaselineAndMixture.UseLocus
        VariableBaselineInMixture = BaselineAndMixture.DataMissing
        ProbGenotypesBaseline = BaselineAndMixture.AlleleFrequenciesEstimated

        If nMixture = 0 Then Err.Raise(9999)
        ReDim ProbGenotypesFromBaseline(nMixture - 1, nPops - 1)

        For i = 0 To nMixture - 1 ' for every individual
            For j = 0 To nPops - 1 ' for all baeline populations
                If PopHasData(j) = False Then
                    ' Populations without data get 0, which gives them zero membership in the
                    ' mixing step.
                    ProbGenotypesFromBaseline(i, j) = 0
                Else
                    ProbGenotypesFromBaseline(i, j) = 1
                    ' next add locus values
                    For ip = 0 To nLoci - 1
                        ' Skipped loci and loci where both alleles are -1 (missing) leave the
                        ' product unchanged.
                        If LocusHasData(ip) = False Then Continue For
                        ai1 = MixtureGenotypes(i, ip, 0)
                        ai2 = MixtureGenotypes(i, ip, 1)
                        If ai1 = -1 And ai2 = -1 Then Continue For
                        If ai1 <> -1 Then CountAllele1 = AlleleCounts(j, ip, ai1)
                        If ai2 <> -1 Then CountAllele2 = AlleleCounts(j, ip, ai2)
                        nSamplingGenotypes = SampleSizes(j, ip)
                        ' Only "RM" is handled. "ML" and any other strategy string raise error
                        ' 9999.
                        Select Case strSamplingZeroStrategy ' In this process, n is the number of alleles in baseline sample
                            Case "ML" ' actually, this is strategy "triple zero", but ML makes sence with "double zero" 
                                ' (all ni are equal to 0, and overall n=1, and ML estimate of p0=1)
                                Err.Raise(9999)
                            Case "RM" ' "Add one"  aka "Mountain" aka Rannala and Mountain (1997)
                                ' if 1) Data exists; 2) Original data indicates the presence of at least 1 gene copy
                                '   and 3) Ai has an ambiguous genotype, find relative contribution of possible genotypes
                                If VariableBaselineInMixture(j, ip) = ArePopOrLocusUsed And ai1 <> -1 And ai2 <> -1 Then
                                    ProbS2minus = ProbGenotypesBaseline(j, ip, ai1)
                                    ProbRminus = ProbGenotypesBaseline(j, ip, ai2)
                                    ' since we already know an individual is baselin, diploidy
                                    If ai1 = ai2 Then ProbMultilocusGenotypeInBaseline = ProbS2minus * ProbRminus _
                                    Else ProbMultilocusGenotypeInBaseline = 2 * ProbS2minus * ProbRminus
                                End If
                                ' if 1) Data exists (ai1 missing); 2) Original data indicates the presence of at least 1 gene copy
                                If VariableBaselineInMixture(j, ip) = ArePopOrLocusUsed And ai1 = -1 Then _
                                ProbMultilocusGenotypeInBaseline = ProbGenotypesBaseline(j, ip, ai2) ' does not depend upon the genotype in baseline
                                If VariableBaselineInMixture(j, ip) = ArePopOrLocusUsed And ai2 = -1 Then _
                                ProbMultilocusGenotypeInBaseline = ProbGenotypesBaseline(j, ip, ai1) ' does not depend upon the genotype in baseline
                                ' If 1) Data does not exist; 2) Genotype is unambiguous
                                If VariableBaselineInMixture(j, ip) = False And ai1 <> -1 And ai2 <> -1 Then
                                    If ai1 = ai2 Then
                                        ProbMultilocusGenotypeInBaseline = (CountAllele1 + 1 / nAlleles(ip) + 1) * (CountAllele2 + 1 / nAlleles(ip))
                                        ProbMultilocusGenotypeInBaseline = ProbMultilocusGenotypeInBaseline / (nSamplingGenotypes + 2)
                                        ProbMultilocusGenotypeInBaseline = ProbMultilocusGenotypeInBaseline / (nSamplingGenotypes + 1)
                                    Else
                                        ' Heterozygote with counts c1, c2, K alleles and n sampled
                                        ' genotypes: 2(c1 + 1/K)(c2 + 1/K) / ((n + 2)(n + 1)).
                                        ' Example: c1 = 3, c2 = 5, K = 4, n = 10 gives 2 * 3.25 *
                                        ' 5.25 / 132 ≈ 0.2585.
                                        ProbMultilocusGenotypeInBaseline = 2 * (CountAllele1 + 1 / nAlleles(ip))
                                        ProbMultilocusGenotypeInBaseline = ProbMultilocusGenotypeInBaseline * (CountAllele2 + 1 / nAlleles(ip))
                                        ProbMultilocusGenotypeInBaseline = ProbMultilocusGenotypeInBaseline / (nSamplingGenotypes + 2)
                                        ProbMultilocusGenotypeInBaseline = ProbMultilocusGenotypeInBaseline / (nSamplingGenotypes + 1)
                                    End If
                                End If
                                'Ai has a genotype represented, Aj is missing
                                If VariableBaselineInMixture(j, ip) = False And ai1 = -1 Then
                                    ' With one allele missing, only the single observed allele's
                                    ' probability (c + 1/K) / (n + 1) is used.
                                    ProbMultilocusGenotypeInBaseline = (CountAllele2 + 1 / nAlleles(ip)) / (nSamplingGenotypes + 1)
                                End If
                                If VariableBaselineInMixture(j, ip) = False And ai2 = -1 Then
                                    ProbMultilocusGenotypeInBaseline = (CountAllele1 + 1 / nAlleles(ip)) / (nSamplingGenotypes + 1)
                                End If
                            Case Else
                                Err.Raise(9999)
                        End Select
                        ProbGenotypesFromBaseline(i, j) = ProbGenotypesFromBaseline(i, j) * ProbMultilocusGenotypeInBaseline
                    Next ip
                End If
            Next j
        Next i
        Return ProbGenotypesFromBaseline
    End Function
    ''' <summary>
    ''' Ties keep the first column because the comparison is strict.
    ''' </summary>
    Public Function EstimateOrigins(ByVal ProbGenotypes(,) As Double) As Integer()
        ' Provides a Loglikelihood estimate of population of origin for each individual
        'Returns index of the baseline population of origin
        'ProbGenotypes should be a matrix of pobability of each individual's genotype 
        ' arising from each baseline population
        'Rows are the individuals; columns the baseline populations
        ' If more than one pop has the same probability, the FIRST one is reported
        Dim i, j, Index As Integer
        Dim MaxProbability As Double
        Dim nInd As Integer
        Dim npops As Integer
        Dim PopOfOrigin() As Integer

        ' The result has one entry per row (first dimension), and each entry is a column index.
        nInd = ProbGenotypes.GetUpperBound(1) + 1
        npops = ProbGenotypes.GetUpperBound(0) + 1
        ReDim PopOfOrigin(npops - 1)
        For i = 0 To npops - 1
            MaxProbability = 0
            ' A row whose entries are all 0 or below keeps -1 as its result.
            Index = -1
            For j = 0 To nInd - 1
                If ProbGenotypes(i, j) > MaxProbability Then
                    MaxProbability = ProbGenotypes(i, j)
                    Index = j
                End If
            Next j
            PopOfOrigin(i) = Index
        Next i
        EstimateOrigins = PopOfOrigin
    End Function

End Module
