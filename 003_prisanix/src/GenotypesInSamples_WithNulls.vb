''' <summary>
''' Extends the genotype table with estimates that allow for an unobserved null allele at chosen
''' loci. EstimateNullAlleleFrequencies_EM fills AlleleFrequenciesNullAdjusted, NullFrequency and
''' BetaEstimated per population and locus. Loci not flagged in NullPresent copy the observed
''' frequencies; flagged loci get many randomly started EM fits, and the fit with the highest
''' log-likelihood is kept. The report methods and DsNullCorrected read those arrays, so the
''' estimator must run first. A missing genotype (-1) is modelled as either a null homozygote or a
''' failure occurring at rate beta.
''' </summary>
Public Class GenotypesInSamples_WithNulls
    Inherits CGenotypesInSamples
    Private mNullPresent() As Boolean
    ''' <summary>
    ''' Indexed [population, locus, allele] and sized to MaxNAlleles, so slots past a locus's allele
    ''' count stay 0.
    ''' </summary>
    Public AlleleFrequenciesNullAdjusted(,,) As Double
    ''' <summary>
    ''' Indexed [population, locus]; 0 at loci without a null.
    ''' </summary>
    Public NullFrequency(,) As Double
    ''' <summary>
    ''' Indexed [population, locus]: the extra probability that a genotype is missing beyond null
    ''' homozygosity; it stays 0 at loci without a null.
    ''' </summary>
    Public BetaEstimated(,) As Double

    Public Property NullPresent() As Boolean()
        Get
            ' Allocates an all-False array on first read, so every locus counts as null-free until
            ' set. AlleleFrequenciesToStringWithNulls reads the backing field directly and relies
            ' on this having happened.
            If mNullPresent Is Nothing Then
                ReDim mNullPresent(0 To NLoci - 1)
            End If
            Return mNullPresent
        End Get
        Set(ByVal Value As Boolean())
            mNullPresent = Value
        End Set
    End Property
    ''' <summary>
    ''' Builds one tab-separated table per locus: population, 2N gene count, null frequency, then
    ''' adjusted allele frequencies to 8 decimals. The text goes to the desktop log after the log is
    ''' cleared.
    ''' </summary>
    Public Sub WriteAlleleFrequenciesWithNullsToFile(ByVal strPath As String)
        Dim i, j, k As Integer
        Dim a As New System.Text.StringBuilder
        For i = 0 To NLoci - 1
            a.AppendLine()
            a.AppendLine()
            a.Append("LOCUS" & vbTab & LocusIDs(i))
            a.AppendLine()
            a.AppendLine()
            a.Append(vbTab & "SAMPLE".PadRight(MaxL_PopIDs) & vbTab & "2N" & vbTab & "Null".PadRight(10) & vbTab)
            For j = 0 To NAlleles(i) - 1
                a.Append(AlleleIDs(i, j).PadRight(10))
                If j < NAlleles(i) - 1 Then
                    a.Append(vbTab)
                Else
                    a.AppendLine()
                End If
            Next j

            For j = 0 To NPops - 1
                a.Append(Space(5) & vbTab)
                a.Append(PopIDs(j).PadRight(MaxL_PopIDs) & vbTab)
                a.Append(CStr(2 * NGenotypesPopLocus(j, i)) & vbTab)
                ' Null-free loci print a literal 0, so NullFrequency is not read for them.
                If NullPresent(i) = False Then
                    a.Append("0".PadRight(10))
                Else
                    a.Append(Format(NullFrequency(j, i), "0.00000000"))
                End If
                a.Append(vbTab)
                For k = 0 To NAlleles(i) - 1
                    a.Append(Format(AlleleFrequenciesNullAdjusted(j, i, k), "0.00000000"))
                    If k < NAlleles(i) - 1 Then
                        a.Append(vbTab)
                    Else
                        a.AppendLine()
                    End If
                Next k
            Next j
        Next i
        ClearDesktopLog()
        WriteToDesktopLog(a.ToString)
    End Sub
    ''' <summary>
    ''' Computes Nei's standard distance for every population pair, with the null counted as one
    ''' more allele. Per locus with data in both samples, it adds Jx and Jy (sums of squared
    ''' frequencies, corrected as (J*n-1)/(n-1)) and Jxy (sum of products). These are averaged over
    ''' counted loci, and the distance is -ln(Jxy/sqrt(Jx*Jy)). Despite their names,
    ''' DsrAveAcrossAlleles, SsHomozygotesDifferentPopPop and DsrAveAcrossAlleles2 hold Jx, Jy and
    ''' Jxy. The result is symmetric with a zero diagonal.
    ''' </summary>
    Public Function DsNullCorrected() As Double(,)
        Dim i, j, k As Integer
        Dim DsR(mNPops - 1, mNPops - 1) As Double
        Dim SampleSizeZeroPresent As Boolean
        Dim DsrAveAcrossAlleles, SsHomozygotesDifferentPopPop As Double
        Dim SsHomozygotesSamePopPop1, SsHomozygotesDifferentPopPop1 As Double
        Dim DsrAveAcrossAlleles2, SsHomozygotesSamePopPop2 As Double

        For i = 0 To mNPops - 1
            For j = i + 1 To mNPops - 1
                'Clear summary statistics
                DsrAveAcrossAlleles = 0
                SsHomozygotesDifferentPopPop = 0
                DsrAveAcrossAlleles2 = 0
                Dim NumberOfLoci As Integer = 0

                For k = 0 To NLoci - 1
                    SampleSizeZeroPresent = mSampleSizes(i, k) * mSampleSizes(j, k) = 0
                    If SampleSizeZeroPresent Then
                        GoTo NextLocus
                    End If
                    'Clear locus variables
                    NumberOfLoci += 1
                    SsHomozygotesSamePopPop1 = 0
                    SsHomozygotesDifferentPopPop1 = 0
                    SsHomozygotesSamePopPop2 = 0

                    For l As Integer = 0 To NAlleles(k) - 1
                        SsHomozygotesSamePopPop1 += AlleleFrequenciesNullAdjusted(i, k, l) ^ 2
                        SsHomozygotesDifferentPopPop1 += AlleleFrequenciesNullAdjusted(j, k, l) ^ 2
                        SsHomozygotesSamePopPop2 += AlleleFrequenciesNullAdjusted(i, k, l) * AlleleFrequenciesNullAdjusted(j, k, l)
                    Next
                    SsHomozygotesSamePopPop1 += NullFrequency(i, k) ^ 2
                    SsHomozygotesDifferentPopPop1 += NullFrequency(j, k) ^ 2
                    SsHomozygotesSamePopPop2 += NullFrequency(i, k) * NullFrequency(j, k)

                    ' Correction example: frequencies 0.5 and 0.5, no null, n = 10 gives J = 0.5,
                    ' which becomes (5-1)/9 = 0.444.
                    SsHomozygotesSamePopPop1 = ((SsHomozygotesSamePopPop1 * mSampleSizes(i, k)) - 1) / (mSampleSizes(i, k) - 1)
                    SsHomozygotesDifferentPopPop1 = ((SsHomozygotesDifferentPopPop1 * mSampleSizes(j, k)) - 1) / (mSampleSizes(j, k) - 1)
                    DsrAveAcrossAlleles += SsHomozygotesSamePopPop1
                    SsHomozygotesDifferentPopPop += SsHomozygotesDifferentPopPop1
                    DsrAveAcrossAlleles2 += SsHomozygotesSamePopPop2
NextLocus:
                Next k   'k; locus

                ' If no locus had data for both, these become 0/0 = NaN; neither test below then
                ' holds, and the entry keeps its default 0.
                DsrAveAcrossAlleles = DsrAveAcrossAlleles / NumberOfLoci
                SsHomozygotesDifferentPopPop = SsHomozygotesDifferentPopPop / NumberOfLoci
                DsrAveAcrossAlleles2 = DsrAveAcrossAlleles2 / NumberOfLoci

                ' When the product is not positive, Jy = 0 sets 9999 and overrides Jx = 0; any
                ' other case leaves 0.
                If DsrAveAcrossAlleles * SsHomozygotesDifferentPopPop > 0 Then
                    DsR(i, j) = -Math.Log(DsrAveAcrossAlleles2 / Math.Sqrt(SsHomozygotesDifferentPopPop * DsrAveAcrossAlleles))
                Else
                    If DsrAveAcrossAlleles = 0 Then
                        DsR(i, j) = 0
                    End If
                    If SsHomozygotesDifferentPopPop = 0 Then
                        DsR(i, j) = 9999
                    End If
                End If
                DsR(j, i) = DsR(i, j)
            Next     'J, population
        Next     'I, population:

        Return DsR
    End Function

    ''' <summary>
    ''' Returns the same NullFrequency array it fills.
    ''' </summary>
    Public Function EstimateNullAlleleFrequencies_EM() As Double(,)
        Dim maxNIterationsInEMAlgorithm As Integer = 100

        ' Re-dimensioned on each call, which discards earlier estimates.
        ReDim AlleleFrequenciesNullAdjusted(NPops - 1, NLoci - 1, MaxNAlleles - 1)
        ReDim NullFrequency(NPops - 1, NLoci - 1)
        ReDim BetaEstimated(NPops - 1, NLoci - 1)

        Dim locus As Integer
        For locus = 0 To NLoci - 1
            'Without a null allele the adjusted frequencies are the observed ones and the null frequency is zero.
            If NullPresent(locus) = False Then
                Dim i, k As Integer
                For i = 0 To NPops - 1
                    For k = 0 To NAlleles(locus) - 1
                        AlleleFrequenciesNullAdjusted(i, locus, k) = mAlleleFrequencies(i, locus, k)
                    Next k
                    NullFrequency(i, locus) = 0
                Next i
            End If          '               If NullPresent(locus) = False then
            If NullPresent(locus) Then
                Dim nAllelesAtLocus As Integer = NAlleles(locus)
                Dim pop As Integer
                For pop = 0 To NPops - 1

                    '==Estimate null allele frequencies at Hardy-Weinberg equilibrium using EM Algorithm
                    Dim pmaleTemp(nAllelesAtLocus - 1) As Double
                    Dim pmaleTemp1(nAllelesAtLocus - 1) As Double
                    Dim NMissingGenotypes As Integer = 0
                    Dim Counts(nAllelesAtLocus - 1, nAllelesAtLocus - 1) As Integer

                    Dim ind As Integer
                    ' Counts holds unordered genotypes in its upper triangle (a <= b), and any -1
                    ' allele marks the individual missing. NIndsPerPop still includes missing
                    ' individuals, so the EM's N is the full sample.
                    For ind = 0 To NIndsPerPop(pop) - 1
                        Dim a As Integer = mGenotypes(pop, ind, locus, 0)
                        Dim b As Integer = mGenotypes(pop, ind, locus, 1)
                        If a = -1 Or b = -1 Then
                            NMissingGenotypes += 1
                        Else
                            If b < a Then SwapIntegers(a, b)
                            Counts(a, b) += 1
                        End If
                    Next ind

                    Dim maxLL As Double = -999999
                    Dim pnBest As Double = -1
                    Dim betaBest As Double
                    Dim cc As Integer
                    Dim LogLikelihoodAlleleFreq As Double
                    Dim betaTemp1 As Double
                    Dim pnTemp1 As Double

                    ' Each pass starts from fresh random values inside
                    ' EstimateNullAlleleFrequencyForPopLocus_EM, so repeats let a better optimum
                    ' be found.
                    For cc = 0 To maxNIterationsInEMAlgorithm - 1
                        EstimateNullAlleleFrequencyForPopLocus_EM(NIndsPerPop(pop), Counts, NMissingGenotypes, pmaleTemp, pnTemp1, betaTemp1)
                        LogLikelihoodAlleleFreq = LogLikelihoodAlleleFrequencies(Counts, NMissingGenotypes, pmaleTemp, pnTemp1, betaTemp1)
                        'Keep the trial estimates that have the largest likelihood.
                        If LogLikelihoodAlleleFreq <> 0 Then
                            If LogLikelihoodAlleleFreq > maxLL Then
                                maxLL = LogLikelihoodAlleleFreq
                                pnBest = pnTemp1
                                betaBest = betaTemp1
                                Dim k As Integer
                                For k = 0 To nAllelesAtLocus - 1
                                    pmaleTemp1(k) = pmaleTemp(k)
                                Next k
                            End If
                        End If
                    Next cc

                    Dim k1 As Integer
                    For k1 = 0 To NAlleles(locus) - 1
                        AlleleFrequenciesNullAdjusted(pop, locus, k1) = pmaleTemp1(k1)
                    Next k1
                    NullFrequency(pop, locus) = pnBest
                    ' pnBest stays -1 only when no trial was accepted, and that case raises error
                    ' 9999.
                    If NullFrequency(pop, locus) = -1 Then Err.Raise(9999)
                    BetaEstimated(pop, locus) = betaBest
                Next pop
            End If
        Next locus
        EstimateNullAlleleFrequencies_EM = NullFrequency
    End Function
    ''' <summary>
    ''' Produces a fixed-width report. The name column is as wide as the longest population or locus
    ''' ID, and BETA and NULL columns appear only at loci with a null. Values are shown to 3
    ''' decimals, and loci are separated by two blank lines.
    ''' </summary>
    Public Function AlleleFrequenciesToStringWithNulls() As String
        Dim i, j, k As Integer
        Dim dummy As New System.Text.StringBuilder
        Dim maxLPopID As Integer

        For i = 0 To NPops - 1
            If Len(PopIDs(i)) > maxLPopID Then
                maxLPopID = Len(PopIDs(i))
            End If
        Next
        For j = 0 To NLoci - 1
            If Len(LocusIDs(j)) > maxLPopID Then
                maxLPopID = Len(LocusIDs(j))
            End If
        Next j

        For j = 0 To NLoci - 1
            dummy.Append(LocusIDs(j) & vbCrLf) ' [[locus name]]
            ' spaces...      beta [spaces] null [spaces] allele1 [spaces] allele2...
            dummy.Append(Space(maxLPopID))
            dummy.Append(Space(4))
            ' Reads mNullPresent directly, which is Nothing unless NullPresent was read or
            ' assigned earlier.
            If mNullPresent(j) Then
                dummy.Append("BETA ")
                dummy.Append(Space(2))
                dummy.Append("NULL ")
                dummy.Append(Space(2))
            End If
            For k = 0 To NAlleles(j) - 1 ' allele ids
                dummy.Append(AlleleIDs(j, k).PadRight(5))
                If k < NAlleles(j) - 1 Then dummy.Append(Space(2))
            Next k
            dummy.Append(vbCrLf)
            For i = 0 To NPops - 1  'population loci frequencies
                dummy.Append(PopIDs(i).PadRight(maxLPopID))
                dummy.Append(Space(4))
                If mNullPresent(j) Then
                    dummy.Append(Format(BetaEstimated(i, j), "0.000"))
                    dummy.Append(Space(2))
                    dummy.Append(Format(NullFrequency(i, j), "0.000"))
                    dummy.Append(Space(2))
                End If
                For k = 0 To NAlleles(j) - 1
                    dummy.Append(Format(AlleleFrequenciesNullAdjusted(i, j, k), "0.000"))
                    If k < NAlleles(j) - 1 Then dummy.Append(Space(2))
                Next k
                dummy.Append(vbCrLf)
            Next i
            If j < NLoci - 1 Then dummy.Append(vbCrLf & vbCrLf)
        Next j

        Return dummy.ToString

    End Function
    ''' <summary>
    ''' Runs one EM fit for a single population and locus. A visible homozygote aa is either aa or
    ''' a/null, and a missing genotype has probability beta + (1-beta)pn^2. Each round replaces p
    ''' and pn with expected allele copies over 2N, and beta with expected failures over N. It stops
    ''' once the summed absolute change of all estimates is at most 1e-8, with no iteration cap.
    ''' </summary>
    Public Sub EstimateNullAlleleFrequencyForPopLocus_EM(ByVal N As Integer, ByVal Counts(,) As Integer, ByVal nmm As Integer, ByRef p() As Double, ByRef pn As Double, ByRef beta As Double)

        ' N IS THE NUMBER OF INDIVIDUALS SAMPLED
        ' nmm IS THE NUMBER OF INDIVIDUALS SAMPLED IN THE POPULATION-LOCUS
        '     COMBINATION WHERE ALL ALLELES WERE NOT EXPRESSED.  THESE ARE
        '     INDIVIDUALS WHERE WE COULD NOT DETERMINE THE GENOTYPE.
        ' P REFERS TO THE CAPITAL PI SYMBOL WHICH IS USED IN THE DORNELOR AND TABACHNICK WEIR PAPERS.
        ' TO SAVE ON WRITING, I USED THE FOLLOWING INSTEAD OF SUBSCRIPTS:
        ' PN IS PI-SUB-N WHICH IS THE MARGINAL FREQUENCY DUE TO THE NULL ALLLELE.
        ' P IS PI-SUB-I IS FIRST ALLELE OF THE LOCUS THAT AN INDIVIDUAL POSSESSES
        ' AND NOT THE INVERSE OF PI WHICH CARRIES THE SAME MEANING FOR THIS FORTRAN CODE.
        '
        Dim pmalePrev, pmaleAve As Double   ' THE PREVIOUSLY ESTIMATED MARGINAL ALLELE FROM ALL OTHER INDIVIDUALS
        ' (THE SERIF USED IN THE DORNELOR AND TABACHNICK WEIR PAPERS AND DENOTED PERHAPS
        ' A "RUNNING AVERAGE ACROSS ALL INDIVIDUALS IN THE POPULATION-LOCUS COMBINATION (I THINK).
        ' I CHANGED THE NOTATION FOR THIS VARIABLE FROM IN THE FORTRAN CODE FROM
        ' "PMAVE" TO "PMAVE IN ORDER NOT TO BE CONFUSED WITH THE MAVE VARIABLE.  THIS ALLELE
        ' FREQUENCY IS THAT FOR THE ONE ALLELE THAT AN INDIVIDUAL IN THE POPULATION-SAMPLE HAS.
        Dim a, b As Integer
        Dim ua, Count, m As Integer
        Dim pmaleTemp(p.Length - 1) As Double
        ' p is ByRef, so the caller receives a new zeroed array of the same length.
        ReDim p(p.Length - 1)
        Dim difmax, dif, pnNumerator, betaPrev As Double
        Dim q() As Double

        ' The first p.Length values seed p and the last seeds pn.
        q = BrokenStickNumbers(p.Length + 1)
        For a = 0 To p.Length - 1
            p(a) = q(a)
        Next a
        pn = q(p.Length)
        beta = 0.1 * RandomDouble()

        Do
            For a = 0 To p.Length - 1
                m = Counts(a, a)  'm is the number of homozygotes of the aa+pn type
                pmaleAve = p(a)
                If (pmaleAve + (2.0# * pn)) > 0.0# Then
                    ' Visible aa is true aa (2 copies, weight p^2) or a/null (1 copy, weight
                    ' 2*p*pn), giving 2m(p+pn)/(p+2pn). With m = 10, p = 0.3, pn = 0.1: 20*0.4/0.5
                    ' = 16.
                    pmaleTemp(a) = 2 * m * (pmaleAve + pn) / (pmaleAve + (2.0# * pn))
                End If
                For b = 0 To p.Length - 1
                    If a <> b Then
                        If a < b Then
                            Count = Counts(a, b)
                        End If
                        If b < a Then
                            Count = Counts(b, a)
                        End If
                        ' Each heterozygote ab adds one copy of a.
                        pmaleTemp(a) += Count
                    End If
                Next b
                If (beta + (pn ^ 2) - (beta * (pn ^ 2))) > 0.0# Then
                    ' Missing individuals that are failures rather than null homozygotes carry an
                    ' expected 2p copies of a each.
                    pmaleTemp(a) += (2 * nmm * beta / (beta + (pn ^ 2) - (beta * (pn ^ 2)))) * pmaleAve
                End If
                pmaleTemp(a) /= (2 * N)
            Next a

            pnNumerator = 0.0#
            For a = 0 To p.Length - 1
                m = Counts(a, a) 'm is the number of homozygotes of the aa+pn type
                pmaleAve = p(a)
                If (pmaleAve + (2.0# * pn)) > 0.0# Then
                    ' Each visible homozygote holds an expected 2pn/(p+2pn) null copies. The
                    ' missing term adds 2 copies per null homozygote and 2pn per failure.
                    pnNumerator += m * (2.0# * pn) / (pmaleAve + (2.0# * pn))
                End If
            Next a
            If (beta + (pn ^ 2) - (beta * (pn ^ 2))) > 0.0# Then
                pnNumerator += 2 * nmm * ((1.0# - beta) * (pn ^ 2) + (beta * pn)) / (beta + (pn ^ 2) - (beta * (pn ^ 2)))
            End If

            pnNumerator /= (2 * N)
            ' A new pn outside 0 to 1, or NaN, aborts with error 9999.
            If pnNumerator < 0.0# Then Err.Raise(9999)
            If pnNumerator > 1.0# Then Err.Raise(9999)
            If Double.IsNaN(pnNumerator) Then Err.Raise(9999)
            Dim betaNumerator As Double
            If (beta + (pn ^ 2) - (beta * (pn ^ 2))) > 0.0# Then
                ' New beta is the expected share of the N individuals that are failures. With N =
                ' 50, nmm = 5, beta = 0.05, pn = 0.1, the denominator is 0.0595 and beta becomes
                ' 0.1*0.05/0.0595 = 0.084. If beta and pn are both 0, beta becomes 0.
                betaNumerator = ((nmm / N) * beta / (beta + (pn ^ 2) - (beta * (pn ^ 2))))
            End If
            If Double.IsNaN(beta) Then
                Err.Raise(9999)
            End If
            difmax = 0.0#
            For a = 0 To p.Length - 1
                difmax += Math.Abs(p(a) - pmaleTemp(a))
                p(a) = pmaleTemp(a)
                pmaleTemp(a) = 0.0#
            Next a
            difmax += Math.Abs(pn - pnNumerator)
            pn = pnNumerator
            pnNumerator = 0.0#
            difmax += Math.Abs(beta - betaNumerator)
            beta = betaNumerator
            betaNumerator = 0.0#

        Loop While difmax > 1.0E-8

        'Return Values: p, pn, beta

    End Sub

    ''' <summary>
    ''' Log-likelihood of the tally: aa has probability (1-beta)(p^2+2*p*pn), ab has
    ''' (1-beta)*2*p_a*p_b, and missing has (1-beta)*pn^2+beta. Only the upper triangle of Counts is
    ''' read. A zero probability for an observed class raises error 9999, and with no counts and no
    ''' missing genotypes the result is 0.
    ''' </summary>
    Public Function LogLikelihoodAlleleFrequencies(ByVal Counts(,) As Integer, ByVal nmm As Integer, ByVal p() As Double, ByVal pn As Double, ByVal beta As Double)
        Dim i, j As Integer
        Dim NumberOfAlleles As Integer = p.Length
        Dim LL As Double
        Dim TempForP1, TempForP2 As Double
        For i = 0 To NumberOfAlleles - 1
            For j = i To NumberOfAlleles - 1
                If Counts(i, j) > 0 Then
                    If i = j Then
                        TempForP1 = (1 - beta) * (p(i) ^ 2) + ((1 - beta) * 2 * p(i) * pn)
                        If TempForP1 = 0 And Counts(i, j) > 0 Then Err.Raise(9999)
                        LL += Counts(i, j) * Math.Log(TempForP1)
                        If Double.IsNaN(LL) Then Err.Raise(9999)
                    End If
                    If i <> j Then
                        TempForP2 = (1 - beta) * 2 * p(i) * p(j)
                        If TempForP2 = 0 And Counts(i, j) > 0 Then Err.Raise(9999)
                        LL += Counts(i, j) * Math.Log(TempForP2)
                        If Double.IsNaN(LL) Then Err.Raise(9999)
                    End If
                End If
            Next j
        Next i

        If nmm > 0 Then
            TempForP1 = (1 - beta) * (pn ^ 2) + beta
            If TempForP1 = 0 Then Err.Raise(9999)
            LL += nmm * Math.Log(TempForP1)
        End If

        If Double.IsNaN(LL) Then Err.Raise(9999)
        Return LL
    End Function
    Public Sub CalculateListOfGenotypeCounts()

    End Sub
End Class
