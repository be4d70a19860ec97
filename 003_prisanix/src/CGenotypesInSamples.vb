Imports System.Text

Public Class CGenotypesInSamples

    Protected mID As String
    Protected mFileName As String
    Protected mNPops As Integer
    Protected mNLoci As Integer
    ''' <summary>
    ''' Gene copies with data, not individuals, for each population (first index) and locus
    ''' (second); CalculateCountsFrequenciesSampleSizes adds one per non-missing copy, so an
    ''' individual typed at both copies adds 2, and the value is the divisor for mAlleleFrequencies.
    ''' </summary>
    Protected mSampleSizes(,) As Integer

    ''' <summary>
    ''' Individuals in each population; mGenotypes is sized by the largest of these, so in a smaller
    ''' population the rows past its count are present but unused, and the loops over individuals
    ''' stop at this count.
    ''' </summary>
    Protected mNIndsPerPop() As Integer
    ''' <summary>
    ''' Sum of mNIndsPerPop, built by NIndsTotal on first read; 0 means not yet built.
    ''' </summary>
    Protected mNIndsTotal As Integer
    Protected mNAlleles() As Integer
    ''' <summary>
    ''' Largest mNIndsPerPop entry; 0 makes MaxNIndsPerPop scan again, and the copy methods take it
    ''' from their source object.
    ''' </summary>
    Protected mMaxNIndsPerPop As Integer

    ''' <summary>
    ''' Flat position of each (population, individual), numbering individuals population by
    ''' population; filled by the default property IndIndex.
    ''' </summary>
    Protected mIndIndex(,) As Integer
    ''' <summary>
    ''' Inverse maps of mIndIndex, from a flat position to the individual's index within its
    ''' population and to its population; both follow the same ordering as IndIDsList.
    ''' </summary>
    Protected mIndIndexInPop() As Integer
    Protected mPopIndexofInd() As Integer

    ''' <summary>
    ''' Individuals with both gene copies present per population and locus, unlike mSampleSizes
    ''' which counts single copies; the theta methods use it as their sample size n.
    ''' </summary>
    Private mNGenotypesPopLocus(,) As Integer

    ''' <summary>
    ''' Largest NAlleles entry; it sets the third dimension of the count and frequency arrays, and 0
    ''' makes MaxNAlleles scan again.
    ''' </summary>
    Protected mMaxNAlleles As Integer
    Protected mDataMissing(,) As Boolean
    ''' <summary>
    ''' Indexed (population, individual, locus, copy) with copy 0 or 1; each value is an allele
    ''' index from 0 to NAlleles(locus) - 1, or -1 for a missing gene, and these indexes select
    ''' entries in mAlleleIDs and in the third dimension of the count and frequency arrays.
    ''' </summary>
    Protected mGenotypes(,,,) As Integer
    ''' <summary>
    ''' Indexed (population, locus, allele); each entry is the allele count divided by mSampleSizes
    ''' for that population and locus.
    ''' </summary>
    Protected mAlleleFrequencies(,,) As Double
    ''' <summary>
    ''' Cache for AlleleFrequenciesRM, the frequencies with a pseudo-count added.
    ''' </summary>
    Protected mAlleleFrequenciesRM(,,) As Double
    Protected mAlleleCounts(,,) As Integer
    ''' <summary>
    ''' Counts summed over populations, indexed (locus, allele); see AlleleCountsGlobal.
    ''' </summary>
    Private mAlleleCountsGlobal(,) As Integer
    Protected mPopIDs() As String
    Protected mLocusIDs() As String
    Protected mIndIDs(,) As String
    Protected mAlleleIDs(,) As String
    ''' <summary>
    ''' Cached lengths of the longest IDs; 0 means not yet measured, and each pair of properties
    ''' that reads the same field shares its value.
    ''' </summary>
    Private mMaxL_PopIDs As Integer
    Private mMaxL_LocusIDs As Integer
    Private mMaxL_IndIDs As Integer
    Private mMaxL_AlleleIDs As Integer

    ''' <summary>
    ''' mstrAlleleCountsToString keeps the last AlleleCountsToString result and
    ''' mstrGenotypesToString the genotype text taken from the reader in ReadGENEPOPFile.
    ''' </summary>
    Private mstrAlleleCountsToString As String
    Private mstrAlleleFreqsToString As String
    Private mstrGenotypesToString As String

    Protected mblnCalculatedSampleSizes As Boolean
    Protected mblnCalculatedAlleleFrequencies As Boolean
    ''' <summary>
    ''' Read by AlleleCountsGlobal; while it is False the global counts are rebuilt on every read.
    ''' </summary>
    Protected mblnCalculatedAlleleCountsGlobal As Boolean

    ''' <summary>
    ''' Tree built by MakeTree from a distance matrix over the populations; BootstrapSupportForTree
    ''' compares replicate trees against it and BootstrapSupportToString formats its branches.
    ''' </summary>
    Public Tree As Dornelor_UnrootedTrees.UnrootedTree

    Public ReadOnly Property FileName As String
        Get
            Return mFileName
        End Get
    End Property

    Public ReadOnly Property AlleleFrequencies As Double(,,)
        Get
            Return mAlleleFrequencies
        End Get
    End Property

    ''' <summary>
    ''' Scans mNIndsPerPop once and caches the maximum; a zero result (no populations, or all of
    ''' them empty) leads to a fresh scan on the next read.
    ''' </summary>
    Public ReadOnly Property MaxNIndsPerPop As Integer
        Get
            If mMaxNIndsPerPop = 0 Then
                For i = 0 To mNPops - 1
                    If mNIndsPerPop(i) > mMaxNIndsPerPop Then
                        mMaxNIndsPerPop = mNIndsPerPop(i)
                    End If
                Next
            End If
            'Return the value of mMaxNIndsPerPop
            Return mMaxNIndsPerPop
        End Get
    End Property

    ''' <summary>
    ''' Fills the counts on first read by running CalculateCountsFrequenciesSampleSizes, which also
    ''' rebuilds mAlleleFrequencies and mSampleSizes; it does not run again once counts exist, even
    ''' if the genotypes change.
    ''' </summary>
    Public ReadOnly Property AlleleCounts() As Integer(,,)
        Get
            If mAlleleCounts Is Nothing Then
                CalculateCountsFrequenciesSampleSizes()
            End If
            Return mAlleleCounts
        End Get
    End Property

    Public ReadOnly Property SampleSizes As Integer(,)
        Get
            Return mSampleSizes
        End Get
    End Property

    ''' <summary>
    ''' Smoothed frequencies built once: each allele gets a pseudo-count of 1/k, where k is the
    ''' number of alleles at the locus, and the gene total n gets one added, so the k values at a
    ''' locus still sum to 1 because the counts sum to n. mSampleSizes is read directly, so counts
    ''' must already exist.
    ''' </summary>
    Public ReadOnly Property AlleleFrequenciesRM As Double(,,)
        Get
            Dim loc As Integer
            If mAlleleFrequenciesRM Is Nothing Then
                ReDim mAlleleFrequenciesRM(NPops - 1, NLoci - 1, MaxNAlleles - 1)
                For pop = 0 To NPops - 1
                    For loc = 0 To NLoci - 1
                        Dim n As Integer = mSampleSizes(pop, loc)
                        Dim k As Integer = NAlleles(loc)
                        For a = 0 To k - 1
                            Dim c As Integer = AlleleCounts(pop, loc, a)
                            ' Example: a count c = 3 of n = 10 genes with k = 4 alleles gives (3 +
                            ' 0.25) / 11 = 0.2955; an allele with c = 0 gets 0.25 / 11 = 0.0227
                            ' rather than 0, and a population with no data at the locus (n = 0)
                            ' gets 1/k for every allele.
                            mAlleleFrequenciesRM(pop, loc, a) =
                                (c + (1 / k)) / (n + 1)
                        Next
                    Next
                Next
            End If

            Return mAlleleFrequenciesRM

        End Get
    End Property

    ''' <summary>
    ''' Builds one block per locus: a header row of allele IDs right-aligned to six characters after
    ''' a blank label column, then one row per population with its counts in the same columns;
    ''' blocks are separated by a blank line. It reads mAlleleCounts directly, so counts must exist,
    ''' and keeps the text in mstrAlleleCountsToString.
    ''' </summary>
    Public Function AlleleCountsToString() As String
        Dim loc As Integer
        Dim comp As New System.Text.StringBuilder
        For loc = 0 To NLoci - 1
            comp.Append("Locus: " + Me.mLocusIDs(loc) + vbNewLine)
            comp.Append(Space(MaxL_PopIDs + 4))
            For a = 0 To NAlleles(loc) - 1
                comp.Append(AlleleIDs(loc, a).PadLeft(6))
            Next
            comp.AppendLine()
            For pop = 0 To mNPops - 1
                comp.Append(PopIDs(pop).PadRight(MaxL_PopIDs + 4))
                For a = 0 To NAlleles(loc) - 1
                    comp.Append(CStr(mAlleleCounts(pop, loc, a)).PadLeft(6))
                Next
                comp.AppendLine()
            Next
            If loc < NLoci - 1 Then comp.AppendLine()
        Next

        mstrAlleleCountsToString = comp.ToString
        Return comp.ToString
    End Function

    ''' <summary>
    ''' True where a population has no gene copy with data at a locus (mSampleSizes is 0); built
    ''' once from the sample sizes present at the first read.
    ''' </summary>
    Public ReadOnly Property DataMissing As Boolean(,)
        Get
            If mDataMissing Is Nothing Then
                Dim pop, loc As Integer
                ReDim mDataMissing(mNPops - 1, mNLoci - 1)
                For pop = 0 To mNPops - 1
                    For loc = 0 To mNLoci - 1
                        If mSampleSizes(pop, loc) > 0 Then
                            mDataMissing(pop, loc) = False
                        Else
                            mDataMissing(pop, loc) = True
                        End If
                    Next
                Next
            End If
            Return mDataMissing
        End Get
    End Property

    ''' <summary>
    ''' Default individual IDs are made only when none were loaded; the array is sized by
    ''' MaxNIndsPerPop, so slots past a population's count stay Nothing.
    ''' </summary>
    Public ReadOnly Property IndIDs() As String(,)
        Get
            If mIndIDs Is Nothing Then

                ReDim mIndIDs(Me.NPops - 1, Me.MaxNIndsPerPop - 1)

                For pop = 0 To Me.NPops - 1
                    For ind = 0 To Me.NIndsPerPop(pop) - 1
                        ' Numbering is 1-based with the individual before the population, e.g. the
                        ' third individual of the second population is "Ind3_2".
                        mIndIDs(pop, ind) = "Ind" + CStr(ind + 1) + "_" + CStr(pop + 1)
                    Next
                Next

            End If

            Return Me.mIndIDs

        End Get
    End Property

    ''' <summary>
    ''' Reads mIndIDs directly rather than through IndIDs, so the IDs must already exist (loaded,
    ''' copied, or created by an earlier IndIDs read) before this length is measured.
    ''' </summary>
    Public ReadOnly Property MaxL_IndIDs() As Integer
        Get
            If mMaxL_IndIDs = 0 Then
                Dim pop, ind As Integer

                For pop = 0 To Me.mNPops - 1
                    For ind = 0 To Me.mNIndsPerPop(pop) - 1
                        If Me.mIndIDs(pop, ind).Length > Me.mMaxL_IndIDs Then
                            Me.mMaxL_IndIDs = Me.mIndIDs(pop, ind).Length
                        End If
                    Next
                Next
            End If

            Return Me.mMaxL_IndIDs
        End Get
    End Property

    ''' <summary>
    ''' Longest locus ID, read from mLocusIDs directly. The cache field is shared with
    ''' LocusIDsMaxLength, which raises it to at least 5, so after that property has been read this
    ''' one also returns at least 5.
    ''' </summary>
    Public ReadOnly Property MaxL_LocusIDs() As Integer
        Get
            Dim locus As Integer

            If mMaxL_LocusIDs = 0 Then
                For locus = 0 To Me.NLoci - 1
                    If Me.mLocusIDs(locus).Length > Me.mMaxL_LocusIDs Then
                        Me.mMaxL_LocusIDs = Me.mLocusIDs(locus).Length
                    End If
                Next
            End If

            Return Me.mMaxL_LocusIDs
        End Get
    End Property

    ''' <summary>
    ''' Longest population ID; it goes through PopIDs, so default names are created if none exist.
    ''' The cache is shared with PopIDsMaxLength, so whichever is read first fixes the value for
    ''' both.
    ''' </summary>
    Public ReadOnly Property MaxL_PopIDs() As Integer
        Get
            'Return the maximum length of the pop IDs
            Dim pop As Integer
            If mMaxL_PopIDs = 0 Then
                For pop = 0 To Me.mNPops - 1
                    If Me.PopIDs(pop).Length > Me.mMaxL_PopIDs Then
                        Me.mMaxL_PopIDs = Me.PopIDs(pop).Length
                    End If
                Next
            End If

            Return Me.mMaxL_PopIDs
        End Get
    End Property

    ''' <summary>
    ''' Writes each population's name, then one line per individual: its ID padded to the longest
    ''' individual ID, a tab, and per locus the two allele IDs joined by a slash, with "?" for a
    ''' missing gene. Err.Raise(9999) stops the call when there are no genotypes.
    ''' </summary>
    Public Function GenotypesToString() As String
        Dim loc As Integer
        'Returns the Genotypes as a string

        Dim allele0, allele1 As Integer
        Dim build As New System.Text.StringBuilder
        If Me.Genotypes Is Nothing Then
            Err.Raise(9999)
        End If
        For pop = 0 To Me.mNPops - 1
            build.Append(Me.PopIDs(pop) + vbNewLine)

            For ind = 0 To Me.mNIndsPerPop(pop) - 1
                build.Append(Me.IndIDs(pop, ind).PadRight(Me.MaxL_IndIDs) + vbTab)

                For loc = 0 To Me.mNLoci - 1
                    ' Per individual, output stops after 1000 loci (indexes 0 to 999) and the note
                    ' is appended in place of the remaining loci.
                    If loc > 999 Then
                        build.Append("Genotypes are shown for only the first 1000 loci")
                        Exit For
                    End If

                    'get Genotypes
                    allele0 = Me.Genotypes(pop, ind, loc, 0)
                    allele1 = Me.Genotypes(pop, ind, loc, 1)

                    'add Genotypes to the string
                    If allele0 = -1 Then
                        build.Append("  " + "?")
                    Else
                        ' IDs are right-aligned to width 3 before the slash and left-aligned after
                        ' it, so "12" and "7" appear as " 12/7  ", and both sides of a missing
                        ' genotype show as "  ?/?  ".
                        build.Append(Me.AlleleIDs(loc, allele0).PadLeft(3))
                    End If

                    build.Append("/")

                    If allele1 = -1 Then
                        build.Append("?  ")
                    Else
                        build.Append(Me.AlleleIDs(loc, allele1).PadRight(3))
                    End If

                    'add a tab
                    If loc < Me.mNLoci - 1 Then build.Append(vbTab)
                Next


                'add a line return
                If ind < Me.NIndsPerPop(pop) - 1 Then
                    build.Append(vbNewLine)
                End If
            Next

            'add 2 line returns
            build.Append(vbNewLine + vbNewLine)

        Next

        'return the result
        Return build.ToString
    End Function

    ''' <summary>
    ''' Same layout as GenotypesToString but with the stored allele indexes instead of IDs, so -1
    ''' shows for missing genes and there is no limit on the number of loci.
    ''' </summary>
    Public Function AlleleIndexesToString() As String
        Dim loc As Integer
        'Returns the allele indexes of the Genotypes as a string

        Dim allele0, allele1 As Integer
        Dim build As New System.Text.StringBuilder

        If Me.Genotypes Is Nothing Then
            Err.Raise(9999)
        End If
        For pop = 0 To Me.mNPops - 1
            build.Append(Me.PopIDs(pop) + vbNewLine)

            For ind = 0 To Me.mNIndsPerPop(pop) - 1
                build.Append(Me.IndIDs(pop, ind).PadRight(Me.MaxL_IndIDs) + vbTab)

                For loc = 0 To Me.mNLoci - 1

                    'get Genotypes
                    allele0 = Me.Genotypes(pop, ind, loc, 0)
                    allele1 = Me.Genotypes(pop, ind, loc, 1)

                    'add Genotypes to the string
                    build.Append(CStr(allele0).PadLeft(4))

                    ' Each side is padded to four characters: indexes 3 and -1 give "   3/-1  ".
                    build.Append("/")

                    build.Append(CStr(allele1).PadRight(4))

                    'add a tab
                    If loc < Me.mNLoci - 1 Then build.Append(vbTab)
                Next


                'add a line return
                If ind < Me.NIndsPerPop(pop) - 1 Then
                    build.Append(vbNewLine)
                End If
            Next

            'add 2 line returns
            build.Append(vbNewLine + vbNewLine)

        Next

        'return the result
        Return build.ToString
    End Function

    ''' <summary>
    ''' Totals over populations for each locus and allele, read from mAlleleCounts directly. The
    ''' ReDim gives a zeroed array before summing, so a rebuild starts again rather than adding to
    ''' earlier totals. Example: counts 4 and 6 of one allele in two populations give 10.
    ''' </summary>
    Public ReadOnly Property AlleleCountsGlobal() As Integer(,)
        Get
            Dim loc, allele, pop, count As Integer

            If mAlleleCountsGlobal Is Nothing _
               Or mblnCalculatedAlleleCountsGlobal = False Then
                ReDim mAlleleCountsGlobal(NLoci - 1, MaxNAlleles - 1)

                'for each locus and allele: add up the allele counts over all the populations
                For pop = 0 To NPops - 1
                    For loc = 0 To NLoci - 1
                        For allele = 0 To NAlleles(loc) - 1
                            count = mAlleleCounts(pop, loc, allele)
                            mAlleleCountsGlobal(loc, allele) = mAlleleCountsGlobal(loc, allele) + count
                        Next
                    Next
                Next
            End If
            Return mAlleleCountsGlobal
        End Get
    End Property

    ''' <summary>
    ''' Same scan as MaxL_LocusIDs on the shared cache, then raised to the length of "Locus" (5) so
    ''' table headers that print "Locus" fit in the column; the raised value stays in the cache.
    ''' </summary>
    Public ReadOnly Property LocusIDsMaxLength()
        Get
            Dim loc As Integer

            If mMaxL_LocusIDs = 0 Then
                For loc = 0 To NLoci - 1
                    If mLocusIDs(loc).Length > mMaxL_LocusIDs Then
                        mMaxL_LocusIDs = mLocusIDs(loc).Length
                    End If
                Next
            End If

            If mMaxL_LocusIDs < "Locus".Length Then mMaxL_LocusIDs = "Locus".Length

            Return mMaxL_LocusIDs
        End Get
    End Property

    ''' <summary>
    ''' Longest allele ID across all loci, read from mAlleleIDs and mNAlleles directly, so allele
    ''' IDs must exist; 0 triggers a rescan.
    ''' </summary>
    Public ReadOnly Property MaxL_AlleleIDs
        Get
            Dim loc As Integer
            If mMaxL_AlleleIDs = 0 Then
                For loc = 0 To NLoci - 1
                    For a = 0 To mNAlleles(loc) - 1
                        Dim temp As Integer = mAlleleIDs(loc, a).Length
                        If temp > mMaxL_AlleleIDs Then
                            mMaxL_AlleleIDs = temp
                        End If
                    Next
                Next
            End If
            Return mMaxL_AlleleIDs
        End Get
    End Property

    ''' <summary>
    ''' Reads mPopIDs directly, so it needs IDs to exist rather than creating defaults; the cache is
    ''' shared with MaxL_PopIDs.
    ''' </summary>
    Public ReadOnly Property PopIDsMaxLength() As Integer
        Get
            If mMaxL_PopIDs < 1 Then
                For pop = 0 To mNPops - 1
                    If mPopIDs(pop).Length > mMaxL_PopIDs Then
                        mMaxL_PopIDs = mPopIDs(pop).Length
                    End If
                Next
            End If
            Return mMaxL_PopIDs
        End Get
    End Property

    Public ReadOnly Property ID() As String
        Get
            Return mID
        End Get
    End Property

    ''' <summary>
    ''' Creates default names "Pop1", "Pop2", ... only when no IDs were loaded, population index 0
    ''' becoming "Pop1".
    ''' </summary>
    Public ReadOnly Property PopIDs() As String()
        Get
            If mPopIDs Is Nothing Then
                ReDim mPopIDs(NPops - 1)
                For pop = 0 To NPops - 1
                    mPopIDs(pop) = "Pop" & CStr(pop + 1)
                Next
            End If
            Return mPopIDs
        End Get
    End Property

    ''' <summary>
    ''' Default locus names follow the same 1-based pattern, index 0 becoming "Locus1".
    ''' </summary>
    Public ReadOnly Property LocusIDs() As String()
        Get
            Dim loc As Integer
            If mLocusIDs Is Nothing Then
                ReDim mLocusIDs(NLoci - 1)
                For loc = 0 To NLoci - 1
                    mLocusIDs(loc) = "Locus" & CStr(loc + 1)
                Next
            End If
            Return mLocusIDs
        End Get
    End Property

    Public ReadOnly Property Genotypes() As Integer(,,,)
        Get
            Return mGenotypes
        End Get
    End Property

    Public ReadOnly Property NIndsPerPop() As Integer()
        Get
            Return mNIndsPerPop
        End Get
    End Property

    ''' <summary>
    ''' Default allele IDs are the 1-based index as text, so allele index 0 is displayed and written
    ''' as "1"; each locus is filled only up to its NAlleles.
    ''' </summary>
    Public ReadOnly Property AlleleIDs() As String(,)
        Get
            Dim loc As Integer

            If mAlleleIDs Is Nothing Then
                ReDim mAlleleIDs(NLoci - 1, MaxNAlleles)
                For loc = 0 To NLoci - 1
                    For a = 0 To NAlleles(loc) - 1
                        mAlleleIDs(loc, a) = CStr(a + 1)
                    Next
                Next
            End If
            Return mAlleleIDs
        End Get
    End Property

    ''' <summary>
    ''' Largest number of alleles at any locus, cached after the first scan;
    ''' RemoveAllelesWithZeroCount and the copy methods set the field themselves.
    ''' </summary>
    Public ReadOnly Property MaxNAlleles() As Integer
        Get
            Dim loc, maxN As Integer

            If mMaxNAlleles = 0 Then
                For loc = 0 To Me.NLoci - 1
                    If Me.NAlleles(loc) > maxN Then
                        maxN = Me.NAlleles(loc)
                    End If
                Next
                mMaxNAlleles = maxN
            End If

            Return mMaxNAlleles
        End Get
    End Property

    Public ReadOnly Property NAlleles() As Integer()
        Get
            Return mNAlleles
        End Get
    End Property

    Public ReadOnly Property NLoci() As Integer
        Get
            Return mNLoci
        End Get
    End Property

    Public ReadOnly Property NPops() As Integer
        Get
            Return mNPops
        End Get
    End Property

    Public ReadOnly Property NGenotypesPopLocus() As Integer(,)
        'Returns the number of genotypes in each population at each locus
        'assumes that any Genotypes with missing data have already been identified and flagged
        Get
            Dim a0, a1 As Integer
            Dim pop, ind, loc As Integer

            ' Built once and cached; an individual counts only if neither copy is -1, so one with
            ' a single missing copy adds to mSampleSizes but not here. Example: five individuals
            ' of which one lacks one copy give 4 here and 9 gene copies in mSampleSizes.
            If mNGenotypesPopLocus Is Nothing Then

                ReDim mNGenotypesPopLocus(mNPops - 1, mNLoci - 1)

                For pop = 0 To mNPops - 1
                    For ind = 0 To mNIndsPerPop(pop) - 1
                        For loc = 0 To mNLoci - 1
                            a0 = mGenotypes(pop, ind, loc, 0)
                            a1 = mGenotypes(pop, ind, loc, 1)
                            If Not a0 = -1 Then
                                If Not a1 = -1 Then
                                    mNGenotypesPopLocus(pop, loc) += 1
                                End If
                            End If
                        Next
                    Next
                Next
            End If


            Return mNGenotypesPopLocus
        End Get
    End Property

    ''' <summary>
    ''' One line per population: its ID padded to the longest population ID, a tab and the number of
    ''' individuals.
    ''' </summary>
    Public Function NIndsperPopToString() As String
        'Returns a string that gives the number of individuals in each population
        Dim pop As Integer
        Dim build As New System.Text.StringBuilder
        For pop = 0 To Me.NPops - 1
            build.Append(Me.PopIDs(pop).PadRight(Me.MaxL_PopIDs) + vbTab + CStr(Me.NIndsPerPop(pop)) + vbNewLine)
        Next
        Return build.ToString
    End Function

    ''' <summary>
    ''' Parsing is done by CGENEPOPGenotypes; on success its results are assigned field by field to
    ''' this object, replacing earlier data, and on failure the method returns False with the fields
    ''' untouched.
    ''' </summary>
    Public Function ReadGENEPOPFile(ByVal strpath As String) As Boolean
        Dim loc As Integer
        'read a GENEPOP file of genotypes
        'ReadGENEPOPFile = false indicates an error

        Dim tGENEPOP As New CGENEPOPGenotypes
        If tGENEPOP.ReadGENEPOPFile(strpath) = False Then
            Return False
        Else
            With Me
                .mID = tGENEPOP.ID
                .mFileName = tGENEPOP.FileName
                .mNLoci = tGENEPOP.NLoci
                .mLocusIDs = tGENEPOP.LocusIDs
                .mNPops = tGENEPOP.NPops
                .mPopIDs = tGENEPOP.PopIDs
                .mNAlleles = tGENEPOP.NAlleles
                .mGenotypes = tGENEPOP.Genotypes
                .mAlleleCounts = tGENEPOP.AlleleCounts
                .mstrGenotypesToString = tGENEPOP.GenotypesToString
                .mAlleleFrequencies = tGENEPOP.AlleleFrequencies
                .mAlleleIDs = tGENEPOP.AlleleIDs
                .mMaxNAlleles = tGENEPOP.MaxNAlleles
                .mIndIDs = tGENEPOP.IndIDs
                .mMaxNIndsPerPop = tGENEPOP.MaxNIndsPerPop
                .mNIndsPerPop = tGENEPOP.NIndsPerPop
                .mSampleSizes = tGENEPOP.SampleSizes
            End With


            'warn once if a population has no data at a locus

            Dim blnHaveMissingAlleles As Boolean = False
            ' Only the first population-locus cell with zero genes triggers the message; both
            ' loops then exit, so one warning appears however many cells are empty.
            For pop = 0 To Me.NPops - 1
                For loc = 0 To Me.NLoci - 1
                    If mSampleSizes(pop, loc) = 0 Then
                        blnHaveMissingAlleles = True

                        MsgBox("Warning:there is at least one locus in one population that does not have any data. This may causes problems for some analyses.")
                    End If
                    If blnHaveMissingAlleles Then Exit For
                Next
                If blnHaveMissingAlleles Then Exit For
            Next
            Return True
        End If
    End Function

    ''' <summary>
    ''' Writes one row per locus and allele: generic 1-based labels "Locus_i" and "Allele_j" rather
    ''' than the loaded IDs, then the count in each population, e.g. the fields Locus_2, Allele_3,
    ''' 5, 0, 12 separated by tabs. Counts come from the AlleleCounts property, so they are computed
    ''' if absent.
    ''' </summary>
    Public Function WriteTAPERFile(ByVal strPath As String) As Boolean
        Dim loc As Integer
        Dim comp As New System.Text.StringBuilder
        For loc = 0 To NLoci - 1
            For a = 0 To NAlleles(loc) - 1
                comp.Append("Locus_" & CStr(loc + 1) & vbTab)
                comp.Append("Allele_" & CStr(a + 1) & vbTab)
                For pop = 0 To NPops - 1
                    If Me.AlleleCounts(pop, loc, a) > 0 Then comp.Append(AlleleCounts(pop, loc, a))
                    If AlleleCounts(pop, loc, a) = 0 Then comp.Append("0")
                    If pop < NPops - 1 Then comp.Append(vbTab) Else comp.AppendLine()
                Next
            Next
        Next
        Call Files_WriteToFile(strPath, comp.ToString)
        Return True
    End Function

    ''' <summary>
    ''' Writes a text file with a title line, the locus names on one comma-separated line, and for
    ''' each population a "POP" line followed by one line per individual whose ID is followed by a
    ''' comma and padded so the genotype columns line up.
    ''' </summary>
    Public Sub WriteGENEPOPFile(ByVal strPath As String)
        Dim loc As Integer
        Dim comp As New System.Text.StringBuilder

        'write title
        comp.Append("TITLE = " & vbNewLine)

        'write locus names
        For loc = 0 To NLoci - 1
            comp.Append(LocusIDs(loc))
            If loc < NLoci - 1 Then comp.Append(", ") Else comp.AppendLine()
        Next

        'write the genotypes of each population
        For pop = 0 To NPops - 1
            comp.Append("POP " + PopIDs(pop) + vbNewLine)
            For ind = 0 To NIndsPerPop(pop) - 1
                ' The ID plus ", " is padded to the longest ID plus 2, the width of that
                ' separator.
                Dim temp As String = IndIDs(pop, ind) + ", "
                temp = temp.PadRight(MaxL_IndIDs + 2)
                comp.Append(temp)

                For loc = 0 To NLoci - 1
                    'get allele indexes
                    Dim allele0 As Integer = Genotypes(pop, ind, loc, 0)
                    Dim allele1 As Integer = Genotypes(pop, ind, loc, 1)

                    'convert allele indexes to allele IDs
                    Dim allele0String As String
                    Dim allele1String As String

                    ' A missing gene is written as "000".
                    If allele0 = -1 Then
                        allele0String = "000"
                    Else : allele0String = AlleleIDs(loc, allele0)
                    End If

                    If allele1 = -1 Then
                        allele1String = "000"
                    Else : allele1String = AlleleIDs(loc, allele1)
                    End If

                    'format and add to the string
                    If allele0String.Length = 1 Then allele0String = "00" + allele0String
                    If allele0String.Length = 2 Then allele0String = "0" + allele0String

                    If allele1String.Length = 1 Then allele1String = "00" + allele1String
                    If allele1String.Length = 2 Then allele1String = "0" + allele1String

                    ' Each allele ID was left-padded with zeros to three characters and the two
                    ' are joined without a separator, e.g. "7" and "15" become "007015"; an ID of
                    ' three or more characters is written unchanged.
                    comp.Append(allele0String & allele1String)

                    If loc < NLoci - 1 Then comp.Append(" ") Else comp.AppendLine()

                Next
            Next
        Next

        Call Files_WriteToFile(strPath, comp.ToString)
    End Sub

    ''' <summary>
    ''' Writes two lines per individual, the first holding copy 0 at every locus and the second copy
    ''' 1; both start with the padded individual ID and the 1-based population number, and a missing
    ''' gene is written as -9.
    ''' </summary>
    Public Function WriteSTRUCTUREFile(ByVal strOutFile As String) As Boolean
        Dim loc As Integer
        Dim comp As New System.Text.StringBuilder
        Dim ind As Integer

        For pop = 0 To NPops - 1
            For ind = 0 To NIndsPerPop(pop) - 1
                Dim strIndID As String = IndIDs(pop, ind)
                strIndID = strIndID.PadRight(MaxL_IndIDs + 2)
                comp.Append(strIndID)

                comp.Append(CStr(pop + 1).PadRight(4))


                For loc = 0 To NLoci - 1
                    'First allele
                    Dim allele0 As Integer = Genotypes(pop, ind, loc, 0)
                    Dim allele0String As String
                    If allele0 = -1 Then
                        ' Allele IDs are right-aligned to width 3, matching the three characters
                        ' of " -9".
                        allele0String = " -9"
                    Else : allele0String = AlleleIDs(loc, allele0).PadLeft(3)
                    End If
                    comp.Append(allele0String)
                    If loc < NLoci - 1 Then comp.Append(" ") Else comp.AppendLine()
                Next

                comp.Append(strIndID)
                comp.Append(CStr(pop + 1).PadRight(4))
                For loc = 0 To NLoci - 1

                    'Then second allele
                    Dim allele1 As Integer = Genotypes(pop, ind, loc, 1)
                    Dim allele1String As String
                    If allele1 = -1 Then
                        allele1String = " -9"
                    Else : allele1String = AlleleIDs(loc, allele1).PadLeft(3)
                    End If
                    comp.Append(allele1String)
                    If loc < NLoci - 1 Then comp.Append(" ") Else comp.AppendLine()
                Next
            Next
        Next


        Call Files_WriteToFile(strOutFile, comp.ToString)

        Return True
    End Function

    ''' <summary>
    ''' Runs the coalescent simulator for the given isolation history and assigns its outputs to
    ''' this object's fields. No individual IDs, sample ID or file name are taken, so on a fresh
    ''' object IndIDs later builds default names.
    ''' </summary>
    Public Function SimulateCoalescentData_Isolation(ByVal IsoHist As Dornelor_Coalescent.CIsolationHistory) As Boolean
        Dim tCoalescent As New Dornelor_Coalescent.CGenotypesCoalescent

        'Simulate data
        tCoalescent.SimulateIsolationData(IsoHist)

        'Remember the output
        With Me
            .mNLoci = tCoalescent.NLoci
            .mLocusIDs = tCoalescent.LocusNames
            .mNPops = tCoalescent.NPops
            .mPopIDs = tCoalescent.PopIDs
            .mNAlleles = tCoalescent.NAlleles
            .mGenotypes = tCoalescent.Genotypes
            .mAlleleCounts = tCoalescent.AlleleCounts
            .mAlleleFrequencies = tCoalescent.AlleleFrequencies
            .mAlleleIDs = tCoalescent.AlleleIDs
            .mMaxNAlleles = tCoalescent.MaxNAlleles
            .mMaxNIndsPerPop = tCoalescent.MaxNIndsPerPop
            .mNIndsPerPop = tCoalescent.NIndsPerPop
            .mSampleSizes = tCoalescent.SampleSizes
        End With
        Return True
    End Function

    ''' <summary>
    ''' As the isolation version, but simulating under a migration history.
    ''' </summary>
    Public Function SimulateCoalescentData_Migration(ByVal MigHist As Dornelor_Coalescent.CMigrationHistory) As Boolean
        Dim tCoalescent As New Dornelor_Coalescent.CGenotypesCoalescent

        'Simulate the Data
        tCoalescent.SimulateMigrationData(MigHist)

        'Remember the output 

        With Me
            .mNLoci = tCoalescent.NLoci
            .mLocusIDs = tCoalescent.LocusNames
            .mNPops = tCoalescent.NPops
            .mPopIDs = tCoalescent.PopIDs
            .mNAlleles = tCoalescent.NAlleles
            .mGenotypes = tCoalescent.Genotypes
            .mAlleleCounts = tCoalescent.AlleleCounts
            .mAlleleFrequencies = tCoalescent.AlleleFrequencies
            .mAlleleIDs = tCoalescent.AlleleIDs
            .mMaxNAlleles = tCoalescent.MaxNAlleles
            .mMaxNIndsPerPop = tCoalescent.MaxNIndsPerPop
            .mNIndsPerPop = tCoalescent.NIndsPerPop
            .mSampleSizes = tCoalescent.SampleSizes
        End With
        Return True
    End Function


    ''' <summary>
    ''' Builds a linear stepping-stone migration history from the given settings, then simulates it
    ''' with the same simulator and assigns the outputs as SimulateCoalescentData_Migration does.
    ''' </summary>
    Public Function SimulateCoalescentData_LinearSS(ByVal NLociToSimulate As Integer, _
                                                    ByRef NGenesPerSampleToSimulate() As Integer, _
                                                    ByVal NPopsToSimulate As Integer, _
                                                    ByVal NeToSimulate As Integer, _
                                                    ByVal MigrationRate As Double, _
                                                    ByVal MutationRate As Double, _
                                                    ByVal MutationModel As String _
                                                    ) As Boolean

        'create the history
        Dim LinearSSHist As New Dornelor_Coalescent.CMigrationHistory
        LinearSSHist.MakeMigEvoHist_LinearSteppingStones(NLociToSimulate, NGenesPerSampleToSimulate, NPopsToSimulate, NeToSimulate, MigrationRate, MutationRate, MutationModel)

        'Simulate the data
        Dim tCoalescent As New Dornelor_Coalescent.CGenotypesCoalescent
        tCoalescent.SimulateMigrationData(LinearSSHist)

        'remember the output data
        With Me
            .mNLoci = tCoalescent.NLoci
            .mLocusIDs = tCoalescent.LocusNames
            .mNPops = tCoalescent.NPops
            .mPopIDs = tCoalescent.PopIDs
            .mNAlleles = tCoalescent.NAlleles
            .mGenotypes = tCoalescent.Genotypes
            .mAlleleCounts = tCoalescent.AlleleCounts
            .mAlleleFrequencies = tCoalescent.AlleleFrequencies
            .mAlleleIDs = tCoalescent.AlleleIDs
            .mMaxNAlleles = tCoalescent.MaxNAlleles
            .mMaxNIndsPerPop = tCoalescent.MaxNIndsPerPop
            .mNIndsPerPop = tCoalescent.NIndsPerPop
            .mSampleSizes = tCoalescent.SampleSizes
        End With
        Return True
    End Function


    ''' <summary>
    ''' Expected heterozygosity per population and locus: one minus the sum of squared frequencies,
    ''' scaled by n / (n - 1) with n the gene copies in mSampleSizes. Built once from the
    ''' frequencies present at the first read and cached in mHexp.
    ''' </summary>
    Public ReadOnly Property Hexp() As Double(,)
        Get
            Dim pop, loc, i As Integer

            If mHexp Is Nothing Then
                ReDim mHexp(mNPops - 1, mNLoci - 1)
                For pop = 0 To mNPops - 1
                    For loc = 0 To mNLoci - 1
                        mHexp(pop, loc) = 1
                        For i = 0 To mNAlleles(loc) - 1
                            mHexp(pop, loc) = mHexp(pop, loc) - mAlleleFrequencies(pop, loc, i) ^ 2
                        Next
                        ' Example: two alleles at 0.5 each with n = 10 give (1 - 0.5) * 10 / 9 =
                        ' 0.5556. The averaging methods below use only cells with n > 1, where
                        ' this factor has a nonzero divisor.
                        mHexp(pop, loc) = mHexp(pop, loc) * (mSampleSizes(pop, loc) / (mSampleSizes(pop, loc) - 1)) 'Correct for a bias (Nei 1978)
                    Next
                Next
            End If
            Return mHexp
        End Get
    End Property

    Private mHexp(,) As Double

    ''' <summary>
    ''' Mean of Hexp across the loci where the population has more than one gene copy; each
    ''' qualifying locus weighs the same.
    ''' </summary>
    Public Function HexpPopAvg() As Double()
        Dim Avg() As Double
        Dim multi As Integer
        Dim pop, loc As Integer

        ReDim Avg(mNPops - 1)
        Dim HexpArray(,) As Double = Me.Hexp

        For pop = 0 To mNPops - 1
            multi = 0
            For loc = 0 To mNLoci - 1
                ' Example: Hexp 0.6 and 0.4 at two loci with n > 1 and a third locus with n = 1
                ' give (0.6 + 0.4) / 2 = 0.5.
                If mSampleSizes(pop, loc) > 1 Then
                    multi = multi + 1
                    Avg(pop) = Avg(pop) + HexpArray(pop, loc)
                End If
            Next
            Avg(pop) = Avg(pop) / multi
        Next
        Return Avg
    End Function

    ''' <summary>
    ''' Mean of Hexp across the populations that have more than one gene copy at the locus.
    ''' </summary>
    Public Function HexpLocusAvg() As Double()
        Dim loc As Integer
        Dim Avg() As Double
        Dim multi As Integer

        'Calculate the Avg
        ReDim Avg(mNLoci - 1)
        Dim HexpArray(,) As Double = Me.Hexp

        For loc = 0 To mNLoci - 1
            multi = 0
            For pop = 0 To mNPops - 1
                If mSampleSizes(pop, loc) > 1 Then
                    multi = multi + 1
                    Avg(loc) = Avg(loc) + HexpArray(pop, loc)
                End If
            Next
            Avg(loc) = Avg(loc) / multi
        Next

        Return Avg
    End Function

    ''' <summary>
    ''' One line per population with its mean Hexp to four decimals, the ID padded to the longest
    ''' population ID.
    ''' </summary>
    Public Function HexpPopAvgToString()
        Dim Avg() As Double
        Dim pop As Integer
        Dim comp As New System.Text.StringBuilder

        Avg = Me.HexpPopAvg
        For pop = 0 To mNPops - 1
            comp.Append(Me.PopIDs(pop).PadRight(Me.PopIDsMaxLength) + vbTab + Format(Avg(pop), "0.0000"))
            comp.AppendLine()
        Next
        Return comp.ToString
    End Function

    ''' <summary>
    ''' One line per locus with its mean Hexp across populations, then a final "Avg." line.
    ''' </summary>
    Public Function HexpLocusAvgToString()
        Dim loc As Integer
        Dim Avg() As Double
        Dim AvgTot As Double
        Dim AvgOfAvg As Double
        Dim comp As New System.Text.StringBuilder

        'calculate the Average
        Avg = Me.HexpLocusAvg

        'add results to comp and calculate AvgOfAvg
        For loc = 0 To mNLoci - 1
            comp.Append(Me.LocusIDs(loc).PadRight(Me.LocusIDsMaxLength) + vbTab + Format(Avg(loc), "0.0000"))
            comp.AppendLine()
            AvgTot = AvgTot + Avg(loc)
        Next
        ' The final value is the plain mean of the per-locus means over NLoci, so each locus
        ' weighs the same whatever its number of populations; HexpGlobal instead weighs each
        ' population-locus cell.
        AvgOfAvg = AvgTot / Me.NLoci
        comp.Append("Avg.".PadRight(Me.LocusIDsMaxLength) + vbTab + Format(AvgOfAvg, "0.0000"))

        Return comp.ToString
    End Function

    ''' <summary>
    ''' Builds a table with populations as rows and loci as columns of Hexp to two decimals. A
    ''' per-population mean column is added when there is more than one locus, a per-locus mean row
    ''' when there is more than one population, and the HexpGlobal line only when both hold.
    ''' </summary>
    Public Function HexpToString() As String
        Dim loc As Integer
        Dim Avg() As Double ' by locus
        Dim AvgPop() As Double ' by population
        Dim comp As New System.Text.StringBuilder
        Dim AvgAll As Double

        'calculate Avg per locus
        Avg = Me.HexpLocusAvg
        'calculate Avg per population
        AvgPop = Me.HexpPopAvg
        'calculate overall Avg
        AvgAll = Me.HexpGlobal

        'Column-headed - locus ids
        comp.Append(Space(Me.PopIDsMaxLength) + vbTab)
        For loc = 0 To mNLoci - 1
            comp.Append(Me.LocusIDs(loc).PadRight(Me.LocusIDsMaxLength) + vbTab)
        Next
        If Me.mNLoci > 1 Then comp.Append(vbTab + "Avg ")
        comp.AppendLine()
        comp.AppendLine()

        'Row headed - pop IDs
        For pop = 0 To Me.mNPops - 1
            comp.Append(Me.mPopIDs(pop).PadRight(Me.PopIDsMaxLength) + vbTab)
            For loc = 0 To Me.mNLoci - 1
                comp.Append(Format(Me.Hexp(pop, loc), "0.00").PadRight(Me.LocusIDsMaxLength) + vbTab)
            Next
            If Me.mNLoci > 1 Then comp.Append(vbTab + Format(AvgPop(pop), "0.00"))
            comp.AppendLine()
        Next

        'Row headed - average for each locus
        If Me.mNPops > 1 Then
            comp.AppendLine()
            comp.Append("Avg".PadRight(Me.PopIDsMaxLength) + vbTab)
            For loc = 0 To Me.mNLoci - 1
                comp.Append(Format(Avg(loc), "0.0000").PadRight(Me.LocusIDsMaxLength))
                If loc < Me.mNLoci - 1 Then comp.Append(vbTab)
            Next
            comp.AppendLine()
        End If

        'add AvgAll
        If Me.mNPops > 1 And Me.mNLoci > 1 Then
            comp.Append(vbNewLine & "Avg across all populations and loci: " + Format(AvgAll, "0.0000"))
        End If

        Return comp.ToString
    End Function

    ''' <summary>
    ''' Mean of Hexp over every population-locus cell with more than one gene copy, pooled in one
    ''' sum.
    ''' </summary>
    Public Function HexpGlobal() As Double
        Dim loc As Integer
        Dim Htot As Double
        Dim multi As Integer
        For pop = 0 To mNPops - 1
            For loc = 0 To mNLoci - 1
                If mSampleSizes(pop, loc) > 1 Then
                    multi += 1
                    Htot += Me.Hexp(pop, loc)
                End If
            Next
        Next
        ' Example: locus 1 with cells 0.4 and 0.6 and locus 2 with a single cell 0.8 give 1.8 / 3
        ' = 0.6, whereas the mean of the two locus means would be (0.5 + 0.8) / 2 = 0.65.
        Htot = Htot / multi

        Return Htot
    End Function

    ''' <summary>
    ''' Distance between populations from allele sharing between individuals. For each pair of
    ''' individuals from two different populations, one minus PopulationGenetics.PAllelesShared is
    ''' averaged over the loci where all four genes are present, and those per-pair values are then
    ''' averaged over all pairs. The diagonal stays 0 and only the lower triangle is filled before
    ''' being mirrored.
    ''' </summary>
    Public Function D_AllelesShared_PopToPop(ByVal intMethod As Integer) As Double(,)
        Dim loc As Integer
        'Output from this 'D' is just 1-PAS
        Dim DPair As Double
        Dim D(NPops - 1, NPops - 1) As Double
        Dim multi As Integer
        Dim allele11, allele12, allele21, allele22 As Integer

        'For each population
        For pop1 = 0 To NPops - 1
            For ind_pop1 = 0 To NIndsPerPop(pop1) - 1

                'start comparisons with the populations with lower numbers (to avoid duplication)
                For pop2 = 0 To pop1 - 1
                    ' Only populations with a smaller index are compared, so each unordered pair
                    ' of populations is visited once.
                    For ind_pop2 = 0 To NIndsPerPop(pop2) - 1

                        multi = 0
                        DPair = 0

                        'for each individual just identified, compare all loci
                        For loc = 0 To NLoci - 1
                            allele11 = mGenotypes(pop1, ind_pop1, loc, 0)
                            allele12 = mGenotypes(pop1, ind_pop1, loc, 1)
                            allele21 = mGenotypes(pop2, ind_pop2, loc, 0)
                            allele22 = mGenotypes(pop2, ind_pop2, loc, 1)

                            'Only continue if data exists for all 4 alleles
                            If allele11 = -1 Then Continue For
                            If allele12 = -1 Then Continue For
                            If allele21 = -1 Then Continue For
                            If allele22 = -1 Then Continue For

                            'count number of comparisons that are made
                            multi += 1

                            'count number of alleles shared
                            DPair = DPair + 1 - PopulationGenetics.PAllelesShared(intMethod, allele11, allele12, allele21, allele22)
                        Next

                        ' Dividing by the number of usable loci here gives every pair of
                        ' individuals the same weight in the population mean, however many loci it
                        ' has in common.
                        DPair = DPair / multi
                        D(pop1, pop2) = D(pop1, pop2) + DPair
                    Next

                Next
            Next
        Next

        'Average over the pairs of individuals and make D symmetrical
        For pop1 = 0 To NPops - 1
            For pop2 = 0 To pop1 - 1
                ' Example: with 4 and 5 individuals the summed per-pair values are divided by 20,
                ' the number of cross-population pairs.
                D(pop1, pop2) = D(pop1, pop2) / (NIndsPerPop(pop1) * NIndsPerPop(pop2))
                D(pop2, pop1) = D(pop1, pop2)
            Next
        Next

        Return D
    End Function

    ''' <summary>
    ''' Allele sharing between every pair of individuals, indexed by the flat ordering used by
    ''' IndIDsList; PopIndexOfInd and IndIndexInPop turn a flat position back into population and
    ''' individual. Each entry is PopulationGenetics.PAllelesShared averaged over the loci where
    ''' both individuals have both genes.
    ''' </summary>
    Public Function PAllelesShared_IndToInd(ByVal intMethod As Integer) As Double(,)
        Dim loc As Integer
        Dim intPop1, intPop2 As Integer
        Dim intInd1, intInd2 As Integer
        Dim PAS(NIndsTotal - 1, NIndsTotal - 1) As Double
        Dim allele11, allele12, allele21, allele22 As Integer
        Dim multi As Integer

        For ind1 = 0 To NIndsTotal - 1
            intPop1 = PopIndexOfInd(ind1)
            intInd1 = IndIndexInPop(ind1)


            'cycle through each individual prior to ind1
            For ind2 = 0 To ind1
                ' ind2 runs up to and including ind1, so the diagonal (an individual against
                ' itself) is computed, and each value is mirrored into the upper triangle.
                intPop2 = PopIndexOfInd(ind2)
                intInd2 = IndIndexInPop(ind2)
                multi = 0
                For loc = 0 To NLoci - 1
                    allele11 = Genotypes(intPop1, intInd1, loc, 0)
                    allele12 = Genotypes(intPop1, intInd1, loc, 1)
                    allele21 = Genotypes(intPop2, intInd2, loc, 0)
                    allele22 = Genotypes(intPop2, intInd2, loc, 1)
                    If allele11 = -1 Then Continue For
                    If allele12 = -1 Then Continue For
                    If allele21 = -1 Then Continue For
                    If allele22 = -1 Then Continue For
                    multi = multi + 1
                    PAS(ind1, ind2) = PAS(ind1, ind2) + _
                                    PopulationGenetics.PAllelesShared( _
                                       intMethod, _
                                       allele11, _
                                       allele12, _
                                       allele21, _
                                       allele22 _
                                          )
                Next
                PAS(ind1, ind2) = PAS(ind1, ind2) / multi
                PAS(ind2, ind1) = PAS(ind1, ind2)
            Next
        Next

        Return PAS
    End Function

    ''' <summary>
    ''' Formats the individual matrix with IndIDsList as labels, whose order matches the matrix rows
    ''' and columns.
    ''' </summary>
    Public Function PAllelesShared_IndToInd_ToString(ByVal intMethod As Integer) As String
        Dim tPAS(,) As Double = PAllelesShared_IndToInd(intMethod)
        Return MatrixToString(tPAS, IndIDsList, 4)
    End Function

    ''' <summary>
    ''' Allele sharing between populations, pooled over every cross-population pair of individuals
    ''' and every locus where all four genes are present. One total and one comparison count are
    ''' kept per population pair, so each locus comparison weighs the same; D_AllelesShared_PopToPop
    ''' instead averages within each pair of individuals first.
    ''' </summary>
    Public Function PAllelesShared_PopToPop(ByVal intMethod As Integer) As Double(,)
        Dim loc As Integer

        Dim multi(,) As Integer
        Dim PAllelesShared(,) As Double
        Dim ind11, ind12, ind21, ind22 As Integer

        ReDim PAllelesShared(NPops - 1, NPops - 1)
        ReDim multi(NPops - 1, NPops - 1)

        For pop1 = 0 To NPops - 1
            For ind1 = 0 To NIndsPerPop(pop1) - 1

                For pop2 = 0 To pop1 - 1

                    For ind2 = 0 To NIndsPerPop(pop2) - 1


                        For loc = 0 To NLoci - 1

                            ind11 = mGenotypes(pop1, ind1, loc, 0)
                            ind12 = mGenotypes(pop1, ind1, loc, 1)
                            ind21 = mGenotypes(pop2, ind2, loc, 0)
                            ind22 = mGenotypes(pop2, ind2, loc, 1)

                            If ind11 = -1 Then Continue For
                            If ind12 = -1 Then Continue For
                            If ind21 = -1 Then Continue For
                            If ind22 = -1 Then Continue For

                            ' Example: pair A contributes 3 loci each with value 1 and pair B a
                            ' single locus with value 0, giving 3 / 4 = 0.75 here, where averaging
                            ' per pair first would give (1 + 0) / 2 = 0.5.
                            multi(pop1, pop2) = multi(pop1, pop2) + 1

                            PAllelesShared(pop1, pop2) = PAllelesShared(pop1, pop2) + _
                                    PopulationGenetics.PAllelesShared(intMethod, _
                                       ind11, ind12, ind21, ind22)

                        Next

                    Next

                Next

            Next
        Next

        For pop1 = 0 To NPops - 1
            For pop2 = 0 To pop1 - 1
                ' Divides the total by the comparison count and mirrors it; the diagonal stays 0.
                PAllelesShared(pop1, pop2) = PAllelesShared(pop1, pop2) / multi(pop1, pop2)
                PAllelesShared(pop2, pop1) = PAllelesShared(pop1, pop2)

            Next
        Next
        Return PAllelesShared
    End Function

    ''' <summary>
    ''' Full individual-by-individual distance matrix, one minus PopulationGenetics.PAllelesShared
    ''' averaged over the loci where both individuals have both genes. Unlike
    ''' PAllelesShared_IndToInd, both triangles and the diagonal are computed directly rather than
    ''' mirrored.
    ''' </summary>
    Public Function D_AllelesShared(ByVal intMethod As Integer) As Double(,)
        Dim loc As Integer
        Dim nIndsSum As Integer
        For pop1 = 0 To NPops - 1
            nIndsSum += NIndsPerPop(pop1)
        Next

        Dim D(nIndsSum - 1, nIndsSum - 1) As Double

        Dim i1, i2 As Integer
        Dim multi As Integer
        Dim ID11, ID12, ID21, ID22 As Integer

        For pop = 0 To NPops - 1
            For ind = 0 To NIndsPerPop(pop) - 1

                ' i1 and i2 count individuals from 1 in population order, so i1 - 1 and i2 - 1
                ' give the same flat positions as IndIDsList.
                i1 += 1
                i2 = 0
                For pop2 = 0 To NPops - 1
                    For ind2 = 0 To NIndsPerPop(pop2) - 1

                        i2 += 1
                        multi = 0
                        For loc = 0 To NLoci - 1
                            ID11 = mGenotypes(pop, ind, loc, 0)
                            ID12 = mGenotypes(pop, ind, loc, 1)
                            ID21 = mGenotypes(pop2, ind2, loc, 0)
                            ID22 = mGenotypes(pop2, ind2, loc, 1)

                            If ID11 = -1 Then Continue For
                            If ID12 = -1 Then Continue For
                            If ID21 = -1 Then Continue For
                            If ID22 = -1 Then Continue For
                            multi += 1

                            D(i1 - 1, i2 - 1) = D(i1 - 1, i2 - 1) + (1 - PopulationGenetics.PAllelesShared(intMethod, ID11, ID12, ID21, ID22))

                        Next


                        D(i1 - 1, i2 - 1) = D(i1 - 1, i2 - 1) / multi

                    Next

                Next
            Next

        Next

        Return D
    End Function

    ''' <summary>
    ''' Total individuals, summed once from NIndsPerPop and cached; 0 triggers a new sum.
    ''' </summary>
    Public ReadOnly Property NIndsTotal As Integer
        Get
            If mNIndsTotal = 0 Then
                For pop = 0 To NPops - 1
                    mNIndsTotal += NIndsPerPop(pop)
                Next
            End If
            Return mNIndsTotal
        End Get
    End Property

    ''' <summary>
    ''' Individual IDs flattened population by population, e.g. populations of 2 and 3 individuals
    ''' give positions 0-1 for the first population and 2-4 for the second.
    ''' </summary>
    Public Function IndIDsList() As String()
        Dim i As Integer
        Dim tIndIDs(NIndsTotal - 1) As String
        For pop = 0 To NPops - 1
            For ind = 0 To NIndsPerPop(pop) - 1
                i += 1
                tIndIDs(i - 1) = Me.IndIDs(pop, ind)
            Next
        Next
        Return tIndIDs
    End Function

    ''' <summary>
    ''' Default property, so an instance indexed with (pop, ind) returns the individual's flat
    ''' position. The map is built once on first read; with populations of 2 and 3 individuals, (1,
    ''' 0) returns 2.
    ''' </summary>
    Default Public ReadOnly Property IndIndex(pop As Integer, ind As Integer) As Integer
        Get
            Dim i As Integer

            If mIndIndex Is Nothing Then

                ReDim mIndIndex(NPops - 1, MaxNIndsPerPop - 1)
                FillArray(mIndIndex, -1)
                For pop1 = 0 To NPops - 1
                    For ind1 = 0 To NIndsPerPop(pop1) - 1
                        i += 1
                        mIndIndex(pop1, ind1) = i - 1
                    Next
                Next
            End If

            Return mIndIndex(pop, ind)

        End Get
    End Property

    ''' <summary>
    ''' Flat position to index within the population, built once; with populations of 2 and 3
    ''' individuals, position 3 returns 1.
    ''' </summary>
    Public ReadOnly Property IndIndexInPop(IndToIndex As Integer) As Integer
        Get
            Dim pop1, ind1 As Integer

            If mIndIndexInPop Is Nothing Then
                Dim i As Integer = 0
                ReDim mIndIndexInPop(NIndsTotal - 1)
                For pop1 = 0 To NPops - 1
                    For ind1 = 0 To NIndsPerPop(pop1) - 1
                        i += 1
                        mIndIndexInPop(i - 1) = ind1
                    Next
                Next
            End If

            Return mIndIndexInPop(IndToIndex)

        End Get
    End Property

    ''' <summary>
    ''' Flat position to population index, built once; with populations of 2 and 3 individuals,
    ''' position 1 returns 0 and position 2 returns 1.
    ''' </summary>
    Public ReadOnly Property PopIndexOfInd(IndToIndex As Integer) As Integer
        Get
            Dim pop1, ind1 As Integer

            If mPopIndexofInd Is Nothing Then
                Dim i As Integer = 0
                ReDim mPopIndexofInd(NIndsTotal - 1)
                For pop1 = 0 To NPops - 1
                    For ind1 = 0 To NIndsPerPop(pop1) - 1
                        i += 1
                        mPopIndexofInd(i - 1) = pop1
                    Next
                Next
            End If

            Return mPopIndexofInd(IndToIndex)

        End Get
    End Property

    Public Function Ds() As Double(,)
        Dim loc As Integer
        'estimate Nei's 1972 standard genetic distance (Ds) between all pairs of populations
        'the value = 9999 if the second population has no homozygosity estimate

        Dim allele As Integer
        Dim a, b, c As Double
        Dim daa, dbb, dcc As Double
        Dim PopsHaveData As Integer

        ' Only pairs with pop2 above pop1 are computed and then mirrored; the diagonal stays 0.
        Dim NeiDs(mNPops - 1, mNPops - 1) As Double

        For pop1 = 0 To mNPops - 1
            For pop2 = (pop1 + 1) To mNPops - 1
                a = 0
                b = 0
                c = 0
                PopsHaveData = 0

                ' Loci where either population has no gene copies are skipped and are not counted
                ' in PopsHaveData, so the means below run over scored loci only.
                For loc = 0 To NLoci - 1
                    'Find out if there is data for both populations
                    If mSampleSizes(pop1, loc) * mSampleSizes(pop2, loc) = 0 Then
                        Continue For
                    End If

                    PopsHaveData += 1

                    daa = 0
                    dbb = 0
                    dcc = 0
                    'Calculate the relative homozygotes and heterozygotes 
                    For allele = 0 To NAlleles(loc) - 1
                        daa += (mAlleleFrequencies(pop1, loc, allele) ^ 2)
                        dbb += (mAlleleFrequencies(pop2, loc, allele) ^ 2)
                        dcc += (mAlleleFrequencies(pop1, loc, allele) * mAlleleFrequencies(pop2, loc, allele))
                    Next
                    'Correct the homozygotes and heterozygotes for bias
                    daa = ((daa * mSampleSizes(pop1, loc)) - 1) / (mSampleSizes(pop1, loc) - 1)
                    ' Both homozygosities are bias-corrected with n gene copies as (n * sum - 1) /
                    ' (n - 1), e.g. two alleles at 0.5 with n = 10 give (5 - 1) / 9 = 0.4444; the
                    ' cross term dcc is left uncorrected.
                    dbb = ((dbb * mSampleSizes(pop2, loc)) - 1) / (mSampleSizes(pop2, loc) - 1)

                    'Tally the homozygotes and heterozygotes over all the loci
                    a = a + daa
                    b = b + dbb
                    c = c + dcc
                Next

                'Calculate the average homozygotes and heterozygotes
                a = a / PopsHaveData
                b = b / PopsHaveData
                c = c / PopsHaveData

                ' The distance is -ln(c / sqrt(a * b)); a cross term c of 0 gives the log of 0 and
                ' so an infinite distance, which BootstrapSupportForTree treats as a reason to
                ' draw a new replicate.
                If a * b > 0 Then
                    'Calculate the genetic distance
                    NeiDs(pop1, pop2) = -System.Math.Log(c / Math.Sqrt(b * a))
                Else
                    ' When the product is not positive, a zero a sets 0 and a zero b then sets
                    ' 9999, so b decides when both are zero; if neither is exactly zero the entry
                    ' keeps its initial 0.
                    If a = 0 Then NeiDs(pop1, pop2) = 0
                    If b = 0 Then NeiDs(pop1, pop2) = 9999
                End If

                'Make the lower triangle of array = to the upper triangle
                NeiDs(pop2, pop1) = NeiDs(pop1, pop2)
            Next pop2
        Next pop1

        Return NeiDs
    End Function

    Public Function DsBottleneck(ByVal Jx As Double) As Double(,)
        Dim loc As Integer

        Dim allele As Integer
        Dim A, Ajx As Double

        Dim DBotArray(mNPops - 1, mNPops - 1) As Double

        ' The cross term A is the sum of p1 * p2 over alleles averaged over every locus, and the
        ' entry is -ln(A / Jx) with Jx supplied by the caller. Example: A = 0.3 and Jx = 0.6 give
        ' -ln(0.5) = 0.6931. Only the upper triangle is computed and then mirrored.
        For pop1 = 0 To mNPops - 1
            For pop2 = (pop1 + 1) To mNPops - 1

                A = 0

                'Go through each locus
                For loc = 0 To NLoci - 1

                    'Tally the probability from each allele
                    Ajx = 0
                    For allele = 0 To NAlleles(loc) - 1
                        Ajx = Ajx + (mAlleleFrequencies(pop1, loc, allele) * mAlleleFrequencies(pop2, loc, allele))
                    Next

                    A = A + Ajx
                Next

                'Get the average across all loci
                A = A / NLoci

                'Calculate the bottleneck D
                DBotArray(pop1, pop2) = -Math.Log(A / Jx)

                'Make the lower triangle of array = to the upper triangle
                DBotArray(pop2, pop1) = DBotArray(pop1, pop2)

            Next pop2
        Next pop1

        Return DBotArray

    End Function

    Public Function NeiJxy(ByVal blnOneMinus As Boolean) As Double(,)
        'estimates Nei's 1972 Jxy
        'input:   blnOneMinus is a flag -- if true, then
        '         convert from J to genetic distance (1-J)
        'output:  an array, storing values of Jxy from 0 to 1

        Dim Jxy(mNPops - 1, mNPops - 1) As Double
        ' multi counts the loci where both populations have gene copies; only those loci are
        ' summed, and multi is the divisor for the mean.
        Dim multi As Integer
        Dim a As Double
        Dim k, n As Integer

        For pop1 As Integer = 0 To mNPops - 1
            For pop2 As Integer = (pop1 + 1) To mNPops - 1
                multi = 0

                For loc As Integer = 0 To NLoci - 1
                    a = 0
                    k = mSampleSizes(pop1, loc)
                    n = mSampleSizes(pop2, loc)
                    If k = 0 Then Continue For
                    If n = 0 Then Continue For

                    multi += 1

                    For allele As Integer = 0 To NAlleles(loc) - 1
                        a = a + (mAlleleFrequencies(pop1, loc, allele) * mAlleleFrequencies(pop2, loc, allele))

                    Next allele

                    ' A NaN sum only raises a message naming the two populations and the locus;
                    ' the value is still added and the loop continues.
                    If Double.IsNaN(a) Then MsgBox("Pop1 = " & PopIDs(pop1) & vbNewLine & "Pop2 = " & PopIDs(pop2) & vbNewLine & "Locus: " & LocusIDs(loc))
                    Jxy(pop1, pop2) = Jxy(pop1, pop2) + a

                Next loc

                'average over the loci and make the matrix symmetrical
                Jxy(pop1, pop2) = Jxy(pop1, pop2) / multi
                Jxy(pop2, pop1) = Jxy(pop1, pop2)


                ' The conversion is applied after mirroring and repeats the mirror; the diagonal
                ' stays 0 in both modes.
                If blnOneMinus Then
                    Jxy(pop1, pop2) = 1 - Jxy(pop1, pop2)
                    Jxy(pop2, pop1) = Jxy(pop1, pop2)
                End If

            Next pop2
        Next pop1

        Return Jxy
    End Function

    ''' <summary>
    ''' For each pair (pop1, pop2), accumulates the log probability of pop1's individuals' genotypes
    ''' under pop2's allele counts, with 1/NAlleles added to each count, each individual's averaged
    ''' over its loci. Loci where the individual lacks either copy are skipped.
    ''' </summary>
    Public Function PIndFromPops() As Double(,)
        ' P(pop1, pop2) is a sum over the individuals of pop1, not a mean, so populations with
        ' more individuals give values of larger magnitude.
        Dim loc As Integer
        'estimate log(PIndFromPops), pair-wise, for each population combination
        Dim P(NPops - 1, NPops - 1) As Double ' p(Ind) in pop2 = compared to pop1
        Dim multi As Integer
        Dim allele1, allele2 As Integer
        Dim ct, cp As Integer
        Dim Np As Integer
        Dim Na As Integer
        Dim pOLDxyXX As Double
        Dim logPInd As Double


        For pop1 = 0 To NPops - 1
            For ind1 = 0 To NIndsPerPop(pop1) - 1
                For pop2 = 0 To NPops - 1
                    multi = 0
                    logPInd = 0
                    For loc = 0 To NLoci - 1
                        allele1 = Genotypes(pop1, ind1, loc, 0)
                        allele2 = Genotypes(pop1, ind1, loc, 1)
                        If allele1 = -1 Then Continue For
                        If allele2 = -1 Then Continue For
                        multi += 1
                        ct = AlleleCounts(pop2, loc, allele1)
                        cp = AlleleCounts(pop2, loc, allele2)
                        Np = SampleSizes(pop2, loc)
                        Na = NAlleles(loc)

                        ' When an individual is scored against its own population, its own genes
                        ' are removed first: a homozygote takes 2 from its allele's count, a
                        ' heterozygote 1 from each of its two counts, and 2 from the gene total,
                        ' so it is not predicted from itself.
                        If pop1 = pop2 Then
                            If allele1 = allele2 Then
                                ct = ct - 2
                            Else
                                ct = ct - 1
                                cp = cp - 1
                            End If
                            Np = Np - 2
                        End If

                        ' With k alleles, counts c and c' and N genes, a homozygote has
                        ' probability (c + 1/k + 1)(c + 1/k) / ((N + 1)(N + 2)) and a heterozygote
                        ' 2(c + 1/k)(c' + 1/k) / ((N + 1)(N + 2)). Example: k = 4, c = 3, c' = 5,
                        ' N = 20 give 2 * 3.25 * 5.25 / 462 = 0.0739 for the heterozygote and 4.25
                        ' * 3.25 / 462 = 0.0299 for a homozygote of the first allele.
                        If allele1 = allele2 Then
                            pOLDxyXX = (ct + (1 / Na) + 1) * (ct + (1 / Na)) / ((Np + 1) * (Np + 2))
                        Else
                            pOLDxyXX = (2 * (ct + (1 / Na)) * (cp + (1 / Na))) / ((Np + 1) * (Np + 2))
                        End If

                        ' These checks run only in debug builds; a release build takes the
                        ' logarithm of whatever value results.
                        Debug.Assert(pOLDxyXX > 0)
                        Debug.Assert(pOLDxyXX <= 1)
                        logPInd = logPInd + Math.Log(pOLDxyXX)


                    Next loc
                    ' Each individual's summed log probability is divided by its number of scored
                    ' loci before being added.
                    P(pop1, pop2) = P(pop1, pop2) + logPInd / multi
                Next pop2
            Next ind1
        Next pop1

        Return P
    End Function

    ''' <summary>
    ''' Fills this object with the original genotypes recoded so that no allele index is shared
    ''' between populations: at each locus, every allele with a nonzero count in a population gets
    ''' its own new index, so alleles identical across populations become distinct. Individual and
    ''' population IDs are taken from the original; allele IDs are not, so on a fresh object
    ''' AlleleIDs later builds numeric defaults.
    ''' </summary>
    Public Sub MakeMaximallyDifferentiated(ByVal OriginalData As CGenotypesInSamples)
        Dim loc As Integer
        With Me
            .mNLoci = OriginalData.NLoci
            .mNPops = OriginalData.NPops
            .mNIndsPerPop = OriginalData.NIndsPerPop
            ' The field is read directly from the original and may be 0; MaxNIndsPerPop then
            ' recomputes it from mNIndsPerPop when the ReDim below reads it.
            .mMaxNIndsPerPop = OriginalData.mMaxNIndsPerPop
            .mPopIDs = OriginalData.PopIDs
            .mIndIDs = OriginalData.IndIDs
        End With

        ReDim mGenotypes(NPops - 1, MaxNIndsPerPop - 1, NLoci - 1, 1)


        Dim newalleleID As Integer


        'give every allele in every population its own index at each locus
        ReDim mNAlleles(NLoci - 1)
        ' Maps (population, locus, old allele) to the new index. Example: populations 0 and 1 both
        ' carrying old allele 0, with population 1 also carrying old allele 2, give new indexes 0,
        ' 1 and 2, so NAlleles for the locus becomes 3.
        Dim newalleleIDs(NPops - 1, NLoci - 1, OriginalData.MaxNAlleles - 1) As Object
        For loc = 0 To NLoci - 1
            newalleleID = 0

            'Go through and find out the list of alleles
            For pop = 0 To NPops - 1

                For allele = 0 To OriginalData.NAlleles(loc) - 1

                    ' When the original counts were built from its genotypes, every non-missing
                    ' gene has a nonzero count in its own population, so each genotype recoded
                    ' below finds an entry here.
                    If OriginalData.AlleleCounts(pop, loc, allele) > 0 Then
                        mNAlleles(loc) += 1
                        newalleleID += 1
                        newalleleIDs(pop, loc, allele) = newalleleID - 1
                    End If

                Next

            Next

            If mNAlleles(loc) > mMaxNAlleles Then mMaxNAlleles = mNAlleles(loc)
        Next

        'For the population extract, put data from original data set
        For pop = 0 To NPops - 1
            For loc = 0 To NLoci - 1
                For ind1 = 0 To NIndsPerPop(pop) - 1

                    Dim allele0 As Integer = OriginalData.Genotypes(pop, ind1, loc, 0)
                    Dim allele1 As Integer = OriginalData.Genotypes(pop, ind1, loc, 1)

                    ' Missing genes stay -1; other genes are looked up by population, so the same
                    ' old allele gets a different index in each population.
                    If allele0 = -1 Then
                        mGenotypes(pop, ind1, loc, 0) = -1
                    Else : mGenotypes(pop, ind1, loc, 0) = CInt(newalleleIDs(pop, loc, allele0))
                    End If

                    If allele1 = -1 Then
                        mGenotypes(pop, ind1, loc, 1) = -1
                    Else : mGenotypes(pop, ind1, loc, 1) = CInt(newalleleIDs(pop, loc, allele1))
                    End If

                Next
            Next
        Next

        'check results
        ClearDesktopLog()
        WriteToDesktopLog(Me.AlleleIndexesToString)

        'this sub automatically calculates the counts, frequencies and samplesizes
        Call Me.CalculateCountsFrequenciesSampleSizes()

    End Sub

    Public Function ThetaWC() As Double
        'Weir & Cockerham's (1984) theta over all populations and loci

        Dim allele1 As Integer
        Dim allele2 As Integer
        Dim a As Double
        Dim b As Double
        Dim c As Double

        Dim nc As Double
        Dim nbar As Double
        Dim pbar As Double
        Dim s2 As Double
        Dim hbar As Double
        Dim hetCount As Double
        Dim sumNSquared As Double
        Dim rPops As Integer
        Dim allele As Integer
        Dim pop As Integer
        Dim ind As Integer
        Dim loc As Integer

        Dim sigma1sum As Double
        Dim sigma3sum As Double

        ' rPops is r, the number of samples in the variance components below.
        rPops = mNPops
        For loc = 0 To mNLoci - 1
            For allele = 0 To mNAlleles(loc) - 1

                'skip this allele if a population has no data at the locus
                For pop = 0 To mNPops - 1
                    ' Only complete genotypes weigh in below, as in ThetaWCPairwise.
                    If NGenotypesPopLocus(pop, loc) = 0 Then GoTo NextAllele
                Next

                ' The GoTo NextAllele above leaves the allele out of both sums; since its test
                ' depends only on the locus, a locus where any population lacks complete genotypes
                ' is left out entirely.
                a = 0
                b = 0
                c = 0

                'Find the mean sample size
                nbar = 0
                For pop = 0 To mNPops - 1
                    nbar = nbar + NGenotypesPopLocus(pop, loc)
                Next
                nbar = nbar / rPops

                'Find nc
                nc = 0
                sumNSquared = 0
                For pop = 0 To mNPops - 1
                    sumNSquared = sumNSquared + NGenotypesPopLocus(pop, loc) ^ 2
                Next
                ' nc = (r * nbar - sum of n squared / (r * nbar)) / (r - 1). Example: two
                ' populations with n = 10 and 20 give nbar = 15 and nc = (30 - 500 / 30) / 1 =
                ' 13.33; equal sizes give nc = nbar.
                nc = (rPops * nbar - sumNSquared / (rPops * nbar)) / (rPops - 1)

                'Find the mean allele frequency
                pbar = 0
                For pop = 0 To mNPops - 1
                    pbar = pbar + NGenotypesPopLocus(pop, loc) * mAlleleFrequencies(pop, loc, allele)
                Next pop
                ' pbar weighs each population's frequency by its n; example: frequencies 0.2 and
                ' 0.5 with n = 10 and 20 give (2 + 10) / 30 = 0.4.
                pbar = pbar / (rPops * nbar)

                'Find the sample variance of allele frequencies
                s2 = 0
                For pop = 0 To mNPops - 1
                    s2 = s2 + NGenotypesPopLocus(pop, loc) * (mAlleleFrequencies(pop, loc, allele) - pbar) ^ 2
                Next pop
                ' s2 is the n-weighted squared deviation divided by (r - 1) * nbar; with the
                ' numbers above, (10 * 0.04 + 20 * 0.01) / 15 = 0.04.
                s2 = s2 / ((rPops - 1) * nbar)

                'Find the mean proportion of heterozygotes carrying the allele
                hbar = 0
                For pop = 0 To mNPops - 1
                    hetCount = 0
                    For ind = 0 To mNIndsPerPop(pop) - 1
                        allele1 = mGenotypes(pop, ind, loc, 0)
                        allele2 = mGenotypes(pop, ind, loc, 1)
                        ' A heterozygote has two different non-missing alleles, so at most one of
                        ' the two tests below can match and each individual adds at most 1;
                        ' hetCount then becomes the proportion of complete genotypes heterozygous
                        ' for this allele.
                        If (allele1 <> allele2) Then
                            If (allele1 <> -1) Then
                                If (allele2 <> -1) Then
                                    If (allele1 = allele) Then
                                        hetCount += 1
                                    End If
                                    If (allele2 = allele) Then
                                        hetCount += 1
                                    End If
                                End If
                            End If
                        End If
                    Next
                    ' mNGenotypesPopLocus is read as a field here; the NGenotypesPopLocus reads
                    ' earlier in this iteration have already built it, and the skip test
                    ' guarantees a nonzero divisor.
                    hetCount = hetCount / mNGenotypesPopLocus(pop, loc)
                    hbar = hbar + mNGenotypesPopLocus(pop, loc) * hetCount
                Next
                hbar = hbar / (rPops * nbar)

                'Estimate the variance components
                a = nbar / nc * (s2 - 1 / (nbar - 1) * (pbar * (1 - pbar) - s2 * ((rPops - 1) / rPops) - 0.25 * hbar))
                ' Error 9999 below stops the whole estimate when a component is not finite, for
                ' example when nbar is 1 so that nbar - 1 is 0, or when there is a single
                ' population so that r - 1 is 0.
                b = nbar / (nbar - 1) * (pbar * (1 - pbar) - (rPops - 1) * s2 / rPops - (2 * nbar - 1) * hbar / (4 * nbar))
                c = 0.5 * hbar


                'Weir & Cockerham's F statistics
                If Double.IsNaN(a) Then Err.Raise(9999)
                If Double.IsNaN(b) Then Err.Raise(9999)
                If Double.IsNaN(c) Then Err.Raise(9999)
                'make sure infinity is not caused
                If Double.IsInfinity(a) Then Err.Raise(9999)
                If Double.IsInfinity(b) Then Err.Raise(9999)
                If Double.IsInfinity(c) Then Err.Raise(9999)

                'Sum the variance components over alleles and loci
                sigma1sum = sigma1sum + a
                sigma3sum = sigma3sum + (a + b + c)
NextAllele:
            Next allele
        Next loc

        'The global value of theta
        If sigma3sum <> 0 Then ThetaWC = sigma1sum / sigma3sum
        ' theta is the sum of a over the sum of a + b + c across all used alleles and loci, and 0
        ' when that denominator is 0, for example when every locus was skipped.
        If sigma3sum = 0 Then ThetaWC = 0
        Return ThetaWC


    End Function

    ''' <summary>
    ''' Lists each locus with its allele count in parentheses and its allele IDs padded to the
    ''' longest allele ID plus 2; the last ID ends the line without padding, and loci are separated
    ''' by a blank line.
    ''' </summary>
    Public Function AlleleListToString() As String
        Dim i As Integer
        Dim all As Integer

        Dim comp As String

        comp = "Locus".PadRight(Me.LocusIDsMaxLength) + vbTab + "Na".PadRight(Me.MaxL_AlleleIDs) + vbTab + "Alleles" + vbNewLine
        comp = comp & vbNewLine
        For i = 0 To Me.mNLoci - 1
            comp = comp & Me.mLocusIDs(i).PadRight(Me.LocusIDsMaxLength) + vbTab + "(" + CStr(Me.mNAlleles(i)) + ")" + vbTab
            For all = 0 To Me.mNAlleles(i) - 1
                If all < Me.mNAlleles(i) - 1 Then comp = comp & Me.mAlleleIDs(i, all).PadRight(Me.MaxL_AlleleIDs + 2)
                If all = Me.mNAlleles(i) - 1 Then comp = comp & Me.mAlleleIDs(i, all) & vbNewLine
            Next
            If i < Me.mNLoci - 1 Then comp = comp & vbNewLine
        Next

        Return comp

    End Function

    ''' <summary>
    ''' One line per locus with its allele count; each line ends with a tab, and lines are separated
    ''' by a single newline with none after the last.
    ''' </summary>
    Public Function NAllelesToString() As String
        'return a string that lists the number of alleles at each locus
        Dim i As Integer
        Dim comp As String

        comp = "Locus".PadRight(Me.LocusIDsMaxLength) + vbTab + "Nalleles".PadRight(Me.MaxL_AlleleIDs) + vbNewLine
        comp = comp & vbNewLine
        For i = 0 To Me.mNLoci - 1
            comp = comp & Me.mLocusIDs(i).PadRight(Me.LocusIDsMaxLength) + vbTab + CStr(Me.mNAlleles(i)) + vbTab

            If i < Me.mNLoci - 1 Then
                comp = comp & vbNewLine
            End If

        Next

        Return comp

    End Function

    ''' <summary>
    ''' The per-locus numbers count individuals with at least one gene present, while the N column
    ''' is the full number of individuals; this differs from mSampleSizes (gene copies) and
    ''' NGenotypesPopLocus (both copies present).
    ''' </summary>
    Public Function SampleSizesToString() As String
        'returns a string with sample sizes for genotypes at each locus
        Dim loc, pop, temp As Integer
        Dim comp As String
        comp = "Number of genotypes at each locus" + vbNewLine
        comp = comp & vbNewLine
        comp = comp & Space(Me.PopIDsMaxLength) + vbTab
        comp = comp & "N".PadRight(Me.LocusIDsMaxLength) + vbTab
        For loc = 0 To Me.NLoci - 1
            comp = comp + Me.LocusIDs(loc).PadRight(Me.LocusIDsMaxLength)
            If loc < Me.NLoci - 1 Then comp = comp + vbTab
        Next
        comp = comp + vbNewLine

        For pop = 0 To Me.NPops - 1
            Dim row As String = Me.PopIDs(pop).PadRight(Me.PopIDsMaxLength) + vbTab
            row = row + CStr(Me.mNIndsPerPop(pop)).PadRight(Me.LocusIDsMaxLength) + vbTab
            For loc = 0 To Me.NLoci - 1
                temp = 0
                For ind = 0 To Me.mNIndsPerPop(pop) - 1
                    ' Example: of 10 individuals, 2 missing both genes and 1 missing one give 8
                    ' here, while MissingDataCountsToString reports 3 for the same cell.
                    If Me.mGenotypes(pop, ind, loc, 0) > -1 Or Me.mGenotypes(pop, ind, loc, 1) > -1 Then
                        temp = temp + 1
                    End If
                Next
                row = row + CStr(temp).PadRight(Me.LocusIDsMaxLength)
                If loc < Me.NLoci - 1 Then row = row + vbTab

            Next
            If pop < Me.NPops - 1 Then row = row + vbNewLine
            comp = comp + row
        Next

        Return comp
    End Function


    ''' <summary>
    ''' Counts, per population and locus, the individuals missing at least one gene; a zero count
    ''' prints as "-" so the cells with gaps stand out.
    ''' </summary>
    Public Function MissingDataCountsToString() As String
        Dim loc As Integer
        'returns a string with the number of individuals with missing data in each population at each locus
        Dim allLoci As String
        Dim allPop As String
        Dim missingCount As Integer

        allLoci = Space(Me.PopIDsMaxLength) + vbTab
        For loc = 0 To Me.NLoci - 1
            allLoci = allLoci & Me.LocusIDs(loc).PadRight(Me.LocusIDsMaxLength)
            If loc < Me.NLoci - 1 Then allLoci = allLoci & vbTab
        Next
        allLoci = allLoci & vbNewLine

        For pop = 0 To Me.NPops - 1
            allPop = Me.PopIDs(pop).PadRight(Me.PopIDsMaxLength) + vbTab
            For loc = 0 To Me.NLoci - 1
                'count the number of missing data for this pop at this locus
                missingCount = 0
                For ind = 0 To Me.mNIndsPerPop(pop) - 1
                    If Me.mGenotypes(pop, ind, loc, 0) = -1 Or Me.mGenotypes(pop, ind, loc, 1) = -1 Then
                        missingCount = missingCount + 1
                    End If
                Next
                If missingCount = 0 Then allPop = allPop + "-".PadRight(Me.LocusIDsMaxLength)
                If missingCount > 0 Then allPop = allPop + CStr(missingCount).PadRight(Me.LocusIDsMaxLength)
                If loc < Me.NLoci - 1 Then allPop = allPop + vbTab
            Next
            If pop < Me.NPops - 1 Then allPop = allPop + vbNewLine
            allLoci += allPop
        Next

        Return allLoci

    End Function

    ''' <summary>
    ''' Builds NBootstraps resampled data sets with BootstrapOverLoci, each in a new instance, and
    ''' stores the pairwise and overall theta of each. Sorting the values and reading fixed ranks
    ''' gives percentile bounds returned through the ByRef arguments; only the pairs with pop1 &lt;
    ''' pop2 are filled in thetamin and thetamax.
    ''' </summary>
    Public Sub ThetaBootstrapCIs(ByRef thetaglobalmin As Double, ByRef thetaglobalmax As Double, _
                                ByRef thetamin(,) As Double, ByRef thetamax(,) As Double, _
                                ByVal NBootstraps As Integer)

        Dim pops As Integer = Me.NPops
        Dim theta(pops - 1, pops - 1, NBootstraps - 1) As Double
        Dim thetaglobal(NBootstraps - 1) As Double

        ReDim thetamin(pops - 1, pops - 1)
        ReDim thetamax(pops - 1, pops - 1)


        For bootstrap = 0 To NBootstraps - 1

            'create a bootstrap data set consistent with realdata
            Dim BootstrappedData As New CGenotypesInSamples
            ' The replicate copies this object's populations and individuals but draws its loci
            ' with replacement, so its theta values vary from one replicate to the next.
            BootstrappedData.BootstrapOverLoci(Me)

            'find the pair-wise thetas and overall theta
            Dim tempTHETA(,) As Double = BootstrappedData.ThetaWCPairwise
            thetaglobal(bootstrap) = BootstrappedData.ThetaWC

            'store the pair-wise thetas in an 3-dimential array
            For pop1 = 0 To pops - 1
                For pop2 = pop1 + 1 To pops - 1
                    theta(pop1, pop2, bootstrap) = tempTHETA(pop1, pop2)
                Next
            Next

        Next

        'save the global thetas in a vector, then find the 2.5 and 97.5% values
        Array.Sort(thetaglobal)
        ' The ranks use CInt, which rounds halves to even: 1000 replicates give indexes 24 and
        ' 974, 100 give 2 and 96, and 10 give -1 (raised to 0) and 9.
        Dim min As Integer = CInt(NBootstraps * 0.025 - 1) 'subtract one since the first element is 0
        If min < 0 Then min = 0
        thetaglobalmin = thetaglobal(min)
        thetaglobalmax = thetaglobal(CInt(NBootstraps * 0.975 - 1))

        For pop1 = 0 To pops - 1
            For pop2 = pop1 + 1 To pops - 1

                'sort the pair-wise thetas for the population combination
                Dim tempExtract(NBootstraps - 1) As Double
                For bootstrap = 0 To NBootstraps - 1
                    tempExtract(bootstrap) = theta(pop1, pop2, bootstrap)
                Next

                Array.Sort(tempExtract)

                'with the theta values sorted, calculate the confidence intervals
                thetamin(pop1, pop2) = tempExtract(min)
                ' The lower bound reuses the global rank min, so the same percentile positions
                ' apply to every pair.
                thetamax(pop1, pop2) = tempExtract(CInt(NBootstraps * 0.975 - 1))
            Next
        Next


    End Sub

    ''' <summary>
    ''' Prints the pairwise theta matrix with both triangles, then the overall ThetaWC value. Column
    ''' headers are the first six characters of each population ID, matching the six-character width
    ''' of a value such as "0.1234" and of the blank diagonal.
    ''' </summary>
    Public Function ThetaWCPairwiseToString() As String
        'Takes values from the ThetaWCPairwise and places it in a string

        Dim comp As System.Text.StringBuilder
        Dim i, j As Integer
        Dim theta(,) As Double

        Dim overallTheta As Double = ThetaWC()
        theta = ThetaWCPairwise()
        comp = New System.Text.StringBuilder
        comp.Append(Space(PopIDsMaxLength) + vbTab)

        For j = 0 To mNPops - 1
            'Create the table
            comp.Append(Left(PopIDs(j), 6))
            If j < Me.mNPops - 1 Then
                comp.Append(vbTab)
            End If
        Next j

        comp.Append(vbNewLine)
        For i = 0 To mNPops - 1
            comp.Append(Me.PopIDs(i).PadRight(Me.PopIDsMaxLength) + vbTab)

            For j = 0 To NPops - 1

                If i = j Then comp.Append("      ")
                If i <> j Then comp.Append(Format(theta(i, j), "0.0000"))
                If j < Me.NPops - 1 Then comp.Append(vbTab)
            Next

            If i < Me.mNPops - 1 Then comp.Append(vbNewLine)
        Next i

        comp.Append(vbNewLine)
        comp.Append(vbNewLine)
        comp.Append("Overall theta = " + Format(overallTheta, "0.0000"))

        Return comp.ToString
    End Function

    ''' <summary>
    ''' Formats a population distance matrix. With blnLowerLeft False it prints a header of
    ''' six-character population names and every cell; with True it omits the header, leaving an
    ''' empty first line, and prints only cells below the diagonal, so the first row holds only its
    ''' label.
    ''' </summary>
    Public Function GeneticDistanceMatrixToString(ByVal D(,) As Double, Optional ByVal blnLowerLeft As Boolean = False) As String

        'Takes values from the GeneticDistances_Pairwise and places in a string

        Dim comp As New System.Text.StringBuilder
        Dim i, j, max As Integer

        If blnLowerLeft = False Then
            comp.Append(Space(PopIDsMaxLength) + vbTab)
            For j = 0 To mNPops - 1
                comp.Append(Left(PopIDs(j), 6))
                If j < Me.mNPops - 1 Then
                    comp.Append(vbTab)
                End If
            Next j
        End If
        comp.AppendLine()

        For i = 0 To mNPops - 1
            comp.Append(Me.PopIDs(i).PadRight(Me.PopIDsMaxLength) + vbTab)
            If blnLowerLeft Then max = i - 1 Else max = NPops - 1
            For j = 0 To max
                If i = j Then comp.Append("      ")
                If i <> j Then comp.Append(Format(D(i, j), "0.0000"))
                If j < max Then comp.Append(vbTab)
            Next

            If i < Me.mNPops - 1 Then comp.AppendLine()
        Next

        Return comp.ToString
    End Function

    ''' <summary>
    ''' Matrix of Ds to six decimals; the diagonal prints "0" plus seven spaces so it is as wide as
    ''' a value such as "0.123456".
    ''' </summary>
    Public Function DsToString() As String

        'Takes values from the 'Ds' function and places them in a string

        Dim LeftTab As Integer = Me.PopIDsMaxLength
        Dim NeiDs(,) As Double = Me.Ds
        Dim comp As New System.Text.StringBuilder
        Dim i, j As Integer

        comp.Append(Space(LeftTab) + vbTab)
        For j = 0 To mNPops - 1
            comp.Append(PopIDs(j).PadRight(LeftTab))
            If j < Me.mNPops - 1 Then comp.Append(vbTab)
        Next
        comp.AppendLine()

        For i = 0 To mNPops - 1
            comp.Append(PopIDs(i).PadRight(LeftTab) + vbTab)
            For j = 0 To NPops - 1
                If i = j Then comp.Append("0" + Space(7))
                If i <> j Then comp.Append(Format(NeiDs(i, j), "0.000000"))
                If j < Me.NPops - 1 Then comp.Append(vbTab)
            Next
            If i < Me.mNPops - 1 Then comp.AppendLine()
        Next
        comp.AppendLine()
        comp.AppendLine()

        Return comp.ToString
    End Function

    ''' <summary>
    ''' Formats PAllelesShared_PopToPop with the population IDs as labels.
    ''' </summary>
    Public Function PASToString(ByVal intMethod As Integer) As String
        Dim PAS(,) As Double = PAllelesShared_PopToPop(intMethod)

        Return MatrixToString(PAS, PopIDs, 4)
    End Function


    Public Function ThetaWCPairwise() As Double(,)
        'Calculates the pair-wise Theta (Fst) statistic according to Weir & Cockerham 1984

        Dim a As Double
        Dim allele1, allele2 As Integer
        Dim b As Double
        Dim c As Double
        Dim sigma3sum As Double
        Dim hetCount1 As Double
        Dim hetCount2 As Double
        Dim hbar As Double
        Dim ind As Integer
        Dim loc As Integer
        Dim n1, n2 As Integer
        Dim nbar As Double
        Dim nc As Double
        Dim sigma1sum As Double
        Dim p1, p2, pbar As Double
        Dim pop1, pop2 As Integer
        Dim allele As Integer

        Dim q As Integer = 2
        Dim s2, sumNSquared As Double
        Dim ThetaPairs(,) As Double
        Dim multi As Integer

        ReDim ThetaPairs(mNPops - 1, mNPops - 1)

        'calculate the allele counts, frequencies, and sample sizes
        If Me.mAlleleFrequencies Is Nothing Then
            ' Counts are computed only when the frequencies are absent; existing frequencies are
            ' used as they stand.
            Call Me.CalculateCountsFrequenciesSampleSizes()
        End If

        'move through each population
        For pop1 = 0 To Me.mNPops - 1

            'compare with all pops higher in the list
            For pop2 = pop1 + 1 To Me.mNPops - 1

                'numerator
                sigma1sum = 0
                'divisor
                sigma3sum = 0
                'keep track of the number of loci tested
                multi = 0

                'move through each locus
                For loc = 0 To Me.mNLoci - 1

                    ' n1 and n2 are complete-genotype counts from NGenotypesPopLocus; a locus
                    ' lacking them in either population is skipped.
                    n1 = NGenotypesPopLocus(pop1, loc)
                    n2 = NGenotypesPopLocus(pop2, loc)

                    'jump to the next locus if we don't have data
                    If n1 = 0 Then Continue For
                    If n2 = 0 Then Continue For

                    nbar = (n1 + n2) / 2

                    'the variance components cannot be estimated with one genotype per population
                    If nbar = 1 Then Continue For

                    ' With both n at least 1, nbar = 1 only when both are 1, which the skip above
                    ' excludes. nc = 2 * nbar - (n1^2 + n2^2) / (2 * nbar); example: n1 = 10 and
                    ' n2 = 20 give nbar = 15 and nc = 13.33.
                    sumNSquared = n1 ^ 2 + n2 ^ 2
                    nc = 2 * nbar - sumNSquared / (2 * nbar)
                    multi = multi + 1

                    For allele = 0 To Me.mNAlleles(loc) - 1

                        s2 = 0

                        'the allele frequencies
                        p1 = mAlleleFrequencies(pop1, loc, allele)
                        p2 = mAlleleFrequencies(pop2, loc, allele)

                        'the mean allele frequency
                        pbar = n1 * p1 + n2 * p2
                        ' pbar is the n-weighted mean frequency and s2 the n-weighted squared
                        ' deviation divided by nbar, the two-sample case of the general estimate
                        ' with r - 1 = 1.
                        pbar = pbar / (2 * nbar)

                        'the sample variance of allele frequencies
                        s2 = n1 * (p1 - pbar) ^ 2 + n2 * (p2 - pbar) ^ 2
                        s2 = s2 / nbar

                        'the proportion of heterozygotes carrying the allele in each population
                        hetCount1 = 0
                        For ind = 0 To mNIndsPerPop(pop1) - 1
                            allele1 = mGenotypes(pop1, ind, loc, 0)
                            allele2 = mGenotypes(pop1, ind, loc, 1)
                            If allele1 <> -1 Then
                                If allele2 <> -1 Then
                                    If allele1 <> allele2 Then
                                        If allele1 = allele Then hetCount1 += 1
                                        If allele2 = allele Then hetCount1 += 1
                                    End If
                                End If
                            End If
                        Next
                        ' hetCount1 and hetCount2 are the proportions of complete genotypes
                        ' heterozygous for the allele in each population; hbar combines them
                        ' weighted by n.
                        hetCount1 = hetCount1 / n1

                        hetCount2 = 0
                        For ind = 0 To mNIndsPerPop(pop2) - 1
                            allele1 = mGenotypes(pop2, ind, loc, 0)
                            allele2 = mGenotypes(pop2, ind, loc, 1)
                            If allele1 <> -1 Then
                                If allele2 <> -1 Then
                                    If allele1 <> allele2 Then
                                        If allele1 = allele Then hetCount2 += 1
                                        If allele2 = allele Then hetCount2 += 1
                                    End If
                                End If
                            End If
                        Next
                        hetCount2 = hetCount2 / n2

                        hbar = (n1 * hetCount1 + n2 * hetCount2) / (2 * nbar)

                        'Estimate the variance components
                        a = nbar / nc * (s2 - 1 / (nbar - 1) * (pbar * (1 - pbar) - s2 * (q - 1) / q - 0.25 * hbar))
                        ' q is the number of samples, fixed at 2 for a pair; these are the a, b
                        ' and c components of the general estimate with r = q.
                        b = nbar / (nbar - 1) * (pbar * (1 - pbar) - (q - 1) * s2 / q - (2 * nbar - 1) * hbar / (4 * nbar))
                        c = 0.5 * hbar

                        ' A NaN component raises a message listing the values involved, but the
                        ' NaN is still added and the loop continues.
                        If Double.IsNaN(a) Then
                            MsgBox("a NAN" & vbNewLine & "a = " & CStr(a) & _
                                   vbNewLine & "allele = " & mAlleleIDs(loc, allele) & _
                                   vbNewLine & "Locus: " & CStr(loc) & _
                                   vbNewLine & "nc = " & CStr(nc) & _
                                   vbNewLine & "nbar = " & CStr(nbar) & _
                                   vbNewLine & "pbar = " & CStr(pbar) & _
                                   vbNewLine & "s2 = " & CStr(s2))
                        End If

                        sigma1sum = sigma1sum + a
                        sigma3sum = sigma3sum + (a + b + c)
                    Next allele
                Next loc

                ThetaPairs(pop1, pop2) = sigma1sum / sigma3sum
                ' Negative estimates are reported as 0; the diagonal stays 0 and the value is
                ' mirrored so the matrix is symmetric.
                If ThetaPairs(pop1, pop2) < 0 Then ThetaPairs(pop1, pop2) = 0
                ThetaPairs(pop2, pop1) = ThetaPairs(pop1, pop2)
            Next pop2
        Next pop1

        Return ThetaPairs
    End Function

    ''' <summary>
    ''' Pairwise theta under random union of gametes, built from gene frequencies and
    ''' complete-genotype counts without heterozygote counts; negative results are reported as 0 and
    ''' the matrix is mirrored.
    ''' </summary>
    Public Function ThetaWCPairwise_RandomUnion() As Double(,)
        'Weir & Cockerham's Fst, based on random union of gametes

        Dim pop1, pop2, loc, allele As Integer
        Dim n1, n2 As Integer
        Dim p1, p2 As Double
        Dim nbar, cv2, pbar, s2 As Double
        Dim numerator, denominator As Double
        Dim Ru(mNPops - 1, mNPops - 1) As Double

        For pop1 = 0 To Me.mNPops - 1
            For pop2 = pop1 + 1 To Me.mNPops - 1

                numerator = 0
                denominator = 0

                For loc = 0 To mNLoci - 1
                    For allele = 0 To mNAlleles(loc) - 1

                        s2 = 0
                        n1 = NGenotypesPopLocus(pop1, loc)
                        n2 = NGenotypesPopLocus(pop2, loc)
                        p1 = mAlleleFrequencies(pop1, loc, allele)
                        p2 = mAlleleFrequencies(pop2, loc, allele)

                        nbar = (n1 + n2) / 2

                        'squared coefficient of variation of the sample sizes
                        cv2 = ((n1 - nbar) ^ 2 + (n2 - nbar) ^ 2) / 2
                        ' cv2 is the squared coefficient of variation of n1 and n2: their standard
                        ' deviation over nbar, squared. Example: n = 10 and 20 give nbar = 15,
                        ' standard deviation 5, and cv2 = (5 / 15)^2 = 0.1111.
                        cv2 = Math.Sqrt(cv2)
                        cv2 = cv2 / nbar
                        cv2 = cv2 ^ 2

                        'the mean allele frequency
                        pbar = n1 * p1 + n2 * p2
                        pbar = pbar / (2 * nbar)

                        'the sample variance of allele frequencies
                        s2 = n1 * (p1 - pbar) ^ 2 + n2 * (p2 - pbar) ^ 2
                        s2 = s2 / nbar

                        ' The numerator and denominator are summed over all alleles and loci
                        ' before the single division, so alleles weigh by their variance
                        ' components rather than equally.
                        numerator = numerator + (s2 - 1 / (2 * nbar - 1) * (pbar * (1 - pbar) - 0.5 * s2))
                        denominator = denominator + ((1 - 2 * nbar * cv2 / ((2 * nbar - 1) * 2)) * pbar * (1 - pbar) + s2 / 2 * (1 + 2 * nbar * cv2 / ((2 * nbar - 1) * 2)))

                    Next allele
                Next loc

                Ru(pop1, pop2) = numerator / denominator
                If Ru(pop1, pop2) < 0 Then Ru(pop1, pop2) = 0
                Ru(pop2, pop1) = Ru(pop1, pop2)

            Next pop2
        Next pop1

        Return Ru

    End Function

    ''' <summary>
    ''' Fills this object with NLoci loci drawn with replacement from RealData, keeping its
    ''' populations and individuals; each drawn locus brings its locus ID, allele count and both
    ''' genes of every individual, so one locus can appear several times and another not at all.
    ''' Allele IDs are not taken, so on a fresh object AlleleIDs later builds numeric defaults.
    ''' </summary>
    Public Function BootstrapOverLoci(ByVal RealData As CGenotypesInSamples) As CGenotypesInSamples
        'fills this object with a data set made by resampling the loci of RealData with replacement

        With Me
            .mID = RealData.ID
            .mNLoci = RealData.NLoci
            .mNPops = RealData.NPops
            .mPopIDs = RealData.PopIDs
            .mIndIDs = RealData.IndIDs
            .mMaxNIndsPerPop = RealData.MaxNIndsPerPop
            .mNIndsPerPop = RealData.NIndsPerPop
        End With

        ReDim mLocusIDs(mNLoci - 1)
        ReDim mNAlleles(NLoci - 1)
        ReDim mGenotypes(mNPops - 1, mMaxNIndsPerPop - 1, mNLoci - 1, 1)

        Dim newlocusindex As Integer
        For loc1 = 0 To NLoci - 1
            ' The source locus for position loc1 comes from RandomNumbers.RandomInteger over 0 to
            ' NLoci - 1.
            newlocusindex = RandomNumbers.RandomInteger(0, NLoci - 1)
            mLocusIDs(loc1) = RealData.LocusIDs(newlocusindex)
            Me.NAlleles(loc1) = RealData.NAlleles(newlocusindex)
            If Me.NAlleles(loc1) > mMaxNAlleles Then
                mMaxNAlleles = Me.NAlleles(loc1)
            End If

            'reassign for new locus
            For pop1 = 0 To NPops - 1
                For ind1 = 0 To NIndsPerPop(pop1) - 1
                    ' Genotypes returns mGenotypes itself, so assigning through it writes into
                    ' this object's array.
                    Genotypes(pop1, ind1, loc1, 0) = RealData.Genotypes(pop1, ind1, newlocusindex, 0)
                    Genotypes(pop1, ind1, loc1, 1) = RealData.Genotypes(pop1, ind1, newlocusindex, 1)
                Next
            Next
        Next

        'this sub automatically calculates the counts, frequencies and samplesizes
        Call Me.CalculateCountsFrequenciesSampleSizes()

    End Function

    ''' <summary>
    ''' Fills this object with NGenesToSample / 2 new individuals per population, each gene drawn
    ''' independently from a random individual and a random copy of the same population in Data.
    ''' Draws are made separately for each locus, so one new individual's genes at different loci
    ''' come from different source individuals, and a drawn gene may be -1.
    ''' </summary>
    Public Function SubSampleGenes(ByVal Data As CGenotypesInSamples, ByVal NGenesToSample As Integer) As CGenotypesInSamples
        'fills this object with genes sampled at random from Data
        With Me
            .mID = Data.ID
            .mNLoci = Data.NLoci
            .mNPops = Data.NPops
            .mLocusIDs = Data.LocusIDs
        End With

        ReDim mPopIDs(NPops - 1)
        For pop1 = 0 To NPops - 1
            mPopIDs(pop1) = Data.PopIDs(pop1)
        Next

        ReDim mIndIDs(NPops - 1, Data.MaxNIndsPerPop - 1)
        For pop1 = 0 To NPops - 1
            For ind1 = 0 To Data.NIndsPerPop(pop1) - 1
                mIndIDs(pop1, ind1) = Data.IndIDs(pop1, ind1)
            Next
        Next

        ReDim mNAlleles(NLoci - 1)
        For loc1 = 0 To NLoci - 1
            mNAlleles(loc1) = Data.NAlleles(loc1)
        Next

        ReDim mAlleleIDs(Data.NLoci - 1, Data.MaxNAlleles - 1)
        For loc1 = 0 To Data.NLoci - 1
            For allele1 = 0 To Data.NAlleles(loc1) - 1
                mAlleleIDs(loc1, allele1) = Data.AlleleIDs(loc1, allele1)
            Next
        Next

        With Me
            .mID = Data.ID
            .mNLoci = Data.NLoci
            .mLocusIDs = Data.LocusIDs
            .mNPops = Data.NPops
            .mPopIDs = Data.PopIDs
            .mIndIDs = Data.IndIDs
        End With

        ReDim mNIndsPerPop(NPops - 1)
        For pop1 = 0 To NPops - 1
            ' CInt rounds halves to even, so 7 genes give 4 individuals and 5 genes give 2.
            mNIndsPerPop(pop1) = CInt(NGenesToSample / 2)
        Next

        ReDim mGenotypes(mNPops - 1, CInt(NGenesToSample / 2) - 1, mNLoci - 1, 1)

        Dim subsampleind1, subsampleind2 As Integer
        For loc1 = 0 To NLoci - 1
            For pop1 = 0 To NPops - 1
                For ind1 = 0 To mNIndsPerPop(pop1) - 1
                    subsampleind1 = RandomNumbers.RandomInteger(0, Data.NIndsPerPop(pop1) - 1)
                    subsampleind2 = RandomNumbers.RandomInteger(0, Data.NIndsPerPop(pop1) - 1)

                    ' RandomNumbers.Random01 supplies the copy index of the source gene.
                    mGenotypes(pop1, ind1, loc1, 0) = Data.Genotypes(pop1, subsampleind1, loc1, RandomNumbers.Random01)
                    mGenotypes(pop1, ind1, loc1, 1) = Data.Genotypes(pop1, subsampleind2, loc1, RandomNumbers.Random01)
                Next
            Next
        Next
        ' Some alleles may not be drawn at all, so indexes are compacted before the counts are
        ' rebuilt.
        Call Me.RemoveAllelesWithZeroCount()

        'calculate the allele counts samplesizes and frequencies
        CalculateCountsFrequenciesSampleSizes()

    End Function

    Public Sub RemoveAllelesWithZeroCount()
        Dim loc As Integer
        'This sub goes through each locus and removes any allele that has a count of zero
        'It also reassigns the allele indexes, so that the first allele has an index of 0, etc.

        Dim locus, allele, pop, ind, NAllelesAfterRemovingMissingOnes, newID, newIndex As Integer

        Dim ThereIsData() As Boolean 'true if any data exist for this allele
        Dim AlleleNewID() As Integer

        ' Works locus by locus: mark the alleles present, number them in old-index order, rewrite
        ' the genotypes, then move the allele IDs. Example: old alleles 0 to 3 with allele 1
        ' absent map to 0, -1, 1 and 2, and NAlleles drops from 4 to 3.
        For locus = 0 To NLoci - 1

            'find out how many alleles exist at this locus (the old number - before removing those alleles that have zero counts)
            Dim OldNAlleles As Object = NAlleles(locus)

            'make an array that will record if data exists for any alleles
            ReDim ThereIsData(OldNAlleles - 1)

            'record which alleles occur in any gene at this locus
            For pop = 0 To NPops - 1
                For ind = 0 To NIndsPerPop(pop) - 1
                    Dim allele0 As Integer = Genotypes(pop, ind, locus, 0)
                    Dim allele1 As Integer = Genotypes(pop, ind, locus, 1)
                    ' A missing gene (-1) marks no allele, and stays missing below.
                    If allele0 <> -1 Then ThereIsData(allele0) = True
                    If allele1 <> -1 Then ThereIsData(allele1) = True
                Next
            Next

            'Find out how many alleles will be saved
            NAllelesAfterRemovingMissingOnes = 0
            For allele = 0 To OldNAlleles - 1
                Dim DataExistsForAllele As Boolean = ThereIsData(allele)
                If DataExistsForAllele Then
                    NAllelesAfterRemovingMissingOnes += 1
                End If
            Next

            'Find the new indexes for the alleles
            ReDim AlleleNewID(NAlleles(locus) - 1)
            ' Because present alleles are numbered in ascending old order, every new index is at
            ' most its old index, which lets the ID move below work in one pass over the same
            ' array.
            newID = 0
            For allele = 0 To OldNAlleles - 1 'for each allele at that locus
                'What is the new index for that allele
                If ThereIsData(allele) Then 'store the new index for the allele
                    newID += 1
                    AlleleNewID(allele) = newID - 1
                Else : AlleleNewID(allele) = -1
                End If
            Next

            'apply the new indexes to the Genotype data
            For pop = 0 To NPops - 1
                For ind = 0 To NIndsPerPop(pop) - 1
                    ' Each allele index found in a gene was marked present above, so it always
                    ' maps to a new index other than -1.
                    If Genotypes(pop, ind, locus, 0) <> -1 Then Genotypes(pop, ind, locus, 0) = AlleleNewID(Genotypes(pop, ind, locus, 0))
                    If Genotypes(pop, ind, locus, 1) <> -1 Then Genotypes(pop, ind, locus, 1) = AlleleNewID(Genotypes(pop, ind, locus, 1))
                Next
            Next

            'save the Number of Alleles for that locus
            mNAlleles(locus) = NAllelesAfterRemovingMissingOnes

            'move the allele IDs to the new allele indexes
            For allele = 0 To OldNAlleles - 1
                Dim oldAlleleID As Object = mAlleleIDs(locus, allele)
                ' The old slot is blanked before the ID is written to its new slot, so when the
                ' index is unchanged the ID survives, and a slot whose ID has moved down is left
                ' empty.
                mAlleleIDs(locus, allele) = ""
                newIndex = AlleleNewID(allele)
                If newIndex <> -1 Then mAlleleIDs(locus, newIndex) = CStr(oldAlleleID)
            Next

        Next

        'Find the new maximum number of alleles at a locus
        Me.mMaxNAlleles = 0
        ' After the new maximum is found, the ReDim Preserve trims the second dimension of
        ' mAlleleIDs to it; Preserve can change only the last dimension, which is the one being
        ' reduced.
        For loc = 0 To NLoci - 1
            If Me.mNAlleles(loc) > Me.mMaxNAlleles Then
                Me.mMaxNAlleles = Me.mNAlleles(loc)
            End If
        Next

        'reduce the size of the ID arrays
        ReDim Preserve Me.mAlleleIDs(NLoci - 1, mMaxNAlleles - 1)

    End Sub

    ''' <summary>
    ''' Builds the tree for the real data, then for each replicate resamples loci with
    ''' BootstrapOverLoci into a new instance, builds a tree from its distances the same way, and
    ''' counts for each original branch whether the replicate has a branch splitting the populations
    ''' the same way. The result holds, per branch, the fraction of replicates that recovered it.
    ''' </summary>
    Public Function BootstrapSupportForTree(ByVal NBoots As Integer, _
                                            ByVal DistID As PopulationGenetics.GeneticDistanceID, _
                                            ByVal strTypeOfTree As String) As Double()
        'returns the support for each branch based on the relative frequency at which the branch was recovered
        '(Hillis, D.M. and Bull, J.J. 1993, Systematic Biology, 42:182-192)

        'calculate original tree
        Call Me.MakeTree(DistID, strTypeOfTree)

        'get RightOrLeftDescendents from original tree
        Dim RightOrLeftOfOriginalTree(,) As Boolean = Tree.RightOrLeft

        'Initialize the Counts array to 0 for each branch
        Dim Count(Tree.NBranches - 1) As Double

        'Generate pseudo-replicates and compare each to Tree
        For boot = 1 To NBoots

            Dim BootData As CGenotypesInSamples
            Dim RepTree As Dornelor_UnrootedTrees.UnrootedTree

