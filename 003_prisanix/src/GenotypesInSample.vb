' Holds diploid genotypes for one sample as a three-way integer array of individual, locus and
' allele copy, where each value is a zero-based allele index or -1 for a missing allele, and
' derives population-genetic statistics from it. Data arrive from a generic text file, from a
' GENEPOP file, or from one of several simulations that draw allele frequencies per locus, build
' genotypes from them and call ClearData first. Allele counts, frequencies, sample sizes, allele
' numbers, genotype counts and padded locus names are computed lazily by their property getters
' and cached in private fields. Any code that replaces Genotypes must therefore clear those caches
' before reading them again. The heterozygosity, Hardy-Weinberg and text-formatting methods all
' read through these cached properties.
Imports System.Windows.Forms
Imports stdtbx
Imports stdtbx.Statistics
Imports stdtbx.RandomNumbers
Imports stdtbx.Sorting
Imports stdtbx.MatrixProcedures
Imports stdtbx.StringProcedures
Imports stdtbx.FileProcedures


Public Class GenotypesInSample

    ''' <summary>
    ''' Free-text title; GENEPOPFileToString writes it as the first line, falling back to "Genepop
    ''' file" when empty, and ReadGENEPOPFile fills it from the file's title.
    ''' </summary>
    Public ID As String
    ''' <summary>
    ''' Locus names in locus-index order; FormatLocusIDs and the text outputs index it from 0 to
    ''' NLoci - 1, so it must hold at least NLoci entries.
    ''' </summary>
    Public LocusIDs() As String
    ''' <summary>
    ''' Indexed (individual, locus, copy) with copy 0 or 1; each value is a zero-based allele index
    ''' into the per-locus count, frequency and label arrays, or -1 for missing. An index at or
    ''' above NAlleles(L) breaks the lazy calculations, which use these values directly as
    ''' subscripts.
    ''' </summary>
    Public mGenotypes(,,) As Integer

    ''' <summary>
    ''' One label per individual, parallel to the first dimension of Genotypes.
    ''' </summary>
    Public SampleIDs() As String

    'counters that may not always have values
    Private mNInds As Integer
    ''' <summary>
    ''' Unlike mNInds, which the NInds getter rebuilds from the array when it is 0, mNLoci is only
    ''' assigned by the loaders, the simulations and ClearData, so NLoci stays 0 until one of them
    ''' runs.
    ''' </summary>
    Private mNLoci As Integer

    ''' <summary>
    ''' Indexed (locus, allele index): each allele count divided by the locus sample size, built on
    ''' the first read of AlleleFrequencies.
    ''' </summary>
    Private mAlleleFrequencies(,) As Double
    ''' <summary>
    ''' Frequencies each simulation draws alleles from, one BrokenStickNumbers vector per locus,
    ''' indexed (locus, allele index).
    ''' </summary>
    Public AlleleFrequenciesParametric(,) As Double
    ''' <summary>
    ''' Observed allele frequencies among simulated parents only, filled by SimulateGenotypes_RUG
    ''' and SimulateGenotypes_MonogamousPoissonFamilies; the offspring stored in Genotypes do not
    ''' contribute.
    ''' </summary>
    Public AlleleFrequenciesParents(,) As Double
    ''' <summary>
    ''' Count of each allele index per locus over all non-missing copies.
    ''' </summary>
    Private mAlleleCounts(,) As Integer
    ''' <summary>
    ''' Per-locus number of non-missing allele copies, not individuals: a locus typed in 10 diploids
    ''' gives 20.
    ''' </summary>
    Private mSampleSizes() As Integer
    ''' <summary>
    ''' Number of allele indices per locus; CountAlleles fills it as the largest index + 1, while
    ''' ConvertGenotypesToAlleleNumbers, the GENEPOP reader and the simulations set it directly.
    ''' </summary>
    Private mNAlleles() As Integer
    ''' <summary>
    ''' Width of the allele dimension in the count, frequency and label arrays; 0 means not yet
    ''' computed.
    ''' </summary>
    Private mMaxNAlleles As Integer
    ''' <summary>
    ''' Original allele labels per (locus, index), so the zero-based indices can be printed as the
    ''' codes read from file.
    ''' </summary>
    Private mAlleleIDs(,) As Integer
    ''' <summary>
    ''' Cache behind LocusIDsPadded; ClearData resets it to Nothing.
    ''' </summary>
    Private mLocusIDsEqualLength() As String
    ''' <summary>
    ''' Expected relatedness between simulated offspring pairs: 1 on the diagonal and 0.25 for each
    ''' shared parent, so full sibs get 0.5, half sibs 0.25 and unrelated pairs 0.
    ''' </summary>
    Private mRelatednessParametric(,) As Double



    ''' <summary>
    ''' Counts per (locus, lower allele, higher allele); only cells whose first allele index is not
    ''' above the second are ever filled.
    ''' </summary>
    Private mGenotypeCounts(,,) As Integer

    Public ReadOnly Property NLoci() As Integer
        Get
            Return Me.mNLoci
        End Get
    End Property

    ''' <summary>
    ''' Pads lazily on first read; the cached array is not rebuilt if LocusIDs changes later, unless
    ''' ClearData runs first.
    ''' </summary>
    Public ReadOnly Property LocusIDsPadded() As String()
        Get
            If Me.mLocusIDsEqualLength Is Nothing Then FormatLocusIDs()
            Return Me.mLocusIDsEqualLength
        End Get
    End Property


    ''' <summary>
    ''' Pads every locus name with trailing spaces to the length of the longest, so tabular output
    ''' lines up: names "L1" and "Locus22" both become 7 characters wide. mLenMax starts at 0, so
    ''' when every name is empty no padding is added.
    ''' </summary>
    Public Sub FormatLocusIDs()

        Dim L As Integer
        Dim mLenMax As Integer
        Dim i As Integer

        ' Sized from NLoci, so LocusIDs must already hold at least that many entries.
        ReDim Me.mLocusIDsEqualLength(NLoci - 1)

        For L = 0 To Me.NLoci - 1
            If Len(Me.LocusIDs(L)) > mLenMax Then
                mLenMax = Len(Me.LocusIDs(L))
            End If
        Next

        For L = 0 To Me.NLoci - 1
            Me.mLocusIDsEqualLength(L) = Me.LocusIDs(L).PadRight(mLenMax)
        Next


    End Sub


    ''' <summary>
    ''' Built by CountGenotypes on first read and cached until ClearData. The property is untyped,
    ''' so callers index the result late-bound as (locus, a1, a2).
    ''' </summary>
    Public ReadOnly Property GenotypeCounts()
        Get
            If Me.mGenotypeCounts Is Nothing Then
                Me.CountGenotypes()
            End If

            Return Me.mGenotypeCounts

        End Get
    End Property

    ''' <summary>
    ''' Permutation test for homozygote excess at each locus. Both alleles of every individual are
    ''' laid into one flat list, UStat scores the observed pairing, and the list is then passed
    ''' through RandomizeArray NRandomizations times and rescored after each pass. The p-value is
    ''' the fraction of rounds scoring strictly above the observed value: 37 of 1000 rounds above
    ''' gives 0.037. Frequencies come from AlleleFrequencies and stay fixed over all rounds.
    ''' </summary>
    Public Function HWTestPValuesRoussetRaymond(ByVal NRandomizations As Double) As Double()

        Dim L, R As Integer
        Dim BO As Double 'boot object
        Dim UO As Double 'U object
        Dim UBoot As Double
        Dim NumBoScoreAboveObs As Integer
        ' Positions 2i and 2i+1 hold individual i's two alleles, the same layout UStat reads back,
        ' so reordering the list changes which alleles are paired into genotypes.
        Dim mObservation(Me.NInds * 2 - 1) As Integer
        Dim UObs As Double
        Dim mPValues(Me.NLoci - 1) As Double
        Dim I As Integer
        Dim aS1, aS2, mS1, mS2, F1, F2 As Integer

        ' mObservation is refilled from Genotypes at the start of each locus, so the order left by
        ' the previous locus's rounds is overwritten.
        For L = 0 To Me.NLoci - 1
            For I = 0 To Me.NInds - 1
                aS1 = Genotypes(I, L, 0)
                aS2 = Genotypes(I, L, 1)

                mObservation(I * 2) = aS1
                mObservation(I * 2 + 1) = aS2


            Next

            UObs = CDbl(Me.UStat(L, mObservation))

            For R = 1 To NRandomizations
                RandomizeArray(mObservation)

                UBoot = CDbl(Me.UStat(L, mObservation))

                ' Strict greater-than: a round that only equals the observed score is not counted.
                If UBoot > UObs Then
                    mPValues(L) += 1
                End If

            Next

            ' mPValues(L) has served as the tally of exceeding rounds; dividing turns it into the
            ' fraction.
            mPValues(L) = mPValues(L) / NRandomizations

        Next


        Return mPValues

    End Function

    ''' <summary>
    ''' Sums 1/p over homozygous pairs in a flat allele list, where p is the frequency of the shared
    ''' allele at the locus. Pairs with either allele -1 add nothing. Example: homozygotes 0/0 and
    ''' 2/2 with frequencies 0.5 and 0.1 give 2 + 10 = 12, so homozygotes for rare alleles raise the
    ''' score most. The list must hold at least 2·NInds entries.
    ''' </summary>
    Public Function UStat(ByVal locus As Integer, ByRef GenotypeList() As Integer)

        Dim aS1, aS2 As Integer
        Dim UObs As Double
        Dim I As Integer


        For I = 0 To Me.NInds - 1
            aS1 = GenotypeList(I * 2)
            aS2 = GenotypeList(I * 2 + 1)

            If aS1 = -1 Then Continue For
            If aS2 = -1 Then Continue For

            If aS1 = aS2 Then
                UObs += 1 / Me.AlleleFrequencies(locus, aS1)
            End If

        Next

        Return UObs


    End Function

    ''' <summary>
    ''' Lists every unordered allele pair per locus with its count, labelled through AlleleIDs, then
    ''' a "?/?" line. a2 runs from a1 upward, matching the lower-then-higher layout CountGenotypes
    ''' fills.
    ''' </summary>
    Public Function GenotypeCountsToString()

        Dim L, I, J, P, C As Integer
        Dim strR As String
        Dim a1, a2 As Integer


        For L = 0 To Me.NLoci - 1
            strR += Me.LocusIDs(L) & vbCrLf

            For a1 = 0 To Me.NAlleles(L) - 1
                For a2 = a1 To Me.NAlleles(L) - 1
                    strR += CStr(Me.AlleleIDs(L, a1)) & "/" & CStr(Me.AlleleIDs(L, a2)) & ControlChars.Tab
                    strR &= Me.GenotypeCounts(L, a1, a2) & vbCrLf
                Next
            Next

            ' Only individuals whose two alleles are both -1 are counted here; a genotype with one
            ' missing copy appears neither in the pair lines nor in this line.
            C = 0
            For I = 0 To Me.NInds - 1
                a1 = Me.Genotypes(I, L, 0)
                a2 = Me.Genotypes(I, L, 1)
                If a1 = -1 And a2 = -1 Then
                    C += 1
                End If


            Next

            strR &= "?/?" & ControlChars.Tab & CStr(C) & vbCrLf

        Next

        Return strR

    End Function


    ''' <summary>
    ''' Tallies each genotype once with the smaller index first, so 3/1 and 1/3 both land in cell
    ''' (L, 1, 3). The array is sized from MaxNAlleles, which may call CountAlleles.
    ''' </summary>
    Public Sub CountGenotypes()

        ReDim Me.mGenotypeCounts(Me.NLoci - 1, Me.MaxNAlleles - 1, Me.MaxNAlleles - 1)

        Dim L, I, P, J, K, A1, A2 As Integer


        For L = 0 To Me.NLoci - 1
            For I = 0 To Me.NInds - 1
                A1 = Me.Genotypes(I, L, 0)
                A2 = Me.Genotypes(I, L, 1)
                ' After the swap any -1 sits in A1, since -1 is below every index, so the check
                ' below skips every genotype with a missing copy.
                If A1 > A2 Then SwapIntegers(A1, A2)
                If (A1 <> -1) And (A2 <> -1) Then
                    mGenotypeCounts(L, A1, A2) += 1
                End If
            Next
        Next

    End Sub


    ''' <summary>
    ''' Simulates NFamilies families of FamilySize members stored in consecutive blocks: the first
    ''' two slots are the mates, labelled F and M with the family number, and the remaining
    ''' FamilySize - 2 are offspring labelled family.offspring. Each offspring takes one random
    ''' allele from each mate. With FamilySize 5, family index 2 occupies slots 10 to 14, and slots
    ''' 12, 13 and 14 are named 3.1, 3.2 and 3.3. The F mate gets GOfMates and the M mate A1/A2.
    ''' </summary>
    Public Sub SimulateGenotypes_Families(ByVal NFamilies As Integer, ByVal FamilySize As Integer, ByVal Nl As Integer, ByVal Na As Integer)

        Dim f, c, L, A1, A2 As Integer
        Dim Hashmarks() As Double

        Dim NFemalesInFamily As Integer
        Dim NEnd As Integer

        NFemalesInFamily = FamilySize - 2

        NEnd = FamilySize * NFamilies
        Dim SampleCount As Integer
        Dim iFemaleInFamily As Integer
        Dim FirstMate As Integer
        Dim SecondMate As Integer
        Dim GOfEl As Integer
        Dim GOfMates(1) As Integer
        Dim One, Two As Integer

        ' Must come before the ReDim of Genotypes, because ClearData sets Genotypes to Nothing.
        Me.ClearData()
        ReDim Me.Genotypes(NEnd - 1, Nl - 1, 1)


        ReDim Me.AlleleFrequenciesParametric(Nl - 1, Na - 1)

        ReDim SampleIDs(NEnd - 1)
        For f = 0 To NFamilies - 1
            FirstMate = f * FamilySize
            SecondMate = FirstMate + 1

            'sample IDs
            SampleIDs(FirstMate) = "F" & CStr(f + 1)
            SampleIDs(SecondMate) = "M" & CStr(f + 1)
            For iFemaleInFamily = 1 To NFemalesInFamily
                GOfEl = SecondMate + iFemaleInFamily
                SampleIDs(GOfEl) = CStr(f + 1) & "." & CStr(iFemaleInFamily)
            Next

        Next


        For L = 0 To Nl - 1

            ' A fresh frequency vector per locus, so loci differ in allele distribution; values
            ' drawn from it are stored as allele indices 0 to Na - 1.
            Hashmarks = BrokenStickNumbers(Na)


            For A1 = 0 To Na - 1
                AlleleFrequenciesParametric(L, A1) = Hashmarks(A1)
            Next


            For f = 0 To NFamilies - 1

                FirstMate = f * FamilySize
                SecondMate = FirstMate + 1


                GOfMates(0) = RandomNumberDistribution(Hashmarks)
                GOfMates(1) = RandomNumberDistribution(Hashmarks)

                A1 = RandomNumberDistribution(Hashmarks)
                A2 = RandomNumberDistribution(Hashmarks)

                Genotypes(FirstMate, L, 0) = GOfMates(0)
                Genotypes(FirstMate, L, 1) = GOfMates(1)

                Genotypes(SecondMate, L, 0) = A1
                Genotypes(SecondMate, L, 1) = A2


                For iFemaleInFamily = 1 To NFemalesInFamily

                    GOfEl = SecondMate + iFemaleInFamily


                    ' Each offspring picks one of the first mate's two alleles with probability
                    ' one half and, independently, one of the second mate's; copy 0 always comes
                    ' from the first mate.
                    If RandomDouble() < 0.5 Then
                        One = GOfMates(0)
                    Else
                        One = GOfMates(1)
                    End If


                    If RandomDouble() < 0.5 Then
                        Two = A1
                    Else
                        Two = A2
                    End If


                    Genotypes(GOfEl, L, 0) = One
                    Genotypes(GOfEl, L, 1) = Two

                Next

            Next

        Next

        ' NAlleles is set to Na even when some indices were never drawn, so counts and frequencies
        ' keep zero slots for them.
        ReDim Me.NAlleles(Nl - 1)
        ReDim Me.LocusIDs(Nl - 1)
        For L = 0 To Nl - 1
            Me.NAlleles(L) = Na
            Me.LocusIDs(L) = "Locus-" & CStr(L + 1)
        Next


        ' MaxNAlleles is set directly so its getter never scans; mNInds counts every slot, mates
        ' included.
        With Me
            .mNLoci = Nl
            .MaxNAlleles = Na
            .mNInds = NEnd
        End With


    End Sub

    ''' <summary>
    ''' Random-mating simulation: each offspring gets a mother index from RandomInteger over
    ''' NFemales and a father index over NMales, parent genotypes are drawn from per-locus
    ''' broken-stick frequencies, and each offspring inherits one allele from each parent. Only
    ''' offspring go into Genotypes; parents stay in the local G and H arrays. Pairwise relatedness
    ''' and parental allele frequencies are recorded alongside.
    ''' </summary>
    Public Sub SimulateGenotypes_RUG(ByVal NMales As Integer, ByVal NFemales As Integer, ByVal NOffspring As Integer, ByVal Nl As Integer, ByVal Na As Integer)

        Dim o, f, L, A1, A2 As Integer
        Dim Hashmarks() As Double

        Dim G(NMales - 1, Nl - 1, 1) As Integer
        Dim H(NFemales - 1, Nl - 1, 1) As Integer
        Dim FemaleOfEl(NFemales - 1) As Integer
        Dim NFemaleMates(NFemales - 1) As Integer
        Dim MaleOfEl(NMales - 1) As Integer
        Dim NMaleMates(NMales - 1) As Integer


        Dim i, j, IndMale, IndFemale As Integer
        Dim MeanNMates, VarNMates As Double
        Dim N1 As Integer


        Dim mNEnd As Integer = NOffspring

        ' ClearData, called next, does not touch this matrix, so allocating it first keeps it.
        ReDim Me.mRelatednessParametric(NOffspring - 1, NOffspring - 1)


        Dim IndOffSpring As Integer
        Dim IndOffspring2 As Integer
        Dim SHW As Integer 'SingleHardyWeinberg
        Dim FemaleGenotypes() As Integer
        Dim Genotype1 As Integer
        Dim Genotype2 As Integer

        Me.ClearData()
        ReDim Me.Genotypes(mNEnd - 1, Nl - 1, 1)


        ReDim SampleIDs(mNEnd - 1)

        ' These replace the declared lengths: FemaleOfEl and MaleOfEl are indexed by offspring and
        ' hold that offspring's parent indices.
        ReDim FemaleOfEl(NOffspring - 1)
        ReDim MaleOfEl(NOffspring - 1)

        'Make pedigree
        For IndOffSpring = 0 To NOffspring - 1
            j = RandomInteger(0, NFemales - 1)
            IndMale = RandomInteger(0, NMales - 1)
            NMaleMates(IndMale) += 1
            NFemaleMates(j) += 1
            FemaleOfEl(IndOffSpring) = j
            MaleOfEl(IndOffSpring) = IndMale
            ' IDs use zero-based parent indices, e.g. "F3.M0", padded to 7 characters for
            ' alignment; PadRight never truncates, so longer IDs stay as built.
            SampleIDs(IndOffSpring) = "F" & CStr(j) & "." & "M" & CStr(IndMale)
            SampleIDs(IndOffSpring) = SampleIDs(IndOffSpring).PadRight(7)

        Next

        'Make relatedness matrix
        For IndOffSpring = 0 To NOffspring - 1
            ' Every ordered pair is visited, so the matrix comes out symmetric at the cost of
            ' NOffspring squared iterations.
            For IndOffspring2 = 0 To NOffspring - 1
                If IndOffSpring = IndOffspring2 Then
                    Me.mRelatednessParametric(IndOffSpring, IndOffspring2) = 1
                Else
                    If FemaleOfEl(IndOffSpring) = FemaleOfEl(IndOffspring2) Then
                        Me.mRelatednessParametric(IndOffSpring, IndOffspring2) += 0.25
                    End If
                    If MaleOfEl(IndOffSpring) = MaleOfEl(IndOffspring2) Then
                        Me.mRelatednessParametric(IndOffSpring, IndOffspring2) += 0.25
                    End If
                End If

            Next
        Next


        ' Mate-number summary over both sexes, with the variance taken as mean of squares minus
        ' squared mean. Each offspring adds one to one male and one female, so the total is
        ' 2·NOffspring and the mean is 2·NOffspring / (NMales + NFemales): 10 offspring over 3
        ' males and 2 females give a mean of 4. The results stay in local variables.
        For IndMale = 0 To NMales - 1
            N1 = NMaleMates(IndMale)
            MeanNMates += N1
            VarNMates += N1 ^ 2
        Next

        For IndFemale = 0 To NFemales - 1
            N1 = NFemaleMates(IndFemale)
            MeanNMates += N1
            VarNMates += N1 ^ 2
        Next

        ' Both divisions use NMales + NFemales, so a parent with no offspring enters as a zero.
        MeanNMates /= NMales + NFemales
        VarNMates /= NMales + NFemales
        VarNMates -= MeanNMates ^ 2


        ReDim Me.AlleleFrequenciesParametric(Nl - 1, Na - 1)
        ReDim Me.AlleleFrequenciesParents(Nl - 1, Na - 1)

        For L = 0 To Nl - 1

            Hashmarks = BrokenStickNumbers(Na)


            For A1 = 0 To Na - 1
                AlleleFrequenciesParametric(L, A1) = Hashmarks(A1)
            Next


            For IndMale = 0 To NMales - 1
                A1 = RandomNumberDistribution(Hashmarks)
                A2 = RandomNumberDistribution(Hashmarks)
                G(IndMale, L, 0) = A1
                G(IndMale, L, 1) = A2
                ' Parent alleles are tallied as raw counts here and divided by the number of
                ' parental copies, 2·(NMales + NFemales), after the offspring loop.
                Me.AlleleFrequenciesParents(L, A1) += 1
                Me.AlleleFrequenciesParents(L, A2) += 1
            Next

            For IndFemale = 0 To NFemales - 1
                A1 = RandomNumberDistribution(Hashmarks)
                A2 = RandomNumberDistribution(Hashmarks)
                H(IndFemale, L, 0) = A1
                H(IndFemale, L, 1) = A2
                Me.AlleleFrequenciesParents(L, A1) += 1
                Me.AlleleFrequenciesParents(L, A2) += 1
            Next

            For IndOffSpring = 0 To NOffspring - 1
                IndMale = MaleOfEl(IndOffSpring)
                IndFemale = FemaleOfEl(IndOffSpring)

                ' Copy 0 comes from the mother's genotype in H and copy 1 from the father's in G.
                If RandomDouble() < 0.5 Then
                    A1 = H(IndFemale, L, 0)
                Else
                    A1 = H(IndFemale, L, 1)
                End If


                If RandomDouble() < 0.5 Then
                    A2 = G(IndMale, L, 0)
                Else
                    A2 = G(IndMale, L, 1)
                End If

                Genotypes(IndOffSpring, L, 0) = A1
                Genotypes(IndOffSpring, L, 1) = A2

            Next

            ' E.g. 3 males and 2 females give 10 copies, so an allele seen 4 times gets 0.4.
            For A1 = 0 To Na - 1
                Me.AlleleFrequenciesParents(L, A1) /= 2 * NMales + 2 * NFemales
            Next

        Next

        ReDim Me.NAlleles(Nl - 1)
        ReDim Me.LocusIDs(Nl - 1)
        For L = 0 To Nl - 1
            Me.NAlleles(L) = Na
            Me.LocusIDs(L) = "Locus-" & CStr(L + 1)
        Next


        With Me
            .mNLoci = Nl
            .MaxNAlleles = Na
            .mNInds = mNEnd
        End With


    End Sub

    ''' <summary>
    ''' Simulates NOffspring individuals in monogamous families whose sizes come from
    ''' RandomNumberPoisson(4); siblings share both parents and members of different families share
    ''' none. Families are opened one at a time until NOffspring slots are filled, and the last
    ''' family is cut off where the total is reached. Each family gets its own two parents with
    ''' broken-stick genotypes, and only offspring are stored in Genotypes.
    ''' </summary>
    Public Sub SimulateGenotypes_MonogamousPoissonFamilies(ByVal NOffspring As Integer, ByVal Nl As Integer, ByVal Na As Integer)

        Dim Family As Integer
        Dim IndOffspring As Integer
        Dim NOffspringInFamily As Integer
        Dim FatherOfIndOffspring(NOffspring - 1) As Integer
        Dim MotherOfIndOffspring(NOffspring - 1) As Integer
        Dim A1, A2, IndMale, IndFemale, L, IndOffSpring2, IndFamily As Integer
        Dim Hashmarks() As Double


        Dim mNEnd As Integer = NOffspring


        ReDim Me.mRelatednessParametric(NOffspring - 1, NOffspring - 1)


        Dim FG(,,) As Integer
        Dim Hs(,,) As Integer
        Dim FG1 As Integer
        Dim FG2 As Integer
        Dim Genotype1 As Integer
        Dim Genotype2 As Integer
        Dim IndOffspringInFamily As Integer

        Me.ClearData()
        ReDim Me.Genotypes(mNEnd - 1, Nl - 1, 1)


        ReDim SampleIDs(mNEnd - 1)

        'use G for he motherss' genotypes
        'and H for the fathers'
        '0 for male alleles and 1 for female
        ReDim FatherOfIndOffspring(NOffspring - 1)
        ReDim MotherOfIndOffspring(NOffspring - 1)


        'make family structure
        Do
            ' Family counts every family opened, including any that drew zero offspring and the
            ' last, possibly truncated one; all of them receive parent genotypes below.
            Family += 1
            NOffspringInFamily = RandomNumberPoisson(4)

            For IndOffspringInFamily = 0 To NOffspringInFamily - 1


                IndOffspring += 1
                ' IndOffspring is advanced before the check, so it can reach NOffspring + 1; this
                ' is the only way out, and Exit Do leaves both loops.
                If IndOffspring > NOffspring Then
                    Exit Do
                End If

                ' Father and mother indices are both the family index, so two offspring share both
                ' parents exactly when they share a family.
                FatherOfIndOffspring(IndOffspring - 1) = Family - 1
                MotherOfIndOffspring(IndOffspring - 1) = Family - 1

                Me.SampleIDs(IndOffspring - 1) = "Family" & CStr(Family) & ".Sib " & CStr(IndOffspringInFamily + 1)


            Next

        Loop


        'make relatedness matrix
        For IndOffspring = 0 To NOffspring - 1
            For IndOffSpring2 = 0 To NOffspring - 1
                If IndOffspring = IndOffSpring2 Then
                    Me.mRelatednessParametric(IndOffspring, IndOffSpring2) = 1
                Else
                    If FatherOfIndOffspring(IndOffspring) = FatherOfIndOffspring(IndOffSpring2) Then
                        Me.mRelatednessParametric(IndOffspring, IndOffSpring2) += 0.25
                    End If
                    If MotherOfIndOffspring(IndOffspring) = MotherOfIndOffspring(IndOffSpring2) Then
                        Me.mRelatednessParametric(IndOffspring, IndOffSpring2) += 0.25
                    End If
                End If

            Next

        Next

        ReDim Me.AlleleFrequenciesParametric(Nl - 1, Na - 1)
        ReDim Me.AlleleFrequenciesParents(Nl - 1, Na - 1)

        ' One slot per opened family; at least one family exists once the loop above has placed
        ' any offspring.
        ReDim FG(Family - 1, Nl - 1, 1)
        ReDim Hs(Family - 1, Nl - 1, 1)

        For L = 0 To Nl - 1

            Hashmarks = BrokenStickNumbers(Na)


            For A1 = 0 To Na - 1
                AlleleFrequenciesParametric(L, A1) = Hashmarks(A1)
            Next


            For IndFamily = 0 To Family - 1

                ' Four alleles per family are counted into AlleleFrequenciesParents, which is why
                ' the divisor below is 4·Family.
                FG1 = RandomNumberDistribution(Hashmarks)
                FG2 = RandomNumberDistribution(Hashmarks)
                Genotype1 = RandomNumberDistribution(Hashmarks)
                Genotype2 = RandomNumberDistribution(Hashmarks)
                FG(IndFamily, L, 0) = FG1
                FG(IndFamily, L, 1) = FG2
                Hs(IndFamily, L, 0) = Genotype1
                Hs(IndFamily, L, 1) = Genotype2
                Me.AlleleFrequenciesParents(L, FG1) += 1
                Me.AlleleFrequenciesParents(L, FG2) += 1
                Me.AlleleFrequenciesParents(L, Genotype1) += 1
                Me.AlleleFrequenciesParents(L, Genotype2) += 1

            Next


            ' The loop runs over all offspring, not within one family; the parent arrays map each
            ' offspring to its family's parents. Copy 0 comes from Hs and copy 1 from FG.
            For IndOffspringInFamily = 0 To NOffspring - 1
                IndFemale = MotherOfIndOffspring(IndOffspringInFamily)
                IndMale = FatherOfIndOffspring(IndOffspringInFamily)

                If RandomDouble() < 0.5 Then
                    Genotype1 = Hs(IndMale, L, 0)
                Else
                    Genotype1 = Hs(IndMale, L, 1)
                End If


                If RandomDouble() < 0.5 Then
                    Genotype2 = FG(IndFemale, L, 0)
                Else
                    Genotype2 = FG(IndFemale, L, 1)
                End If


                Genotypes(IndOffspringInFamily, L, 0) = Genotype1
                Genotypes(IndOffspringInFamily, L, 1) = Genotype2

            Next


            ' E.g. 5 families give 20 parental copies, so an allele seen 6 times gets 0.3.
            For A1 = 0 To Na - 1
                Me.AlleleFrequenciesParents(L, A1) /= 4 * Family
            Next

        Next

        ReDim Me.NAlleles(Nl - 1)
        ReDim Me.LocusIDs(Nl - 1)
        For L = 0 To Nl - 1
            Me.NAlleles(L) = Na
            Me.LocusIDs(L) = "Locus-" & CStr(L + 1)
        Next


        With Me
            .mNLoci = Nl
            .MaxNAlleles = Na
            .mNInds = mNEnd
        End With


    End Sub


    ''' <summary>
    ''' Reads a text file the user picks: the line after the one starting with LOCI lists locus
    ''' names split on spaces, commas or tabs, and each line after the one starting with GENOTYPES
    ''' holds a sample ID followed by two allele codes per locus. Code 0 means missing and is stored
    ''' as -1. Raw codes are then renumbered by ConvertGenotypesToAlleleNumbers. Returns Nothing,
    ''' which a Boolean caller sees as False, when the user cancels.
    ''' </summary>
    Public Function ReadGenotypesFromGenericFile() As Boolean

        Dim I, J, K, C37, NLoci As Integer
        Dim Filename As String
        Dim Strings() As String
        Dim CellEntries(,) As String
        Dim Genotypes(,,) As Integer
        Dim Genotypes1(,,) As Integer
        Dim IDs() As String
        Dim LocusIDs() As String
        Dim LoopFile As String
        Dim LoopName As String
        Dim NLines As Integer
        Dim StartOfGenotypes As Integer
        Dim NInds As Integer
        Dim TempString As String
        Dim L As Integer
        Dim Flag As Boolean
        Dim TestString As String
        Dim AnID As String
        Dim TempInt As Integer
        Dim NTabs As Integer
        Dim NTabsArray() As Integer
        Dim arrSampleIDs() As String
        Dim Si As Integer
        Dim Li As Integer
        Dim Ai As Integer
        Dim TempGenotype As String
        Dim ReturnValue As Boolean

        Files_ReadArrayFromTextFileSelectedByUser("Text Files (*.txt)|*.txt", Filename, Strings, Flag)
        If Flag = False Then
            Return Nothing
        End If


        LoopName = StringProcedures.Strings_FileNameFromPath(Filename)

        NLines = Strings.Length

        For I = 0 To NLines - 1
            If Strings(I).StartsWith("LOCI") = True Then
                I += 1
                Exit For
            End If
        Next

        ' Room for up to 1000 locus names before the trim below.
        ReDim LocusIDs(999)

        TestString = Strings(I)


        'Does this line only have "," as delimiters, or does it also have spaces?
        J = 0
        ' Strings_GetNextString takes TestString by reference, and the loop ends only once it is
        ' empty, so each call must consume text from it.
        Do
            Strings_GetNextString(TestString, LocusIDs(J), "SPACE", "COMMA", "TAB", "", "", "")
            J += 1
        Loop Until TestString = ""
        ReDim Preserve LocusIDs(J - 1)

        NLoci = J

        For I = 0 To NLines - 1
            If Strings(I).StartsWith("GENOTYPES") = True Then
                StartOfGenotypes = I
                Exit For
            End If
        Next

        'Number of genotypes (inds)
        NInds = 0

        ' Nonblank lines are counted, but the read loop below takes the next NInds lines in
        ' sequence, so individuals must sit on consecutive lines.
        For I = StartOfGenotypes + 1 To NLines - 1
            If Strings(I) <> "" Then
                NInds += 1
            End If
        Next

        ReDim Genotypes(NInds - 1, NLoci - 1, 1)

        ReDim arrSampleIDs(NInds - 1)

        ReDim CellEntries(NLoci - 1, 999)

        ReDim NTabsArray(NLoci - 1)

        I = StartOfGenotypes

        For Si = 0 To NInds - 1

            I += 1
            TestString = Strings(I)
            Strings_GetNextString(TestString, TempString, "COMMA", "SPACE", "TAB", "", "", "")
            arrSampleIDs(Si) = TempString

            For Li = 0 To NLoci - 1
                'allele 1
                Strings_GetNextString(TestString, TempGenotype, "COMMA", "SPACE", "TAB", "", "", "")
                ' Only the exact string "0" is treated as missing here.
                If TempGenotype = "0" Then
                    TempGenotype = "-1"
                End If
                Genotypes(Si, Li, 0) = CInt(TempGenotype)

                'allele 2
                Strings_GetNextString(TestString, TempGenotype, "COMMA", "SPACE", "TAB", "", "", "")
                If TempGenotype = "0" Then
                    TempGenotype = "-1"
                End If
                Genotypes(Si, Li, 1) = CInt(TempGenotype)

                ' Missing is made symmetric: if either copy is -1 both become -1, so later code
                ' sees each genotype as wholly typed or wholly missing.
                If Genotypes(Si, Li, 0) = -1 Then
                    Genotypes(Si, Li, 1) = -1
                End If
                If Genotypes(Si, Li, 1) = -1 Then
                    Genotypes(Si, Li, 0) = -1
                End If

            Next

        Next

        ' Cached counts and frequencies are not reset here; ConvertGenotypesToAlleleNumbers sets
        ' the allele numbers and labels next.
        With Me
            .mNInds = NInds
            .mNLoci = NLoci
            .Genotypes = Genotypes
            .SampleIDs = arrSampleIDs
            .LocusIDs = LocusIDs
        End With

        ConvertGenotypesToAlleleNumbers()

        Return True

    End Function

    ''' <summary>
    ''' Returns an element-by-element copy sized NInds × NLoci × 2, so changes to the result do not
    ''' reach the stored genotypes.
    ''' </summary>
    Public Function GenotypesCopy() As Integer(,,)

        Dim mGenotypesOld(,,) As Integer = Me.Genotypes
        Dim mGenotypesNew(Me.NInds - 1, Me.NLoci - 1, 1) As Integer
        Dim i, L As Integer
        For i = 0 To Me.NInds - 1
            For L = 0 To NLoci - 1
                mGenotypesNew(i, L, 0) = mGenotypesOld(i, L, 0)
                mGenotypesNew(i, L, 1) = mGenotypesOld(i, L, 1)
            Next
        Next

        Return mGenotypesNew

    End Function

    ''' <summary>
    ''' Copies only indices below NAlleles(L) per locus; slots beyond that, up to MaxNAlleles, stay
    ''' 0.
    ''' </summary>
    Public Function AlleleFrequenciesCopy() As Double(,)

        Dim mAlleleFreqsOld(,) As Double = Me.AlleleFrequencies
        Dim mAlleleFreqsNew(Me.NLoci - 1, Me.MaxNAlleles - 1) As Double
        Dim L, a As Integer
        For L = 0 To Me.NLoci - 1
            For a = 0 To Me.NAlleles(L) - 1
                mAlleleFreqsNew(L, a) = mAlleleFreqsOld(L, a)
            Next
        Next

        Return mAlleleFreqsNew

    End Function

    ''' <summary>
    ''' Replaces raw allele codes with indices in order of first appearance per locus, scanning copy
    ''' 0 then copy 1 of each individual: codes 120, 118, 120, 124 become 0, 1, 0, 2, and AlleleIDs
    ''' row L becomes 120, 118, 124. -1 stays missing. NAlleles receives the number of distinct
    ''' codes per locus and MaxNAlleles the largest of these. At most 200 distinct codes fit per
    ''' locus.
    ''' </summary>
    Public Sub ConvertGenotypesToAlleleNumbers()


        'go through Genotypes array for all loci and find which ones are
        'the same. when you find one that isn't the same, assign it 
        'a higher number

        'This will ruin your allele labeling if there are some alleles with the 
        'same labels that are seprated in the number series, i.e. a 0 allele
        'and a 2 allele at a four allele locus would become 0 and 1


        Dim TempAlleleCodes(NLoci - 1, 199) As Integer
        Dim SwapInt As Integer
        Dim A1, A2, L, IterationNumber As Integer
        Dim Found As Boolean

        Dim TempGenotypesArray(,,) As Integer
        Dim HighestAllele As Integer = 0
        Dim NAllelesArr(NLoci - 1) As Integer

        ' NI holds the locus count and NL the individual count.
        Dim NI As Integer = NLoci
        Dim NL As Integer = NInds

        For L = 0 To NI - 1
            For IterationNumber = 0 To NL - 1
                A1 = Genotypes(IterationNumber, L, 0)


                If A1 = -1 Then
                    Genotypes(IterationNumber, L, 0) = -1
                Else
                    Found = False
                    ' Linear search of the codes already seen; SwapInt ends on the matching index
                    ' when found and is set to the new index otherwise.
                    For SwapInt = 0 To NAllelesArr(L) - 1
                        If TempAlleleCodes(L, SwapInt) = A1 Then
                            Found = True
                            Exit For
                        End If
                    Next


                    If Found = False Then

                        NAllelesArr(L) += 1
                        TempAlleleCodes(L, NAllelesArr(L) - 1) = A1
                        SwapInt = NAllelesArr(L) - 1

                        If NAllelesArr(L) > HighestAllele Then
                            HighestAllele = NAllelesArr(L)
                        End If
                    End If


                    Genotypes(IterationNumber, L, 0) = SwapInt
                End If


                A2 = Genotypes(IterationNumber, L, 1)

                If A2 = -1 Then
                    Genotypes(IterationNumber, L, 1) = -1
                Else

                    Found = False
                    For SwapInt = 0 To NAllelesArr(L) - 1
                        If TempAlleleCodes(L, SwapInt) = A2 Then
                            Found = True
                            Exit For
                        End If
                    Next

                    If Found = False Then
                        NAllelesArr(L) += 1
                        TempAlleleCodes(L, NAllelesArr(L) - 1) = A2
                        SwapInt = NAllelesArr(L) - 1
                        If NAllelesArr(L) > HighestAllele Then
                            HighestAllele = NAllelesArr(L)
                        End If

                    End If

                    Genotypes(IterationNumber, L, 1) = SwapInt
                End If

            Next
        Next

        ' Trims the code table's last dimension to the widest locus so it matches MaxNAlleles.
        ReDim Preserve TempAlleleCodes(NLoci - 1, HighestAllele - 1)

        With Me
            .MaxNAlleles = HighestAllele
            .Genotypes = Genotypes
            .NAlleles = NAllelesArr
            .mAlleleIDs = TempAlleleCodes
        End With

    End Sub

    ''' <summary>
    ''' Loads a GENEPOP file through CGENEPOPGenotypes and copies population 0 only: sample IDs,
    ''' per-locus sample sizes, genotypes and the allele metadata. strPath is passed on unchanged,
    ''' including the empty default. Returns True whenever it finishes.
    ''' </summary>
    Public Function ReadGENEPOPFile(Optional ByVal strPath As String = "") As Boolean


        Dim objGF As New CGENEPOPGenotypes

        objGF.ReadGENEPOPFile(strPath)


        ' The warning is only shown; reading continues with population 0.
        If objGF.NPops <> 1 Then
            MessageBox.Show("This data set appears to have more than one population in it. Only the first population will be read.", "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If

        ' mNInds comes from population 0 alone, so individuals in later populations are dropped.
        Me.mNInds = objGF.NIndsPerPop(0)
        Me.mNLoci = objGF.NLoci

        Dim c As Integer
        Dim L As Integer

        ReDim Me.SampleIDs(Me.mNInds - 1)

        For c = 0 To Me.mNInds - 1
            Me.SampleIDs(c) = objGF.IndIDs(0, c)
        Next

        ' Sample sizes are taken from the reader rather than recounted, so the SampleSizes getter
        ' does not recompute them while this array is set.
        ReDim Me.mSampleSizes(objGF.NLoci - 1)
        For c = 0 To objGF.NLoci - 1
            Me.mSampleSizes(c) = objGF.SampleSizes(0, c)
        Next


        ReDim Me.mGenotypes(Me.mNInds - 1, Me.mNLoci - 1, 1)

        For c = 0 To Me.mNInds - 1
            For L = 0 To Me.mNLoci - 1
                Me.mGenotypes(c, L, 0) = objGF.Genotypes(0, c, L, 0)
                Me.mGenotypes(c, L, 1) = objGF.Genotypes(0, c, L, 1)
            Next
        Next


        With Me

            .ID = objGF.Title
            .LocusIDs = objGF.LocusIDs
            .NAlleles = objGF.NAlleles
            .MaxNAlleles = objGF.MaxNAlleles
            .AlleleIDs = objGF.AlleleIDs

        End With

        Return True

    End Function

    ''' <summary>
    ''' Simulates unrelated individuals: at each locus, both alleles of every individual come from
    ''' separate RandomNumberDistribution calls on one broken-stick vector and are stored in
    ''' ascending order. With blnRemoveAllelesNotSampled left True, indices are renumbered in
    ''' first-seen order so NAlleles counts only alleles actually drawn; with False, NAlleles is
    ''' later derived by CountAlleles as the largest drawn index + 1.
    ''' </summary>
    Public Sub SimulateGenotypesFromBrokenStickFrequencies(ByVal NumberOfInds As Integer, ByVal NumberOfLoci As Integer, ByVal NumberOfAllelesPerLocus As Integer, Optional ByVal blnRemoveAllelesNotSampled As Boolean = True)


        Dim A1, A2, L, I As Integer
        Dim arrFreqs() As Double
        Dim Genotypes(,,) As Integer
        Dim LocusIDs(NumberOfLoci - 1) As String
        Dim SampleIDs(NumberOfInds - 1) As String

        ReDim Genotypes(NumberOfInds - 1, NumberOfLoci - 1, 1)

        Me.ClearData()


        For I = 0 To NumberOfInds - 1

            SampleIDs(I) = "Sample-" & CStr(I + 1)

        Next

        For L = 0 To NumberOfLoci - 1
            LocusIDs(L) = "Locus-" & CStr(L + 1)
        Next
        For L = 0 To NumberOfLoci - 1

            arrFreqs = BrokenStickNumbers(NumberOfAllelesPerLocus)


            For I = 0 To NumberOfInds - 1

                A1 = RandomNumberDistribution(arrFreqs)
                A2 = RandomNumberDistribution(arrFreqs)

                ' Sorting within the genotype means copy 0 never exceeds copy 1, so the two copies
                ' carry no parental origin here.
                If A1 > A2 Then SwapIntegers(A1, A2)

                Genotypes(I, L, 0) = A1
                Genotypes(I, L, 1) = A2


            Next


            arrFreqs = Nothing
        Next

        ' ClearData above left mMaxNAlleles at 0 and mNAlleles at Nothing, so without the
        ' renumbering their getters derive them on first use.
        With Me
            .mNLoci = NumberOfLoci
            .LocusIDs = LocusIDs
            .mNInds = NumberOfInds
            .SampleIDs = SampleIDs
            .Genotypes = Genotypes
        End With

        If blnRemoveAllelesNotSampled = True Then
            ConvertGenotypesToAlleleNumbers()
        End If

    End Sub


    ''' <summary>
    ''' Builds GENEPOP-format text: title, one locus name per line, a POP line, then each individual
    ''' as "ID, " followed by one two-digit pair per locus. Indices are written +1, so index 0
    ''' becomes 01 and missing -1 becomes 00; genotype 0/2 prints as 0103. Unset names fall back to
    ''' Locus-L and Ind-I with zero-based numbers.
    ''' </summary>
    Public Function GENEPOPFileToString() As String

        Dim I, L As Integer
        Dim strR As String

        If Me.ID = "" Then
            strR = "Genepop file" & vbCrLf
        Else
            strR = Me.ID & vbCrLf
        End If

        ' A Nothing LocusIDs is replaced by an array of unset names, which the loop below turns
        ' into generated names; this assigns the public field.
        If Me.LocusIDs Is Nothing Then ReDim Me.LocusIDs(Me.NLoci - 1)

        For L = 0 To Me.NLoci - 1
            If Me.LocusIDs(L) = "" Then
                strR = strR & "Locus-" & L & vbCrLf
            Else
                strR = strR & Me.LocusIDs(L) & vbCrLf
            End If
        Next


        strR = strR & "POP" & vbCrLf

        For I = 0 To Me.NInds - 1
            If Me.SampleIDs(I) = "" Then
                strR = strR & "Ind-" & I
            Else
                strR = strR & Me.SampleIDs(I)
            End If

            strR = strR & ", "

            For L = 0 To Me.NLoci - 1
                strR = strR & Format(Me.mGenotypes(I, L, 0) + 1, "00")
                strR = strR & Format(Me.mGenotypes(I, L, 1) + 1, "00")

                If L < Me.NLoci - 1 Then strR = strR & " "

            Next

            If I < Me.NInds - 1 Then strR = strR & vbCrLf

        Next

        Return strR

    End Function

    ''' <summary>
    ''' The setter stores the array as given and leaves cached counts, frequencies and allele
    ''' numbers as they were.
    ''' </summary>
    Public Property Genotypes() As Integer(,,)
        Get
            Return Me.mGenotypes
        End Get
        Set(ByVal Value As Integer(,,))
            mGenotypes = Value
        End Set
    End Property

    ''' <summary>
    ''' Overridable, so a subclass can supply frequencies another way; the base version computes
    ''' counts, frequencies and sample sizes together on first read.
    ''' </summary>
    Public Overridable ReadOnly Property AlleleFrequencies() As Double(,)
        Get
            If Me.mAlleleFrequencies Is Nothing Then Me.CalculateCountsFrequenciesSampleSizes()
            Return mAlleleFrequencies
        End Get
    End Property

    ''' <summary>
    ''' Shares its calculation with AlleleFrequencies and SampleSizes; reading any of them fills all
    ''' three.
    ''' </summary>
    Public ReadOnly Property AlleleCounts() As Integer(,)
        Get
            If mAlleleCounts Is Nothing Then Me.CalculateCountsFrequenciesSampleSizes()
            Return mAlleleCounts
        End Get
    End Property

    ''' <summary>
    ''' Fraction of loci at which each individual is heterozygous. The copies are compared directly,
    ''' so a -1/-1 locus counts as not heterozygous while still counting in the divisor: 3
    ''' heterozygous loci of 10 give 0.3.
    ''' </summary>
    Public Function Hobs_Inds() As Single()

        Dim g1, g2 As Integer
        Dim hetCount As Integer
        Dim I, J As Integer
        Dim heterozygosity(Me.NInds - 1) As Single

        For I = 0 To Me.NInds - 1
            hetCount = 0

            For J = 0 To Me.NLoci - 1
                g1 = Me.mGenotypes(I, J, 0)
                g2 = Me.mGenotypes(I, J, 1)
                If g1 <> g2 Then
                    hetCount += 1
                End If
            Next

            heterozygosity(I) = hetCount / CDbl(Me.NLoci)

        Next

        Return heterozygosity

    End Function


    ''' <summary>
    ''' Per-locus observed heterozygosity among typed individuals only; a locus with none typed
    ''' stays 0. Example: 7 heterozygotes among 20 typed individuals give 0.35.
    ''' </summary>
    Public Function Hobs() As Double()

        Dim g1, g2 As Integer
        Dim i, j As Integer
        Dim mTypedCount As Integer
        Dim mHetFreqs As Double()

        ReDim mHetFreqs(Me.NLoci - 1)

        For j = 0 To Me.NLoci - 1

            mTypedCount = 0
            Dim mHetCount As Integer = 0

            For i = 0 To Me.NInds - 1
                g1 = Me.Genotypes(i, j, 0)
                g2 = Me.Genotypes(i, j, 1)
                If ((g1 <> -1) And (g2 <> -1)) Then
                    mTypedCount += 1
                    If g1 <> g2 Then
                        ' If this individual is heterozygous
                        ' at the current locus then increment 
                        ' the heterozygosity counter
                        mHetCount += 1
                    End If
                End If
            Next

            If mTypedCount > 0 Then
                mHetFreqs(j) = mHetCount / mTypedCount
            End If

        Next


        Return mHetFreqs


    End Function


    ''' <summary>
    ''' Expected heterozygosity per locus: 1 minus the sum of squared allele frequencies, scaled by
    ''' n/(n-1) where n is the number of typed allele copies. Two alleles at 0.5 from 5 diploids
    ''' give 0.5 × 10/9 ≈ 0.556. The loop bound reads mNAlleles directly rather than through
    ''' NAlleles, so allele numbers must already be set before calling.
    ''' </summary>
    Public Function Hexp() As Double()

        Dim a, L, I, J As Integer
        Dim mHexp(Me.NLoci - 1) As Double

        For L = 0 To Me.NLoci - 1
            mHexp(L) = 1
            For a = 0 To Me.mNAlleles(L) - 1
                mHexp(L) -= Me.AlleleFrequencies(L, a) ^ 2
            Next
            mHexp(L) *= Me.SampleSizes(L) / (Me.SampleSizes(L) - 1)

        Next

        Return mHexp

    End Function


    ''' <summary>
    ''' One line per locus with the padded name and Hexp to two decimals; Hexp is computed once up
    ''' front.
    ''' </summary>
    Public Function HexpToString() As String

        Dim mHexp() As Double = Me.Hexp()

        Dim I As Integer
        Dim strR As String

        For I = 0 To Me.NLoci - 1
            strR = strR & Me.LocusIDsPadded(I) & ControlChars.Tab & Format(mHexp(I), "0.00")
            If I < Me.NLoci - 1 Then strR = strR & vbCrLf
        Next

        Return strR

    End Function

    ''' <summary>
    ''' Plain mean over loci with equal weight, whatever each locus's sample size.
    ''' </summary>
    Public Function AvgHexp() As Double

        Dim mHexp() As Double = Me.Hexp()

        Dim J As Integer
        Dim mAvg As Double

        For J = 0 To Me.NLoci - 1
            mAvg += mHexp(J)
        Next

        Return mAvg / Me.NLoci

    End Function


    ''' <summary>
    ''' Loci with no typed individuals enter the mean as 0, because Hobs leaves them at 0.
    ''' </summary>
    Public Function AvgHobs() As Double

        Dim mHobsValue() As Double = Me.Hobs()


        Dim J As Integer
        Dim mAvg As Double

        For J = 0 To Me.NLoci - 1
            mAvg += mHobsValue(J)
        Next

        Return mAvg / Me.NLoci

    End Function

    ''' <summary>
    ''' Fills counts, frequencies and sample sizes together from Genotypes, one pass per locus.
    ''' Every non-missing copy adds 1 to its allele's count and to the locus size, so frequency is
    ''' count over copies: alleles 0, 0, 1, 2 give 0.5, 0.25 and 0.25. Allele indices must be below
    ''' MaxNAlleles.
    ''' </summary>
    Public Sub CalculateCountsFrequenciesSampleSizes()

        Dim a1, a2, L, I, a As Integer
        Dim AFreq As Double
        Dim tempTotalFreq As Double


        ReDim Me.mAlleleCounts(Me.NLoci - 1, Me.MaxNAlleles - 1)
        ReDim mAlleleFrequencies(Me.NLoci - 1, Me.MaxNAlleles - 1)

        'To calculate sample sizes we need to ignore missing and null alleles
        'found in locus.SampleSize()
        'If this is an imported data set all of the missing loci flagged by
        'a negative number for the genotype

        ReDim mSampleSizes(Me.NLoci - 1)

        For L = 0 To NLoci - 1

            mSampleSizes(L) = 0
            tempTotalFreq = 0

            For I = 0 To NInds - 1
                a1 = Genotypes(I, L, 0)
                a2 = Genotypes(I, L, 1)

                If a1 <> -1 Then
                    mAlleleCounts(L, a1) += 1
                    mSampleSizes(L) += 1
                End If

                If a2 <> -1 Then
                    mAlleleCounts(L, a2) += 1
                    mSampleSizes(L) += 1
                End If

            Next

            For a = 0 To NAlleles(L) - 1
                ' SampleSizes here reads mSampleSizes, already allocated above, so the getter does
                ' not call back into this method.
                AFreq = CDbl((mAlleleCounts(L, a) / SampleSizes(L)))
                mAlleleFrequencies(L, a) = AFreq
                tempTotalFreq += AFreq
            Next

            ' Frequencies are summed only up to NAlleles(L), so counts held at higher indices make
            ' the sum fall short; outside 0.9999 to 1.00001 error 9999 is raised.
            If tempTotalFreq < 0.9999 Or tempTotalFreq > 1.00001 Then
                Err.Raise(9999, , "Object: AlleleCountsInPops" & vbCrLf & "Problem: Allele frequencies don't sum to 1.0.")
            End If

        Next

    End Sub

    ''' <summary>
    ''' Expected Hardy-Weinberg genotype frequency from the sample allele frequencies: p² for a
    ''' homozygote, 2pq otherwise. With p = 0.3 the homozygote gets 0.09; with q = 0.2 the
    ''' heterozygote gets 0.12.
    ''' </summary>
    Public Function HWProbability(ByVal locus As Integer, ByVal allele1 As Integer, ByVal allele2 As Integer) As Double

        If allele1 = allele2 Then
            Return Me.AlleleFrequencies(locus, allele1) ^ 2
        Else
            Return 2 * Me.AlleleFrequencies(locus, allele1) * Me.AlleleFrequencies(locus, allele2)
        End If

    End Function


    ''' <summary>
    ''' One tab-separated line per individual, showing genotypes as labels from AlleleIDs and
    ''' missing copies as ???. The first label is padded left and the second right to 3 characters
    ''' so the slash lines up, e.g. " 12/7  ". Raises error 9999 when no genotypes are loaded.
    ''' </summary>
    Public Function GenotypesToString() As String

        Dim I, J, a1, a2 As Integer
        Dim strR As String
        Dim GenotypeColumnWidths As Integer

        If Genotypes Is Nothing Then
            Err.Raise(9999)
        End If


        Dim g1 As String
        Dim g2 As String
        Dim str1, str2 As String
        For I = 0 To Me.NInds - 1

            str1 = Me.SampleIDs(I) & ControlChars.Tab

            For J = 0 To Me.NLoci - 1

                a1 = Genotypes(I, J, 0)
                a2 = Genotypes(I, J, 1)

                If a1 = -1 Then
                    g1 = "???"
                Else
                    g1 = CStr(Me.AlleleIDs(J, a1)).PadLeft(3)
                End If


                If a2 = -1 Then
                    g2 = "???"
                Else
                    g2 = CStr(Me.AlleleIDs(J, a2)).PadRight(3)
                End If

                str1 &= g1 & "/" & g2

                If J < Me.NLoci - 1 Then
                    str1 &= ControlChars.Tab
                End If

            Next

            strR &= str1

            If I < Me.NInds - 1 Then
                strR &= vbCrLf
            End If
        Next

        Return strR

    End Function

    ''' <summary>
    ''' Computed together with counts and frequencies on first read; values count allele copies, not
    ''' individuals.
    ''' </summary>
    Public ReadOnly Property SampleSizes() As Integer()
        Get
            If mSampleSizes Is Nothing Then Me.CalculateCountsFrequenciesSampleSizes()
            Return mSampleSizes
        End Get
    End Property

    ''' <summary>
    ''' Per locus, lists each allele label with its frequency to four decimals, or a dash when the
    ''' allele has frequency 0.
    ''' </summary>
    Public Function AlleleFrequenciesToString() As String

        Dim a, L As Integer
        Dim strR As String
        Dim AFreq As Double


        For L = 0 To Me.NLoci - 1

            strR = strR & "Locus: " & Me.LocusIDs(L) & vbCrLf

            For a = 0 To Me.NAlleles(L) - 1

                strR = strR & Me.AlleleIDs(L, a) & ControlChars.Tab

                AFreq = Me.AlleleFrequencies(L, a)

                If AFreq = 0 Then
                    strR = strR & "-" & vbCrLf
                End If

                If AFreq > 0 Then
                    strR = strR & Format(AFreq, "0.0000") & vbCrLf
                End If

            Next

            If L < Me.NLoci - 1 Then strR = strR & vbCrLf

        Next

        Return strR

    End Function

    ''' <summary>
    ''' One line per locus: padded name, tab, number of typed allele copies.
    ''' </summary>
    Public Function SampleSizesToString()

        Dim L As Integer
        Dim strR As String

        For L = 0 To Me.NLoci - 1
            strR = strR & Me.LocusIDsPadded(L) & ControlChars.Tab & Me.SampleSizes(L)
            If L < Me.NLoci - 1 Then strR = strR & vbCrLf
        Next

        Return strR

    End Function

    ''' <summary>
    ''' Sets mNAlleles at each locus to the largest value + 1. Every stored value must lie in 0 to
    ''' 999; a -1 missing code is outside the range of AllelesRecorded.
    ''' </summary>
    Public Sub CountAlleles()


        Dim AllelesRecorded(999) As Boolean
        Dim a, L, I, J As Integer
        Dim NAllelesArray() As Integer

        Dim NL As Integer = NLoci

        Dim NI As Integer = NInds

        ReDim mNAlleles(NLoci - 1)

        For L = 0 To NLoci - 1
            ' A fresh array per locus, so flags from the previous locus do not suppress counts
            ' here.
            ReDim AllelesRecorded(999)
            For I = 0 To NInds - 1
                a = Me.Genotypes(I, L, 0)
                If AllelesRecorded(a) = False Then
                    ' NAllelesArray is the same array object as mNAlleles, so the value lands in
                    ' mNAlleles. mNAlleles is allocated before this getter is read, so the getter
                    ' does not call CountAlleles again. NAlleles is the largest index + 1, so an
                    ' index never drawn below the largest still has a count slot.
                    NAllelesArray = Me.NAlleles
                    NAllelesArray(L) = Math.Max(NAllelesArray(L), a + 1)
                    AllelesRecorded(a) = True
                End If
                a = Me.Genotypes(I, L, 1)
                If AllelesRecorded(a) = False Then
                    NAllelesArray = Me.NAlleles
                    NAllelesArray(L) = Math.Max(NAllelesArray(L), a + 1)
                    AllelesRecorded(a) = True
                End If

            Next

        Next


    End Sub

    ''' <summary>
    ''' Zero is never cached as a real count: it always triggers the lookup, which needs Genotypes
    ''' to be set.
    ''' </summary>
    Public ReadOnly Property NInds() As Integer
        Get
            'Return the value in the variable, or, if it doesn't have a value, return the calculation (that also saves the value to the variable)

            If mNInds = 0 Then mNInds = Me.Genotypes.GetUpperBound(0) + 1

            Return mNInds

        End Get
    End Property

    ''' <summary>
    ''' Zero means not computed: the getter then takes the largest NAlleles over loci, counting
    ''' alleles first if needed. Loaders and simulations set it directly, and ClearData and
    ''' ClearGenotypes put it back to 0. With NLoci at 0 the result stays 0 and the scan repeats on
    ''' every read.
    ''' </summary>
    Public Property MaxNAlleles() As Integer
        Get
            Dim L As Integer

            If mMaxNAlleles = 0 Then


                For L = 0 To Me.NLoci - 1
                    If mNAlleles Is Nothing Then CountAlleles()
                    If Me.NAlleles(L) > mMaxNAlleles Then
                        mMaxNAlleles = Me.NAlleles(L)
                    End If
                Next

            End If

            Return mMaxNAlleles

        End Get
        Set(ByVal Value As Integer)

            mMaxNAlleles = Value

        End Set
    End Property


    ''' <summary>
    ''' Derived lazily by CountAlleles as the largest index + 1 per locus; the setter replaces the
    ''' array without touching MaxNAlleles or cached frequencies.
    ''' </summary>
    Public Property NAlleles() As Integer()
        Get

            If mNAlleles Is Nothing Then
                CountAlleles()
            End If

            Return mNAlleles

        End Get
        Set(ByVal Value As Integer())

            mNAlleles = Value

        End Set
    End Property

    ''' <summary>
    ''' Every padded name has the same length, so the first gives the column width; at least one
    ''' locus must exist.
    ''' </summary>
    Public Function LocusIDsPaddedLength() As Integer

        Return Len(Me.LocusIDsPadded(0))

    End Function

    ''' <summary>
    ''' The "Locus" header is padded to the same width so the NAlleles column lines up under it.
    ''' </summary>
    Public Function NAllelesToString() As String


        Dim L As Integer
        Dim strR As String
        strR = "Locus".PadRight(Me.LocusIDsPaddedLength) & ControlChars.Tab & "NAlleles" & vbCrLf

        For L = 0 To Me.NLoci - 1
            strR &= Me.LocusIDsPadded(L) & ControlChars.Tab & Me.NAlleles(L)
            If L < Me.NLoci - 1 Then strR &= vbCrLf
        Next

        Return strR

    End Function

    ''' <summary>
    ''' With no stored labels, each locus defaults to index + 1, so index 0 shows as 1, matching the
    ''' +1 coding in GENEPOPFileToString. The default table is built once and then cached.
    ''' </summary>
    Public Property AlleleIDs() As Integer(,)
        Get
            If mAlleleIDs Is Nothing Then

                Dim mAlleleIDs1(Me.NLoci - 1, Me.MaxNAlleles - 1) As Integer
                Dim L, i, A1 As Integer

                For L = 0 To Me.NLoci - 1
                    For i = 0 To Me.NAlleles(L) - 1
                        mAlleleIDs1(L, i) = CInt(CStr(i + 1))
                    Next
                Next

                mAlleleIDs = mAlleleIDs1

            End If

            Return mAlleleIDs

        End Get
        Set(ByVal Value As Integer(,))
            mAlleleIDs = Value
        End Set
    End Property

    ''' <summary>
    ''' Drops genotypes, allele numbers, sample sizes, counts and frequencies and zeroes
    ''' MaxNAlleles, but unlike ClearData leaves mNInds, mNLoci, the IDs, the allele labels and the
    ''' genotype-count and padded-name caches as they were.
    ''' </summary>
    Public Sub ClearGenotypes()

        'Calls kill and reset functions using Me references
        'This should allow arrays in class modules to be cleared fully

        Me.Genotypes = {{{0}}}
        mNAlleles = {0}
        mSampleSizes = {0}
        mAlleleFrequencies = {{0}}
        mAlleleCounts = {{0}}

        Me.Genotypes = Nothing
        mNAlleles = Nothing
        mSampleSizes = Nothing
        mAlleleFrequencies = Nothing
        mAlleleCounts = Nothing

        Me.Genotypes = Nothing
        mNAlleles = Nothing
        mSampleSizes = Nothing
        mAlleleFrequencies = Nothing
        mAlleleCounts = Nothing

        mMaxNAlleles = 0


    End Sub

    ''' <summary>
    ''' Counters go back to 0 so NInds and MaxNAlleles recompute on next read. AlleleIDs, padded
    ''' locus IDs and genotype counts are cleared too; LocusIDs is not reset here.
    ''' </summary>
    Public Sub ClearData()

        'Calls kill and reset functions using Me references
        'This should allow arrays in class modules to be cleared fully

        Me.Genotypes = {{{0}}}
        mNAlleles = {0}
        mSampleSizes = {0}
        mAlleleFrequencies = {{0}}
        mAlleleCounts = {{0}}
        ReDim SampleIDs(0)
        Me.ID = ""


        mNInds = 0
        mNLoci = 0
        mMaxNAlleles = 0

        mAlleleCounts = Nothing
        mAlleleFrequencies = Nothing
        Genotypes = Nothing
        mNAlleles = Nothing
        mSampleSizes = Nothing
        ' With mAlleleIDs cleared, the AlleleIDs getter falls back to index + 1 labels unless a
        ' loader sets them again.
        mAlleleIDs = Nothing
        mGenotypeCounts = Nothing
        mLocusIDsEqualLength = Nothing


    End Sub

End Class