' Target for redrawing a replicate; the GoTo below returns here when a distance is infinite, which
' happens for example with Ds when two populations share no allele across the resampled loci.
MakeBootstrap:
            BootData = New CGenotypesInSamples

            Call BootData.BootstrapOverLoci(Me)
            Dim D(,) As Double = BootData.GeneticDistance(DistID)

            ' make sure all loci were not lost for a population
            For pop1 = 0 To NPops - 1
                For pop2 = 0 To NPops - 1
                    Dim temp As Double = D(pop1, pop2)
                    If Double.IsInfinity(temp) Then
                        GoTo MakeBootstrap
                    End If
                Next
            Next

            RepTree = New Dornelor_UnrootedTrees.UnrootedTree
            RepTree.UseDataFromArrays(PopIDs, D)

            If strTypeOfTree = "NJ" Then Call RepTree.MakeTreeNJ(False)
            If strTypeOfTree = "UPGMA" Then Call RepTree.MakeTreeUPGMA()


            'Go through each branch (element) in the original tree's 'RightOrLeftOfOriginalTree'
            'and the bootstrap replicate's 'RightOrLeftOfRepTree' and make sure that they are identical
            'if they are the same, tally the support
            Dim RightOrLeftOfRepTree(,) As Boolean = RepTree.RightOrLeft
            For branch = 0 To Tree.NBranches - 1
                For branch2 = 0 To RepTree.NBranches - 1
                    Dim sameright As Boolean = True
                    Dim sameleft As Boolean = True
                    For pop = 0 To NPops - 1
                        ' A replicate branch matches when its flags equal the original's for every
                        ' population or are all opposite, since the same split can be recorded
                        ' with its sides swapped; the loop stops as soon as neither holds.
                        If RightOrLeftOfOriginalTree(branch, pop) <> RightOrLeftOfRepTree(branch2, pop) Then sameright = False
                        If RightOrLeftOfOriginalTree(branch, pop) = RightOrLeftOfRepTree(branch2, pop) Then sameleft = False
                        If sameright = False And sameleft = False Then Exit For
                    Next
                    ' Exit For after the first match keeps each original branch to at most one
                    ' count per replicate.
                    If sameright Or sameleft Then
                        Count(branch) += 1
                        Exit For
                    End If
                Next
            Next

        Next 'bootstrap replicate

        'Convert counts to relative frequencies
        For branch = 0 To Tree.NBranches - 1
            ' Example: a branch recovered in 87 of 100 replicates gets 0.87.
            Count(branch) = Count(branch) / NBoots
        Next

        Return Count
    End Function

    ''' <summary>
    ''' Fills this object with the loci of Data whose flag is True, keeping their order. Example:
    ''' flags True, False, True give a data set of two loci, source loci 0 and 2 becoming 0 and 1.
    ''' Allele IDs are not taken.
    ''' </summary>
    Public Function KeepSubsetLoci(ByVal Data As CGenotypesInSamples, _
                                    ByVal blnKeepLocus() As Boolean) As CGenotypesInSamples

        Dim TotNLoci As Integer
        TotNLoci = Data.NLoci

        Dim loc As Integer
        Dim NLociToKeep As Integer
        Dim newlocus As Integer
        Dim pop As Integer
        Dim ind As Integer

        'count the number of loci to keep
        For loc = 0 To UBound(blnKeepLocus)
            ' blnKeepLocus is indexed up to TotNLoci - 1 below, so it needs an entry for every
            ' locus of Data.
            If blnKeepLocus(loc) = True Then NLociToKeep += 1
        Next

        'Specify the header information
        With Me
            .mID = Data.ID
            .mNPops = Data.NPops
            .mNLoci = NLociToKeep
            .mPopIDs = Data.PopIDs
            .mIndIDs = Data.IndIDs
            .mMaxNIndsPerPop = Data.MaxNIndsPerPop
            .mNIndsPerPop = Data.NIndsPerPop
        End With

        'Intialize the arrays
        ReDim mLocusIDs(NLociToKeep - 1)
        ReDim mNAlleles(NLociToKeep - 1)
        ReDim mGenotypes(mNPops - 1, mMaxNIndsPerPop - 1, NLociToKeep - 1, 1)

        For loc = 0 To TotNLoci - 1
            If blnKeepLocus(loc) = True Then

                'extract the header data for each locus
                mLocusIDs(newlocus) = Data.LocusIDs(loc)
                NAlleles(newlocus) = Data.NAlleles(loc)
                If NAlleles(newlocus) > mMaxNAlleles Then mMaxNAlleles = NAlleles(newlocus)

                'extract the Genotype data for each locus
                For pop = 0 To NPops - 1
                    For ind = 0 To NIndsPerPop(pop) - 1
                        Genotypes(pop, ind, newlocus, 0) = Data.Genotypes(pop, ind, loc, 0)
                        Genotypes(pop, ind, newlocus, 1) = Data.Genotypes(pop, ind, loc, 1)
                    Next
                Next
                newlocus += 1
            End If
        Next

        'calculate the allele counts samplesizes and frequencies
        Call Me.CalculateCountsFrequenciesSampleSizes()

    End Function

    ''' <summary>
    ''' Computes the chosen distance matrix, loads it into a new Tree with the population IDs, then
    ''' calls MakeTreeNJ for "NJ" or MakeTreeUPGMA for "UPGMA"; for any other string neither build
    ''' method is called.
    ''' </summary>
    Public Sub MakeTree(ByVal DistID As PopulationGenetics.GeneticDistanceID, _
                        ByVal strTreeType As String)
        'makes an object of type 'tree' and places a reference to it in me.Tree
        Dim D(,) As Double = GeneticDistance(DistID)

        'create and write the information into a new Dornelor_UnrootedTrees.UnrootedTree object
        Tree = New Dornelor_UnrootedTrees.UnrootedTree
        Tree.UseDataFromArrays(PopIDs, D)
        If strTreeType = "NJ" Then Tree.MakeTreeNJ(True)
        If strTreeType = "UPGMA" Then Tree.MakeTreeUPGMA()

    End Sub

    ''' <summary>
    ''' Runs BootstrapSupportForTree, which also rebuilds Tree for the real data, and formats that
    ''' tree's branches with the support values.
    ''' </summary>
    Public Function BootstrapSupportToString(ByVal NBoots As Integer, _
                                ByVal DistID As PopulationGenetics.GeneticDistanceID, _
                                ByVal strTypeOfTree As String) As String

        Dim bootarray() As Double = Me.BootstrapSupportForTree(NBoots, DistID, strTypeOfTree)
        Dim boot As String = Tree.BranchesToString(bootarray)

        Return boot

    End Function

    ''' <summary>
    ''' Writes a tree file in Nexus layout: a TRANSLATE block numbering populations from 0 in index
    ''' order, then the tree string that Phylogeny.NJTreeNexusString builds from pairwise theta,
    ''' saved under a file name chosen by the user.
    ''' </summary>
    Public Sub MakeNJTreeViewFile()
        'makes the file that can be read by the tree viewer 'Tree View'.

        Dim buildString As String
        Dim D(,) As Double
        Dim i As Integer
        Dim strFileName As String
        Dim NewickString As String

        D = Me.ThetaWCPairwise
        NewickString = Phylogeny.NJTreeNexusString(D)

        strFileName = Files_GetFileNameToSaveAs("Tree view file | .tre", "Name of File to Create")

        buildString = "#NEXUS" & vbNewLine
        buildString = buildString & vbNewLine & vbNewLine
        buildString = buildString & "BEGIN TREES;" & vbNewLine
        buildString = buildString & "[!]" & vbNewLine
        buildString = buildString & vbTab & "TRANSLATE" & vbNewLine
        For i = 0 To mNPops - 1
            buildString = buildString & vbTab & CStr(i) & vbTab & Me.PopIDs(i)
            If i < mNPops - 1 Then buildString = buildString & ","
            buildString = buildString & vbNewLine
        Next
        buildString = buildString & vbTab & ";" & vbNewLine
        buildString = buildString & "UTREE * Fst_Weir&Cockerham_1984 = " & NewickString & ";" & vbNewLine
        buildString = buildString & "ENDBLOCK;"

        Call Files_WriteToFile(strFileName, buildString)

    End Sub

    Public Function Da() As Double(,)
        'estimate the Gregorius and Beaumont's arc-cosine distance measure

        Dim DaArray(,) As Double
        Dim SumRootPi_Pi As Double
        Dim allele, pop1, pop2, loc As Integer
        Dim pi, pj As Double

        ReDim DaArray(NPops - 1, NPops - 1)

        For pop1 = 0 To NPops - 1
            For pop2 = 0 To pop1 - 1
                SumRootPi_Pi = 0
                For loc = 0 To Me.NLoci - 1
                    ' Loci where either population has no gene copies add nothing to the sum.
                    If mSampleSizes(pop1, loc) = 0 Then Continue For
                    If mSampleSizes(pop2, loc) = 0 Then Continue For

                    For allele = 0 To NAlleles(loc) - 1

                        pi = Me.mAlleleFrequencies(pop1, loc, allele)
                        pj = Me.mAlleleFrequencies(pop2, loc, allele)

                        'stop the analysis if the sum is not a finite number
                        SumRootPi_Pi = SumRootPi_Pi + (Math.Sqrt(pi * pj))

                        If Double.IsNaN(SumRootPi_Pi) Then Err.Raise(9999)
                        If Double.IsInfinity(SumRootPi_Pi) Then Err.Raise(9999)
                    Next allele

                Next loc

                ' The sum of sqrt(p1 * p2) is divided by NLoci; identical frequencies give a
                ' per-locus sum of 1, so with every locus scored the entry is 0.
                DaArray(pop1, pop2) = 1 - (SumRootPi_Pi / Me.NLoci)

                DaArray(pop2, pop1) = DaArray(pop1, pop2)

            Next pop2
        Next pop1

        Return DaArray

    End Function

    Public Function GeneticDistanceSelectedByUser() As Double(,)
        'asks the user which genetic distance they want to estimate, and gives them an output

        Dim GenDist As PopulationGenetics.GeneticDistanceID
        GenDist = PopulationGenetics.DistanceIDSelectedByUser()
        ' The function returns Nothing when the user picks no distance, since its result is
        ' assigned only in this branch.
        If Not GenDist = PopulationGenetics.GeneticDistanceID.NoneSelected Then
            GeneticDistanceSelectedByUser = GeneticDistance(GenDist)
        End If
    End Function

    ''' <summary>
    ''' Any ID not listed, including NoneSelected, returns Nothing.
    ''' </summary>
    Public Function GeneticDistance(ByVal GenDist As PopulationGenetics.GeneticDistanceID) As Double(,)
        'outputs the matrix of pairwise genetic distances, given an integer to represent the
        'genetic distance to calculate.

        Select Case GenDist
            ' Da, Dc and Ds read mAlleleFrequencies and mSampleSizes as they stand, while
            ' ThetaWCPairwise computes them first if the frequencies are absent.
            Case PopulationGenetics.GeneticDistanceID.Da 'Gregorius and Beaumont's arc-cosine distance measure
                Return Da()
            Case PopulationGenetics.GeneticDistanceID.Dc 'Cavalli-Sforza and Edwards's chord distance
                Return Dc()
            Case PopulationGenetics.GeneticDistanceID.Ds 'Nei's standard genetic distance
                Return Ds()
            Case PopulationGenetics.GeneticDistanceID.ThetaWC 'Weir and Cockerham's Theta
                Return ThetaWCPairwise()
        End Select
    End Function

    Public Function Dc() As Double(,)
        'estimate the Cavalli-Sforza and Edwards's chord distance

        Dim Dc_M(,) As Double
        Dim SumRootPi_Pi As Double
        Dim allele, pop1, pop2, loc As Integer
        Dim pi, pj As Double
        Dim Li As Double

        ReDim Dc_M(NPops - 1, NPops - 1)

        ' Only the lower triangle (pop2 < pop1) is computed and then mirrored; the diagonal stays
        ' 0.
        For pop1 = 0 To NPops - 1
            For pop2 = 0 To pop1 - 1
                For loc = 0 To NLoci - 1
                    SumRootPi_Pi = 0
                    For allele = 0 To NAlleles(loc) - 1

                        pi = Me.mAlleleFrequencies(pop1, loc, allele)
                        pj = Me.mAlleleFrequencies(pop2, loc, allele)

                        SumRootPi_Pi = SumRootPi_Pi + (Math.Sqrt(pi * pj))

                    Next allele

                    'stop the analysis if the chord length cannot be calculated; a sum above 1
                    'by rounding alone (equal frequencies in both samples) counts as 1
                    If SumRootPi_Pi > 1 + 0.000000000001 Then Err.Raise(9999)
                    If SumRootPi_Pi > 1 Then SumRootPi_Pi = 1

                    ' A sum really above 1 would make the square root NaN, so it stops with error 9999
                    ' instead. A locus with no genes in either population gives NaN frequencies;
                    ' NaN > 1 is false, so that case stops at the NaN check below.
                    Li = Math.Sqrt(1 - SumRootPi_Pi)

                    If Double.IsNaN(Li) Then Err.Raise(9999)

                    Dc_M(pop1, pop2) = Dc_M(pop1, pop2) + Li

                Next loc

                Dc_M(pop1, pop2) = Dc_M(pop1, pop2) / Me.NLoci

                ' The mean chord term is scaled by 2 * sqrt(2) / pi, about 0.9003. Example: a
                ' per-locus sum of 0.75 at every locus gives sqrt(0.25) = 0.5 and an entry of
                ' 0.4502.
                Dc_M(pop1, pop2) = Dc_M(pop1, pop2) * 2 * Math.Sqrt(2) / Math.PI

                Dc_M(pop2, pop1) = Dc_M(pop1, pop2)

                If Double.IsNaN(Dc_M(pop1, pop2)) Then Err.Raise(9999)

            Next pop2
        Next pop1

        Return Dc_M

    End Function

    ''' <summary>
    ''' Prints one block per locus: the locus ID, a header of allele IDs and one row of frequencies
    ''' per population formatted with strFormat. longestLocName ends up as the longest population or
    ''' locus ID and sets the label column; longestPopName is the length of strFormat and sets each
    ''' value column, e.g. "0.00" gives width 4.
    ''' </summary>
    Public Function AlleleFrequenciesToString(Optional ByVal strFormat As String = "0.00") As String
        Dim loc As Integer
        Dim comp As New System.Text.StringBuilder
        Dim longestLocName As Integer
        Dim longestPopName As Integer

        For pop = 0 To mNPops - 1
            If Len(PopIDs(pop)) > longestLocName Then longestLocName = Len(PopIDs(pop))
        Next
        For loc = 0 To mNLoci - 1
            If Len(LocusIDs(loc)) > longestLocName Then longestLocName = Len(LocusIDs(loc))
        Next
        longestPopName = strFormat.Length
        For loc = 0 To NLoci - 1
            comp.Append(mLocusIDs(loc) + vbNewLine)
            comp.Append(Space(longestLocName) + vbTab)
            For allele = 0 To NAlleles(loc) - 1
                comp.Append(AlleleIDs(loc, allele).PadRight(longestPopName))
                If allele < NAlleles(loc) - 1 Then comp.Append(vbTab)
            Next
            comp.Append(vbNewLine)
            For pop = 0 To mNPops - 1
                comp.Append(PopIDs(pop).PadRight(longestLocName) + vbTab)
                For allele = 0 To NAlleles(loc) - 1
                    comp.Append(Format(mAlleleFrequencies(pop, loc, allele), strFormat).PadRight(longestPopName))
                    If allele < NAlleles(loc) - 1 Then comp.Append(vbTab)
                Next
                comp.Append(vbNewLine)
            Next
            If loc < NLoci - 1 Then comp.Append(vbNewLine + vbNewLine)
        Next

        'return the result 
        Return comp.ToString
    End Function

    ''' <summary>
    ''' Formats a matrix indexed (population, locus) as a table with locus IDs as column headers and
    ''' population IDs as row labels, columns separated by strDelimiter.
    ''' </summary>
    Public Function PopLocusTableToString(ByRef D(,) As Double, _
                                          ByRef blnIncludeAvg As Boolean, _
                                          ByVal strFormat As String, _
                                          ByVal strDelimiter As String) As String

        Dim comp As New System.Text.StringBuilder
        Dim loc, pop As Integer

        Dim PopAvg(NPops - 1) As Double

        Dim LocusAvg(NLoci - 1) As Double, LongestWordOrNumberLength As Integer

        ' Each value column is as wide as the larger of the locus ID width and the length of
        ' strFormat, so headers and formatted values line up.
        LongestWordOrNumberLength = Math.Max(Me.LocusIDsMaxLength, strFormat.Length)

        If blnIncludeAvg Then
            MsgBox("Avg function not yet available")
        End If

        'Column-headed - locus ids
        comp.Append(Space(Me.PopIDsMaxLength))
        comp.Append(strDelimiter)

        For loc = 0 To NLoci - 1
            comp.Append(Me.LocusIDs(loc).PadRight(LongestWordOrNumberLength))
            If loc < NLoci - 1 Then comp.Append(strDelimiter)
        Next
        comp.Append(vbNewLine)

        'Row headed - pop IDs
        For pop = 0 To NPops - 1
            comp.Append(Me.PopIDs(pop).PadRight(Me.PopIDsMaxLength))
            comp.Append(strDelimiter)
            For loc = 0 To NLoci - 1
                comp.Append(Format(D(pop, loc), strFormat).PadRight(LongestWordOrNumberLength))
                If loc < NLoci - 1 Then comp.Append(strDelimiter)
            Next
            comp.Append(vbNewLine)
        Next

        Return comp.ToString
    End Function

    ''' <summary>
    ''' Rebuilds counts, sample sizes and frequencies from mGenotypes. The ReDims give zeroed arrays
    ''' sized by MaxNAlleles, so existing values are discarded and every allele index in the
    ''' genotypes must be below MaxNAlleles.
    ''' </summary>
    Public Sub CalculateCountsFrequenciesSampleSizes()
        Dim pop, loc, allele, ind As Integer
        Dim Genotype1, Genotype2 As Integer
        Dim f, fsum As Double

        ReDim mAlleleCounts(mNPops - 1, NLoci - 1, MaxNAlleles - 1)
        ReDim mAlleleFrequencies(mNPops - 1, NLoci - 1, MaxNAlleles - 1)
        ReDim mSampleSizes(mNPops - 1, NLoci - 1)

        'Tally the counts and sample sizes
        For pop = 0 To mNPops - 1
            For loc = 0 To mNLoci - 1
                fsum = 0
                'determine the counts and the sample sizes
                For ind = 0 To mNIndsPerPop(pop) - 1

                    Genotype1 = Genotypes(pop, ind, loc, 0)
                    Genotype2 = Genotypes(pop, ind, loc, 1)

                    ' Each non-missing gene adds one to its allele's count and one to the sample
                    ' size, so sample sizes count genes.
                    If Not Genotype1 = -1 Then
                        mAlleleCounts(pop, loc, Genotype1) += 1
                        mSampleSizes(pop, loc) += 1
                    End If

                    If Not Genotype2 = -1 Then
                        mAlleleCounts(pop, loc, Genotype2) += 1
                        mSampleSizes(pop, loc) += 1
                    End If

                Next

                'calculate the allele frequencies and do a quick check to make sure the allele 
                'frequencies sum to one
                For allele = 0 To NAlleles(loc) - 1
                    'calculate the allele frequencies
                    f = mAlleleCounts(pop, loc, allele) / mSampleSizes(pop, loc)
                    ' Example: counts 3, 5 and 2 give n = 10 and frequencies 0.3, 0.5 and 0.2.
                    ' With n = 0 every frequency is 0 / 0, which is NaN in Double division.
                    mAlleleFrequencies(pop, loc, allele) = f
                    fsum += f
                Next
                ' Error 9999 is raised when the frequencies sum outside 0.9999 to 1.00001; a NaN
                ' sum fails both comparisons, so a population with no data at a locus passes with
                ' NaN frequencies.
                If fsum < 0.9999 Or fsum > 1.00001 Then Err.Raise(9999, , "Object: AlleleCountsInPops" & vbNewLine & "Problem: Allele frequencies don't sum to 1.0.")
            Next loc
        Next pop

    End Sub

    Public Function HWTestPValuesRoussetRaymond(ByVal NRandomizations As Integer) As Double(,)

        'This procedure does a Hardy Weinberg test for each population AND each
        'locus. You should first test for a locus being significantly different
        'from HW proportions across all populations before doing tests on individual
        'populations at a single locus.
        '
        'results are stored in the array 'HWPValues'. For example
        'HWPValues(3, 5) returns the probability of obtaining a random deviation from
        'HW proportions at least as great as that observed in population (index) 3,
        'and locus (index) 5.
        '
        'NRandomizations is an integer specifying how many randomizations should be
        'performed to calculate the probabilities.
        '
        'Theory reference : Levene (1949)
        'Randomization procedure reference: Guo & Thompson (1992) [this is a Monte-Carlo
        'alternative to an exhaustive search for all possible gene configurations consistent
        'with the observed allele counts]
        'Test statistic reference: Rousset and Raymond (1995) 'U' Test statistic

        Dim a1 As Integer, a2 As Integer
        Dim MD() As Integer  'the genes of one population at one locus
        Dim ind As Integer, loc As Integer, pop As Integer

        Dim HWPValues(NPops - 1, NLoci - 1) As Double

        Dim NRandomAttempts As Integer
        Dim UIs As Double      'observed U value
        Dim UIr As Double      'randomized U value

        For pop = 0 To NPops - 1
            ' MD holds the 2n genes of one population at one locus, copy 0 of each individual at
            ' even positions and copy 1 at odd ones, so consecutive pairs are genotypes and
            ' shuffling re-pairs genes while keeping the allele counts.
            ReDim MD(NIndsPerPop(pop) * 2 - 1)
            For loc = 0 To NLoci - 1
                'assign all alleles to the MD() array - this makes it easier to randomize
                For ind = 0 To NIndsPerPop(pop) - 1
                    MD(2 * ind) = Genotypes(pop, ind, loc, 0)
                    MD(2 * ind + 1) = Genotypes(pop, ind, loc, 1)
                Next

                'find the observed U value
                UIs = 0
                For ind = 0 To NIndsPerPop(pop) - 1
                    a1 = MD(2 * ind)
                    a2 = MD(2 * ind + 1)
                    If a1 = -1 Then Continue For
                    If a2 = -1 Then Continue For
                    ' U adds 1/p for each complete homozygote, using the stored frequency of its
                    ' allele, so homozygotes for rarer alleles add more.
                    If a1 = a2 Then UIs = UIs + (1 / mAlleleFrequencies(pop, loc, a1))
                Next

                'find the randomized U values and compare to UIs
                For NRandomAttempts = 1 To NRandomizations
                    'shuffle the array
                    RandomNumbers.RandomizeArray(MD)
                    'find the randomized U value
                    UIr = 0
                    ' After the shuffle, -1 entries sit in new pairs, and a pair containing one is
                    ' skipped like a missing genotype. Only replicates whose U is strictly greater
                    ' than the observed value are tallied, ties are not; example: 37 of 1000
                    ' replicates above the observed value give 0.037.
                    For ind = 0 To NIndsPerPop(pop) - 1
                        a1 = MD(2 * ind)
                        a2 = MD(2 * ind + 1)
                        If a1 = -1 Then Continue For
                        If a2 = -1 Then Continue For
                        If a1 = a2 Then UIr = UIr + (1 / mAlleleFrequencies(pop, loc, a1))
                    Next ind

                    'Calculate the number of random data arrangements that are more extreme than the original one
                    If UIr > UIs Then HWPValues(pop, loc) = HWPValues(pop, loc) + 1
                Next

                'Change HWPValues to a probability rather than a tally
                HWPValues(pop, loc) = HWPValues(pop, loc) / NRandomizations
            Next
        Next

        Return HWPValues
    End Function

    Public Function HWTestResultsToString(ByVal NRandomizations As Integer) As String
        Dim comp As New System.Text.StringBuilder
        Dim strFormat As String
        ' Decimal places follow the resolution of the test: up to 100 randomizations use two, up
        ' to 1000 use three, and more use four, e.g. 500 randomizations print as "0.000".
        If NRandomizations <= 100 Then
            strFormat = "0.00"
        Else
            If NRandomizations <= 1000 Then
                strFormat = "0.000"
            Else
                strFormat = "0.0000"
            End If
        End If
        Dim Pvalues(,) As Double = HWTestPValuesRoussetRaymond(NRandomizations)
        ' The p-value table has population rows and locus columns separated by four spaces.
        Dim PopsPvaluesString As String = PopLocusTableToString(Pvalues, False, strFormat, Space(4))

        comp.Append("Hardy-Weinberg test for heterozygote deficiency" + vbNewLine)
        comp.Append(vbNewLine)
        comp.Append("This randomization tests uses MonteCarlo randomization as described by Guo & Thompson (1992)" + vbNewLine)
        comp.Append("and the 'U' test statistic described by Rousset and Raymond (1995)." & vbNewLine)
        comp.Append(vbNewLine)
        comp.Append("Interpretation: If the p-value is small, there is a deficiency of heterozygotes - " + vbNewLine)
        comp.Append("which may be because there is one or more null alleles at the locus." + vbNewLine)
        comp.Append(vbNewLine)
        comp.Append("NRandomizations = " + CStr(NRandomizations) + vbNewLine)
        comp.Append(vbNewLine)
        comp.Append(vbNewLine)
        comp.Append(PopsPvaluesString)
        comp.Append(vbNewLine)
        comp.Append(vbNewLine)
        comp.Append("Rousset F and M Raymond (1995) Testing heterozygote excess and deficiency. Genetics 140:1413-1419." + vbNewLine)
        comp.Append("Guo SW and EA Thompson (1992) Performing the exact test of Hardy-Weinberg proportions for multiple alleles. Biometrics 48:361-372." + vbNewLine)

        Return comp.ToString

    End Function

End Class
