' Holds a genetic baseline (allele counts per population and locus) together with a mixture of
' individuals of unknown origin, and reads, simulates, reports and reorders them. A baseline is
' loaded from a NEXUS gdadata file or by the parent class. The GENEPOP and SPAM mixture readers
' then match population names, locus IDs and allele IDs against that baseline, fill the UseLocus,
' UsePop and reporting-unit tables, and finish by sorting allele IDs. MixtureGenotypes stores, for
' each individual, locus and gene copy, an index into AlleleIDs for that locus, with -1 for
' missing data, so any reordering of AlleleIDs must renumber it. The two NewBaselineMixture
' generators build a fresh replicate object from this one, and OriginsEstimate ranks each mixture
' individual's likely populations and reporting units.
Imports System.Windows.Forms

Public Class BaselineMixture
    Inherits AlleleCountsInSamples

    ''' <summary>
    ''' Number of reporting units filled by the mixture readers; it is the row count of
    ''' PopsInReportingUnits and the length of ReportingUnitNames.
    ''' </summary>
    Public NReportingUnits As Integer
    ''' <summary>
    ''' Entry ru gives how many leading columns of row ru in PopsInReportingUnits are filled.
    ''' </summary>
    Public NPopsPerReportingUnit() As Integer
    Public ReportingUnitNames() As String
    ''' <summary>
    ''' Element (ru, m) is the population index of the m-th population in reporting unit ru; a
    ''' population may appear in several units.
    ''' </summary>
    Public PopsInReportingUnits(,) As Integer
    ''' <summary>
    ''' Per-locus and per-population inclusion flags; the mixture readers set every entry True when
    ''' the file has no LOCI or BASELINE section.
    ''' </summary>
    Public UseLocus() As Boolean
    Public UsePop() As Boolean

    ''' <summary>
    ''' Proportions the generators used to draw mixture origins: the input proportions, or counts
    ''' divided by the mixture size when counts were given.
    ''' </summary>
    Public MixtureProportionsParametric() As Double
    ''' <summary>
    ''' The generators fill this with the number of mixture individuals drawn from each population
    ''' divided by NMixture.
    ''' </summary>
    Public MixtureProportionsSample() As Double 're-evaluated to correspond to sample sizes when bootstrapped
    ''' <summary>
    ''' Indexed (population, locus, allele) in the same allele order as AlleleIDs; only rows for
    ''' population and locus pairs flagged by DataMissing are printed.
    ''' </summary>
    Public AlleleFrequenciesEstimated(,,) As Double

    Public NMixture As Integer
    Public MixtureID As String
    ''' <summary>
    ''' Indexed (individual, locus, copy) with copy 0 or 1; each value is a position in AlleleIDs at
    ''' that locus, or -1 for a missing allele.
    ''' </summary>
    Private mMixtureGenotypes(,,) As Integer
    ''' <summary>
    ''' Population index each simulated mixture individual was drawn from, in the same order as the
    ''' rows of MixtureGenotypes.
    ''' </summary>
    Public MixtureOrigins() As Integer
    Public MixtureIDs() As String

    Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Builds a tab-separated table per locus: a header row of allele IDs, then one row per
    ''' population with four-decimal frequencies, zero shown as " - ". Populations with observed
    ''' data print AlleleFrequencies; those flagged DataMissing print AlleleFrequenciesEstimated
    ''' with each value prefixed by "*".
    ''' </summary>
    Function AlleleFrequenciesEstimatedToString() As String
        ' Fixed True so the second block below runs only for population and locus pairs flagged as
        ' missing.
        Dim blnMissing As Boolean = True

        Dim Locus As Integer
        Dim Pop As Integer
        Dim Allele As Integer
        Dim AlleleFrequency As Double
        Dim strFrequency As String

        Dim LengthMax As Integer

        Dim strTemp As String

        ' The longest population name sets the width of the label column, padded by four more
        ' spaces so all frequency columns line up.
        LengthMax = 0
        For Pop = 0 To NPops - 1
            If Len(PopNames(Pop)) > LengthMax Then LengthMax = Len(PopNames(Pop))
        Next Pop

        AlleleFrequenciesEstimatedToString = ""
        For Locus = 0 To NLoci - 1
            strTemp = ""
            strTemp = strTemp & "Locus: " & LocusIDs(Locus) & vbCrLf
            strTemp = strTemp & " ".PadRight(LengthMax + 4) & vbTab
            For Allele = 0 To NAlleles(Locus) - 1
                strTemp = strTemp & AlleleIDs(Locus, Allele).ToString.PadLeft(6) & vbTab
            Next Allele
            strTemp = strTemp & vbCrLf
            For Pop = 0 To NPops - 1
                strTemp = strTemp & PopNames(Pop).PadRight(LengthMax + 4) & vbTab
                If DataMissing(Pop, Locus) = False Then
                    For Allele = 0 To NAlleles(Locus) - 1
                        AlleleFrequency = AlleleFrequencies(Pop, Locus, Allele)
                        ' For example 0.12345 prints as "0.1235", while 0 prints as " - " to keep
                        ' absent alleles visible at a glance.
                        If AlleleFrequency > 0 Then strFrequency = Format(AlleleFrequency, "0.0000") Else strFrequency = " - "
                        strTemp = strTemp & strFrequency
                        ' A tab goes only between alleles, so each row ends without a trailing
                        ' tab.
                        If Allele < NAlleles(Locus) - 1 Then strTemp = strTemp & vbTab
                    Next Allele
                End If
                If DataMissing(Pop, Locus) = blnMissing Then
                    For Allele = 0 To NAlleles(Locus) - 1
                        AlleleFrequency = AlleleFrequenciesEstimated(Pop, Locus, Allele)
                        If AlleleFrequency > 0 Then strFrequency = Format(AlleleFrequency, "0.0000") Else strFrequency = " - "
                        strTemp = strTemp & "*" & strFrequency
                        If Allele < NAlleles(Locus) - 1 Then strTemp = strTemp & vbTab
                    Next Allele
                End If
                strTemp = strTemp & vbCrLf
            Next Pop
            ' A blank line separates locus blocks but is not added after the last one; the
            ' footnote below adds its own breaks.
            If Locus < NLoci - 1 Then strTemp = strTemp & vbCrLf
            AlleleFrequenciesEstimatedToString = AlleleFrequenciesEstimatedToString & strTemp
        Next Locus
        AlleleFrequenciesEstimatedToString = AlleleFrequenciesEstimatedToString & vbCrLf & vbCrLf
        AlleleFrequenciesEstimatedToString = AlleleFrequenciesEstimatedToString & "* indicates that allele frequencies were estimated using the GEM algorithm"
    End Function

    ''' <summary>
    ''' Every early return below leaves this object's fields untouched, because they are assigned
    ''' only in the With block at the end; a parse exception, such as CInt failing on an allele ID,
    ''' propagates to the caller instead.
    ''' </summary>
    Function OpenNEXUSFile(Optional ByVal strPath As String = "") As Boolean
        'reads the allele counts of a baseline from a nexus (gdadata) file
        Dim blnSucceeded As Boolean

        Dim strFile As String

        Dim Locus As Integer
        Dim Index As Integer
        Dim i As Integer
        Dim Individuals As Integer
        Dim Position As Integer
        Dim PositionDimensions As Integer
        Dim blnMatch As Boolean
        Dim blnLabels As Boolean
        Dim blnSeparatorPresent As Boolean
        Dim blnFirst As Boolean
        Dim blnSecond As Boolean
        Dim strSeparator As String
        Dim IndividualID As String
        Dim strInsert As String
        Dim strAlleleName As String
        Dim strAllelesTemp As String
        Dim strAllel As String
        Dim strAllele As Object
        Dim strAllele0 As Object
        Dim strAllele1 As Object
        Dim strCheck As String
        Dim strLocusAndAlleleLabels As String
        Dim strMissing As String
        Dim strIndividualData As String
        Dim objAlleleTemp As Object
        Dim CardReading As String
        Dim strTemp As String
        Dim strNPops As String
        Dim strNLoci As String

        Dim aAlleleCounts(,,) As Integer
        Dim aAlleleIDs(,) As Integer
        Dim aNAlleles() As Integer
        Dim aPopNames() As String
        Dim aLocusIDs() As String
        Dim aSampleSizes(,) As Integer
        Dim NAllelesMax As Integer
        Dim NPops As Integer
        Dim NLoci As Integer

        ' The file is read only when a path is given.
        If Not strPath = "" Then
            blnSucceeded = Files_GetTextOfFile(strPath, strFile)
            If blnSucceeded = False Then
                Return False
            End If
        End If

        ' The header check is case-sensitive and accepts exactly the three spellings listed.
        If Not Left(strFile, 6) = "#nexus" And Not Left(strFile, 6) = "#NEXUS" And Not Left(strFile, 6) = "#Nexus" Then
            MsgBox(strPath & " does not seem to be a nexus file." & vbCrLf & vbCrLf & "Nexus files must have '#nexus' on the first line of the file.")
            Return False
        End If
        ' The block keyword is matched case-sensitively and must include the semicolon.
        Position = strFile.IndexOf("begin gdadata;")
        If Position = -1 Then
            MsgBox("Can not find line 'begin gdadata;'")
            Return False
        End If
        PositionDimensions = strFile.IndexOf("dimension", Position)
        If PositionDimensions = -1 Then
            MsgBox("Can not find 'dimensions'.")
            Return False
        End If
        ' Takes the text from the first "dimensions" to the next semicolon, so npops= and nloci=
        ' are both read from that one statement.
        strTemp = Strings_StringBetween(strFile, "dimensions", ";", False, False) 'keep dimension line together
        ' The value is the text after "npops=" up to a space, tab or line feed; an empty result
        ' means the key was not found.
        strNPops = Strings_FirstStringAfterString(strTemp, "npops=", True, "SPACE", "TAB", "LINEFEED", "", "", "")
        If strNPops = "" Then
            MsgBox("The nexus file reader is having trouble reading how many populations are in the file.")
            Return False
        Else
            ' A value that CInt cannot convert and a value below 1 both end in the Catch block;
            ' Err.Raise is used only to jump there and show the same message.
            Try
                NPops = CInt(strNPops)
                If NPops < 1 Then
                    Err.Raise(9999)
                End If
            Catch
                MsgBox("The nexus file reader is having trouble reading how many populations are in the file.")
                Return False
            End Try
        End If
        strNLoci = Strings_FirstStringAfterString(strTemp, "nloci=", True, "SPACE", "TAB", "LINEFEED", "", "", "")
        If strNLoci = "" Then
            MsgBox("The nexus file reader is having trouble reading how many loci are in the file.")
            Return False
        Else
            Try
                NLoci = CInt(strNLoci)
                If NLoci < 1 Then
                    Err.Raise(9999)
                End If
            Catch
                MsgBox("The nexus file reader is having trouble reading how many loci are in the file.")
                Return False
            End Try
        End If
        ' Allele arrays start with 256 slots per locus; they are trimmed to the largest allele
        ' count found once the matrix has been read.
        ReDim aPopNames(NPops - 1)
        ReDim aAlleleIDs(NLoci - 1, 255)
        ReDim aAlleleCounts(NPops - 1, NLoci - 1, 255)
        ReDim aNAlleles(NLoci - 1)
        ReDim aSampleSizes(NPops - 1, NLoci - 1)
        If strFile.IndexOf("format", Position) = -1 Then
            MsgBox("Can not find 'format'.")
            Return False
        End If
        ' The format statement must give a missing-data symbol; "noseparator" means each locus has
        ' two allele tokens, otherwise a single token is split at the separator= symbol.
        strTemp = Strings_StringBetween(strFile, "format", ";", False, False) 'keep format line together
        strMissing = Strings_FirstStringAfterString(strTemp, "missing=", True, "SPACE", "TAB", "LINEFEED", "", "", "")
        If strMissing = "" Then
            MsgBox("The nexus file reader can not find the symbol for missing data.")
            Return False
        End If
        Try
            If Strings_StringContainsString(strTemp, "noseparator") Then
                blnSeparatorPresent = False
            Else
                blnSeparatorPresent = True
                strSeparator = Strings_FirstStringAfterString(strTemp, "separator=", True, "SPACE", "TAB", "LINEFEED", "", "", "")
            End If
        Catch
            MsgBox("Nexus file reader can't decide if you have a separator between alleles.")
            Return False
        End Try
        ' With "labels" present, each individual in the matrix starts with an ID token, which is
        ' read into IndividualID and not stored.
        If Strings_StringContainsString(strTemp, "labels") = True Then
            blnLabels = True
        End If

        If strFile.IndexOf("locusallelelabels") = -1 Then
            MsgBox("The nexus file reader can not find the section 'locusallelelabels'.")
            Return False
        End If
        ' The label section holds one comma-separated entry per locus, read in locus order: a
        ' name, quoted if it contains spaces, optionally followed by "/" and the allele IDs.
        strLocusAndAlleleLabels = Strings_StringBetween(strFile, "locusallelelabels", ";", False, False)
        ReDim aLocusIDs(NLoci - 1)
        For Locus = 0 To NLoci - 1
            blnFirst = False
            blnSecond = False
            ' Takes the next comma-separated entry; strCheck then receives the entry's first
            ' whitespace-delimited token and is not used again.
            Strings_GetNextString(strLocusAndAlleleLabels, objAlleleTemp, "COMMA", "", "", "", "", "")
            Strings_GetNextString(objAlleleTemp, strCheck, "SPACE", "TAB", "LINEFEED", "", "", "")
            ' A quoted name is taken between the quotes and removed with both quote marks, so only
            ' any "/" allele list remains to be parsed.
            If Left(objAlleleTemp, 1) = "'" Then
                strAlleleName = Strings_StringBetween(objAlleleTemp, "'", "'", False, False)
                objAlleleTemp = Right(objAlleleTemp, Len(objAlleleTemp) - Len(strAlleleName) - 2)
                blnFirst = True
            End If
            If Strings_StringContainsString(objAlleleTemp, "/") = True Then
                blnSecond = True
                strAllelesTemp = Strings_StringAfterString(objAlleleTemp, "/", False)
            End If
            If blnFirst = False And blnSecond = False Then strAlleleName = objAlleleTemp
            If blnFirst = False And blnSecond = True Then strAlleleName = Strings_StringBeforeString(objAlleleTemp, "/", False)
            ' Each allele listed after "/" is appended in order, so "120 124" gives indexes 0 and
            ' 1; CInt means a non-numeric allele ID throws.
            If blnSecond = True Then
                Do
                    Strings_GetNextString(strAllelesTemp, strAllel, "SPACE", "TAB", "COMMA", "LINEFEED", "", "")
                    aNAlleles(Locus) = aNAlleles(Locus) + 1
                    If aNAlleles(Locus) > NAllelesMax Then NAllelesMax = aNAlleles(Locus)
                    aAlleleIDs(Locus, aNAlleles(Locus) - 1) = CInt(strAllel)
                Loop Until strAllelesTemp = ""
            End If
            ' Whitespace is stripped from the name before it becomes the locus ID.
            strAlleleName = Strings_StringWithoutJunk(strAlleleName, "SPACE", "TAB", "LINEFEED", "", "", "")
            aLocusIDs(Locus) = strAlleleName
        Next Locus
        If strFile.IndexOf("matrix") = -1 Then
            MsgBox("The nexus file reader can not find the section 'matrix'.")
            Return False
        End If
        ' The matrix text runs from "matrix" to the next semicolon and is scanned with the
        ' character cursor Individuals.
        strIndividualData = Strings_StringBetween(strFile, "matrix", ";", False, True)
        Individuals = 0

        ' i is the population index, starting at -1 so the first pass through the label gives 0;
        ' Individuals is the position in strIndividualData that the Strings_ helpers advance.
        i = -1
' Each population block starts with its name, and a trailing ":" is dropped; a "," after an
' individual ends the block and jumps back here for the next population.
NextPopulation:
        i = i + 1
        strInsert = Strings_ReadNextString(strIndividualData, Individuals, " ", vbTab, vbLf, vbCr, ",", "")
        ' A ";" in place of a population name means the matrix has no more populations.
        If Not strInsert = ";" Then
            If Right(strInsert, 1) = ":" Then strInsert = Left(strInsert, Len(strInsert) - 1)
            aPopNames(i) = strInsert
            Do
                ' With labels, the cursor skips whitespace and the next character is checked: ","
                ' starts the next population, ";" ends the matrix, anything else begins the
                ' individual's ID.
                If blnLabels = True Then
                    Strings_MoveIndexToNext(strIndividualData, Individuals, " ", vbTab, vbLf, vbCr, "", "")
                    CardReading = strIndividualData.Substring(Individuals, 1)
                    If CardReading = "," Then
                        Individuals = Individuals + 1
                        GoTo NextPopulation
                    End If
                    If CardReading = ";" Then Exit Do
                    IndividualID = Strings_ReadNextString(strIndividualData, Individuals, " ", vbTab, vbLf, vbCr, "", "")
                End If
                ' The same check is repeated before the genotype so that unlabelled files can also
                ' end a population or the matrix here.
                Strings_MoveIndexToNext(strIndividualData, Individuals, " ", vbTab, vbLf, vbCr, "", "")
                CardReading = strIndividualData.Substring(Individuals, 1)
                If CardReading = "," Then
                    Individuals = Individuals + 1
                    GoTo NextPopulation
                End If
                If CardReading = ";" Then Exit Do

                ' Without a separator, the two alleles are consecutive tokens; with one, a token
                ' such as "120/124" with separator "/" splits into "120" and "124".
                For Locus = 0 To NLoci - 1
                    If blnSeparatorPresent = False Then
                        strAllele0 = Strings_ReadNextString(strIndividualData, Individuals, " ", vbTab, vbLf, vbCr, ",", "")
                        strAllele1 = Strings_ReadNextString(strIndividualData, Individuals, " ", vbTab, vbLf, vbCr, ",", "")
                    End If
                    If blnSeparatorPresent = True Then
                        strAllele = Strings_ReadNextString(strIndividualData, Individuals, " ", vbTab, vbLf, vbCr, ",", "")
                        strAllele0 = Strings_StringBeforeString(strAllele, strSeparator, True)
                        strAllele1 = Strings_StringAfterString(strAllele, strSeparator, True)
                        ' A token ending in "," or ";" raises an error; there is no handler in
                        ' this method, so the error leaves the method.
                        If Right(strAllele, 1) = "," Then Err.Raise(9999)
                        If Right(strAllele, 1) = ";" Then Err.Raise(9999)
                    End If
                    ' Each non-missing gene copy adds one to the sample size, so a diploid
                    ' individual with no missing data adds 2 at a locus.
                    If strAllele0 <> strMissing Then
                        aSampleSizes(i, Locus) = aSampleSizes(i, Locus) + 1
                        blnMatch = False
                        ' The allele is looked up in this locus's ID list; for example, 120 seen
                        ' first gets index 0, 124 next gets index 1, and a later 120 matches index
                        ' 0 and only increments its count.
                        For Index = 0 To aNAlleles(Locus) - 1
                            If aAlleleIDs(Locus, Index) = strAllele0 Then
                                blnMatch = True
                                Exit For
                            End If
                        Next Index
                        If blnMatch = False Then
                            aNAlleles(Locus) = aNAlleles(Locus) + 1
                            Index = aNAlleles(Locus) - 1
                            If aNAlleles(Locus) > NAllelesMax Then NAllelesMax = aNAlleles(Locus)
                            aAlleleIDs(Locus, Index) = CInt(strAllele0)
                        End If
                        aAlleleCounts(i, Locus, Index) = aAlleleCounts(i, Locus, Index) + 1
                    End If
                    If strAllele1 <> strMissing Then
                        aSampleSizes(i, Locus) = aSampleSizes(i, Locus) + 1
                        blnMatch = False
                        For Index = 0 To aNAlleles(Locus) - 1
                            If aAlleleIDs(Locus, Index) = strAllele1 Then
                                blnMatch = True
                                Exit For
                            End If
                        Next Index
                        If blnMatch = False Then
                            aNAlleles(Locus) = aNAlleles(Locus) + 1
                            Index = aNAlleles(Locus) - 1
                            If aNAlleles(Locus) > NAllelesMax Then NAllelesMax = aNAlleles(Locus)
                            aAlleleIDs(Locus, Index) = CInt(strAllele1)
                        End If
                        aAlleleCounts(i, Locus, Index) = aAlleleCounts(i, Locus, Index) + 1
                    End If
                Next Locus
            Loop
        End If

        ' ReDim Preserve may change only the last dimension, which is the allele dimension trimmed
        ' here to the largest number of alleles at any locus.
        ReDim Preserve aAlleleIDs(NLoci - 1, NAllelesMax - 1)
        ReDim Preserve aAlleleCounts(NPops - 1, NLoci - 1, NAllelesMax - 1)

        With Me
            .mNPops = NPops
            .mNLoci = NLoci
            .AlleleCounts = aAlleleCounts
            .SampleSizes = aSampleSizes
            .AlleleIDs = aAlleleIDs
            .NAlleles = aNAlleles
            .mPopNames = aPopNames
            .mLocusIDs = aLocusIDs
        End With

        Return True
    End Function

    ''' <summary>
    ''' Prints one line per mixture individual: the ID padded to the longest ID, then "first/second"
    ''' allele IDs for each locus whose UseLocus flag is True. A missing allele prints as "-", and
    ''' an allele whose AlleleCountsGlobal entry is zero is prefixed with "#".
    ''' </summary>
    Function MixtureGenotypesToString() As String
        ' Fixed True, so only loci with UseLocus True are printed.
        Dim blnTreeAnalysis As Boolean = True
        Dim intFirstAllele As Integer
        Dim intSecondAllele As Integer
        Dim strFirstAllele As String
        Dim strSecondAllele As String

        Dim CountsGlobal(,) As Integer = AlleleCountsGlobal
        Dim l As Integer
        Dim r As Integer
        Dim LengthMax As Integer
        Dim strAlleles As String = ""  'concatenation of the individuals and their alleles
        Dim strContainer As String = ""

        ' Raises an error when no mixture genotypes are loaded.
        If MixtureGenotypes Is Nothing Then Err.Raise(9999)

        LengthMax = 0
        For r = 0 To NMixture - 1
            If Len(MixtureIDs(r)) > LengthMax Then LengthMax = Len(MixtureIDs(r))
        Next r
        For r = 0 To NMixture - 1
            strContainer = ""
            strContainer = strContainer & MixtureIDs(r).PadRight(LengthMax)
            For l = 0 To NLoci - 1
                If UseLocus(l) = blnTreeAnalysis Then
                    intFirstAllele = MixtureGenotypes(r, l, 0)
                    intSecondAllele = MixtureGenotypes(r, l, 1)

                    If intFirstAllele = -1 Then strFirstAllele = "-" 'missing data
                    If intFirstAllele <> -1 Then
                        ' A zero in the global counts marks an allele that occurs in the mixture
                        ' but has no baseline count at this locus, flagged here with "#".
                        If CountsGlobal(l, intFirstAllele) = 0 Then
                            strFirstAllele = "#" & AlleleIDs(l, intFirstAllele)
                        Else
                            strFirstAllele = " " & AlleleIDs(l, intFirstAllele)
                        End If
                    End If
                    ' The first allele is right-aligned and the second left-aligned in five
                    ' characters so the "/" lines up; for example, 120 and 124 print as "  120/124
                    ' ".
                    strFirstAllele = strFirstAllele.PadLeft(5)
                    If intSecondAllele = -1 Then strSecondAllele = "-" 'missing data
                    If intSecondAllele <> -1 Then
                        If CountsGlobal(l, intSecondAllele) = 0 Then
                            strSecondAllele = "#" & AlleleIDs(l, intSecondAllele)
                        Else
                            strSecondAllele = AlleleIDs(l, intSecondAllele) & " "
                        End If
                    End If
                    strSecondAllele = strSecondAllele.PadRight(5)
                    strContainer = strContainer & strFirstAllele & "/" & strSecondAllele
                End If
            Next l
            If r < NMixture - 1 Then strContainer = strContainer & vbCrLf
            strAlleles = strAlleles & strContainer
            'limit on the number of individuals displayed
            If r > 199 Then
                strAlleles = strAlleles & vbCrLf & vbCrLf _
                           & "The remainder of the data not displayed."
                Exit For
            End If
        Next
        MixtureGenotypesToString = strAlleles

    End Function


    ''' <summary>
    ''' Builds a new BaselineMixture from this one and leaves this object's own fields unmodified.
    ''' Each used population and locus gets a resampled count table, and mixture genotypes are drawn
    ''' from the same smoothed distribution. New allele IDs are numbered in the order they are first
    ''' drawn. The returned object holds references to this object's UseLocus, UsePop and
    ''' reporting-unit arrays.
    ''' </summary>
    Function NewBaselineMixtureBootstapped(ByRef mmMixtureProportions() As Double, _
                                           ByRef NewSampleSizes(,) As Integer, _
                                           Optional ByVal mmNMixture As Integer = 0) As BaselineMixture
        'generates a single new bootstrap replication from baseline
        'Does NOT make uniquegenotypes() and uniquegenotypelabels

        'mmMixtureProportions() give mixture proportions, 
        'They can also be numbers of input genotypes from each baseline population

        'When mixture proportions are proportions (sum to one) mmNMixture
        'must be given before function is called

        'When mixture proportions are numbers then we don't sample from the multinomial and mmNMixture
        'is the sum of mmMixtureProportions()

        Dim a As Integer
        Dim j As Integer
        Dim k As Integer
        Dim i As Integer
        Dim l As Integer
        Dim m As Integer
        Dim PopSizeMax As Integer
        Dim NLociLocal As Integer
        Dim NPopsLocal As Integer
        Dim AlleleCountsLocal(,,) As Integer
        Dim AlleleIDsLocal(,) As Integer
        Dim AlleleCountsNew(,,) As Integer
        Dim aAlleleIDs(,) As Integer
        Dim NAllelesIDMax As Integer
        Dim PopSize As Integer
        Dim NAlleles As Integer
        Dim AlleleCount As Integer
        Dim aSampleSizes(,) As Integer
        Dim RandomValue As Double
        Dim Cumulated As Double

        Dim MixtureGenotypesLocalIndex(,,) As Integer 'new Index of alleles in AlleleIDs() for newly sampled multilocus genotypes
        Dim blnMatch As Boolean
        Dim NAllelesIDs() As Integer
        Dim MixtureProportionsReestimated() As Double
        Dim MixtureOrigins() As Integer
        Dim GenotypeProportionsParametric() As Double
        Dim newBaseline As BaselineMixture
        Dim NAllelesLoc() As Integer = Me.NAlleles
        Dim AlleleStringAsDouble As String

        Dim UseLocusSave() As Boolean = UseLocus
        Dim UsePopSave() As Boolean = UsePop

        'initialize
        NLociLocal = NLoci
        NPopsLocal = NPops
        AlleleCountsLocal = AlleleCounts
        AlleleIDsLocal = AlleleIDs
        ' The count table starts with MaxNAlleles columns and is trimmed after sampling to the
        ' largest number of distinct alleles drawn at any locus.
        AlleleCountsNew = New Integer(NPopsLocal - 1, NLociLocal - 1, MaxNAlleles - 1) {}
        aSampleSizes = New Integer(NPopsLocal - 1, NLociLocal - 1) {}
        NAllelesIDs = New Integer(NLociLocal - 1) {}
        ' This fixes the column capacity of aAlleleIDs, so a replicate can hold at most 1000
        ' distinct allele IDs per locus.
        PopSizeMax = 1000

        aAlleleIDs = New Integer(NLociLocal - 1, PopSizeMax - 1) {}

        ' Populations and loci with a False flag get no resampled genes and keep zero counts and
        ' zero sample size.
        For k = 0 To NPops - 1
            If UsePop(k) Then
                For l = 0 To NLociLocal - 1
                    If UseLocus(l) Then
                        aSampleSizes(k, l) = NewSampleSizes(k, l)
                        PopSize = SampleSizes(k, l)
                        NAlleles = NAllelesLoc(l)
                        For m = 0 To NewSampleSizes(k, l) - 1
                            'add one to allele with probability mAC/(PopSize + NAlleles)
                            'and 1/(PopSize + NAlleles) to each other allele
                            RandomValue = RandomDouble()
                            Cumulated = 0
                            For a = 0 To NAllelesLoc(l) - 1
                                AlleleCount = AlleleCountsLocal(k, l, a)
                                ' Each allele gets probability (count + 1/NAlleles)/(PopSize + 1),
                                ' which sums to 1 when the counts add up to PopSize. For counts 3
                                ' and 1 with PopSize 4 and two alleles, the probabilities are (3 +
                                ' 0.5)/5 = 0.7 and (1 + 0.5)/5 = 0.3, so a random value of 0.75
                                ' picks the second allele.
                                Cumulated = Cumulated + (AlleleCount + 1 / NAlleles) / (PopSize + 1)
                                If Cumulated >= RandomValue Then
                                    AlleleStringAsDouble = CStr(AlleleIDsLocal(l, a))
                                    Exit For
                                End If
                            Next a

                            'see if this allele is already in the list of alleles at this locus
                            'if not add it
                            blnMatch = False
                            ' New IDs are appended in first-drawn order, so an allele's index in
                            ' the replicate can differ from its index here, and the replicate's
                            ' AlleleIDs is not sorted.
                            For i = 0 To NAllelesIDs(l) - 1
                                If aAlleleIDs(l, i) = AlleleStringAsDouble Then
                                    blnMatch = True
                                    Exit For
                                End If
                            Next i
                            If blnMatch = False Then
                                NAllelesIDs(l) = NAllelesIDs(l) + 1
                                If NAllelesIDs(l) > NAllelesIDMax Then NAllelesIDMax = NAllelesIDs(l)
                                i = NAllelesIDs(l) - 1
                                aAlleleIDs(l, i) = AlleleIDsLocal(l, a)
                            End If
                            ' i is now the allele's position in the replicate's ID list.
                            AlleleCountsNew(k, l, i) = AlleleCountsNew(k, l, i) + 1
                        Next m
                    End If
                Next l
            End If
        Next k

        ' The sum of the proportions chooses the mode: below 0.999 raises an error, above 1.0001
        ' treats the entries as individual counts (mmNMixture must then be 0 and becomes the
        ' rounded total), and otherwise they are proportions with mmNMixture supplied by the
        ' caller.
        Cumulated = Arrays_Sum(mmMixtureProportions)
        If Cumulated < 0.999 Then Err.Raise(9999)
        If Cumulated > 1.0001 Then
            If mmNMixture <> 0 Then Err.Raise(9999)
            mmNMixture = CInt(Cumulated)
        End If

        If Cumulated > 1.0001 Then
            ReDim MixtureOrigins(mmNMixture - 1)
            ReDim MixtureProportionsReestimated(NPopsLocal - 1)
            ReDim GenotypeProportionsParametric(NPopsLocal - 1)

            'Mixture Origins are set from mmMixtureProportions()
            'Do not rescale mmMixtureProportions()

            k = 0
            For i = 0 To NPopsLocal - 1
                For j = 1 To mmMixtureProportions(i)
                    MixtureOrigins(k) = i
                    k = k + 1
                Next j
                MixtureProportionsReestimated(i) = mmMixtureProportions(i) / mmNMixture
                GenotypeProportionsParametric(i) = mmMixtureProportions(i) / mmNMixture
            Next i
        End If

        If Cumulated <= 1.0001 Then
            ReDim MixtureOrigins(mmNMixture - 1)
            ReDim MixtureProportionsReestimated(NPopsLocal - 1)
            ReDim GenotypeProportionsParametric(NPopsLocal - 1)

            'Bootstrap Mixture Origins from parametric mmMixtureProportions()

            For j = 0 To mmNMixture - 1
                k = RandomNumberDistribution(mmMixtureProportions)
                MixtureOrigins(j) = k
                MixtureProportionsReestimated(k) = MixtureProportionsReestimated(k) + 1
            Next j

            'rescale
            For k = 0 To NPops - 1
                MixtureProportionsReestimated(k) = MixtureProportionsReestimated(k) / mmNMixture
                GenotypeProportionsParametric(k) = mmMixtureProportions(k)
            Next k
        End If

        'dimensioning number of copies of each gene in bootstrapped mixture for each locus
        MixtureGenotypesLocalIndex = New Integer(mmNMixture - 1, NLociLocal - 1, 1) {}

        'bootstrapping mixtures from genotypes
        For j = 0 To mmNMixture - 1
            ' Alleles come from the origin population's original counts, smoothed as above, and go
            ' into the same new ID list as the baseline draws, so a mixture allele may get an ID
            ' whose replicate baseline count is zero.
            k = MixtureOrigins(j)
            For l = 0 To NLociLocal - 1
                PopSize = SampleSizes(k, l)
                NAlleles = NAllelesLoc(l)
                If UseLocus(l) Then
                    RandomValue = RandomDouble()
                    Cumulated = 0
                    AlleleStringAsDouble = ""
                    For a = 0 To NAllelesLoc(l) - 1
                        AlleleCount = AlleleCountsLocal(k, l, a)
                        Cumulated = Cumulated + (AlleleCount + 1 / NAlleles) / (PopSize + 1)
                        If Cumulated >= RandomValue Then
                            AlleleStringAsDouble = CStr(AlleleIDsLocal(l, a))
                            Exit For
                        End If
                    Next a
                    ' Raises an error when the cumulative sum never reaches the random value.
                    If AlleleStringAsDouble = "" Then Err.Raise(9999)
                    'see if this allele is already in the list of alleles at this locus
                    'if not add it
                    blnMatch = False
                    For i = 0 To NAllelesIDs(l) - 1
                        If aAlleleIDs(l, i) = AlleleStringAsDouble Then
                            blnMatch = True
                            Exit For
                        End If
                    Next i
                    If blnMatch = False Then

                        NAllelesIDs(l) = NAllelesIDs(l) + 1

                        If NAllelesIDs(l) > NAllelesIDMax Then NAllelesIDMax = NAllelesIDs(l)
                        i = NAllelesIDs(l) - 1
                        aAlleleIDs(l, i) = AlleleIDsLocal(l, a)
                    End If
                    MixtureGenotypesLocalIndex(j, l, 0) = i

                    ' The second copy is an independent draw from the same distribution, so
                    ' homozygotes occur at the rate the smoothed frequencies imply.
                    RandomValue = RandomDouble()
                    Cumulated = 0
                    For a = 0 To NAllelesLoc(l) - 1
                        AlleleCount = AlleleCountsLocal(k, l, a)
                        Cumulated = Cumulated + (AlleleCount + 1 / NAlleles) / (PopSize + 1)
                        If Cumulated >= RandomValue Then
                            AlleleStringAsDouble = CStr(AlleleIDsLocal(l, a))
                            Exit For
                        End If
                    Next a
                    'see if this allele is already in the list of alleles at this locus
                    'if not add it
                    blnMatch = False
                    For i = 0 To NAllelesIDs(l) - 1
                        If aAlleleIDs(l, i) = AlleleStringAsDouble Then
                            blnMatch = True
                            Exit For
                        End If
                    Next i
                    If blnMatch = False Then

                        NAllelesIDs(l) = NAllelesIDs(l) + 1

                        If NAllelesIDs(l) > NAllelesIDMax Then NAllelesIDMax = NAllelesIDs(l)
                        i = NAllelesIDs(l) - 1
                        aAlleleIDs(l, i) = AlleleIDsLocal(l, a)
                    End If
                    MixtureGenotypesLocalIndex(j, l, 1) = i

                End If
            Next l
        Next j
        ' Only the last dimension changes, which ReDim Preserve requires.
        ReDim Preserve AlleleCountsNew(NPopsLocal - 1, NLociLocal - 1, NAllelesIDMax - 1)
        ReDim Preserve aAlleleIDs(NLociLocal - 1, NAllelesIDMax - 1)

        newBaseline = New BaselineMixture
        With newBaseline
            ' A mixture of size zero raises an error here, after all the sampling has been done.
            If mmNMixture = 0 Then Err.Raise(9999)
            .MixtureOrigins = MixtureOrigins
            .AlleleCounts = AlleleCountsNew
            .AlleleIDs = aAlleleIDs
            .SampleSizes = aSampleSizes
            .mNPops = NPopsLocal
            .MaxNAlleles = NAllelesIDMax
            .NAlleles = NAllelesIDs
            .mNLoci = NLociLocal
            .MixtureGenotypes = MixtureGenotypesLocalIndex
            .NMixture = mmNMixture
            .MixtureProportionsSample = MixtureProportionsReestimated
            .MixtureProportionsParametric = GenotypeProportionsParametric
            .NReportingUnits = NReportingUnits
            .NPopsPerReportingUnit = NPopsPerReportingUnit
            .PopsInReportingUnits = PopsInReportingUnits
            .ReportingUnitNames = ReportingUnitNames
            .UseLocus = UseLocusSave
            .UsePop = UsePopSave
            .mLocusIDs = LocusIDs
            .mPopNames = PopNames
        End With
        Return newBaseline
    End Function


    ''' <summary>
    ''' Builds a new BaselineMixture whose baseline counts and mixture genotypes are drawn from the
    ''' given frequency table rather than from observed counts. mmAlleleFrequencies is indexed
    ''' (population, locus, allele) in this object's AlleleIDs order. Every population and locus is
    ''' sampled whatever its UsePop or UseLocus flag. The mmSampleSizes array itself becomes the new
    ''' object's SampleSizes.
    ''' </summary>
    Function NewBaselineMixtureFrequencies(ByRef mmAlleleFrequencies(,,) As Double, _
                                           ByRef mmMixtureProportions() As Double, _
                                           ByRef mmSampleSizes(,) As Integer, _
                                Optional ByVal mmNMixture As Integer = 0) As BaselineMixture
        'generates a single new replication from the allele frequencies in mmAlleleFrequencies
        'Does NOT make uniquegenotypes() and uniquegenotypelabels

        'mmMixtureProportions() give mixture proportions, 
        'They can also be numbers of input genotypes from each baseline population

        'When mixture proportions are proportions (sum to one) mmNMixture
        'must be given before function is called

        'When mixture proportions are numbers then we don't sample from the multinomial and mmNMixture
        'is the sum of mmMixtureProportions()

        Dim a As Integer
        Dim j As Integer
        Dim k As Integer
        Dim i As Integer
        Dim l As Integer
        Dim m As Integer
        Dim n As Integer
        Dim NLociLocal As Integer
        Dim NPopsLocal As Integer
        Dim AlleleIDsLocal(,) As Integer
        Dim AlleleCountsNew(,,) As Integer
        Dim aAlleleIDs(,) As Integer
        Dim NAllelesIDMax As Integer
        Dim RandomValue As Double
        Dim Cumulated As Double

        Dim MixtureGenotypesLocalIndex(,,) As Integer 'new Index of alleles in AlleleIDs() for newly sampled multilocus genotypes
        Dim NAllelesIDs() As Integer
        Dim MixtureProportionsReestimated() As Double
        Dim MixtureOrigins() As Integer
        Dim GenotypeProportionsParametric() As Double
        Dim newBaseline As BaselineMixture
        Dim NAllelesLoc() As Integer = Me.NAlleles
        Dim AlleleStringAsDouble As String

        Dim UseLocusSave() As Boolean = UseLocus
        Dim UsePopSave() As Boolean = UsePop

        'initialize
        NLociLocal = NLoci
        NPopsLocal = NPops
        AlleleIDsLocal = AlleleIDs
        AlleleCountsNew = New Integer(NPopsLocal - 1, NLociLocal - 1, MaxNAlleles - 1) {}
        NAllelesIDs = New Integer(NLociLocal - 1) {}

        ' Column capacity for the replicate's allele IDs: at most 1000 distinct alleles per locus.
        aAlleleIDs = New Integer(NLociLocal - 1, 999) {}

        For k = 0 To NPops - 1
            For l = 0 To NLociLocal - 1
                ' mmSampleSizes(k, l) gene copies are drawn for each population and locus; a zero
                ' entry leaves that count row empty.
                For m = 0 To mmSampleSizes(k, l) - 1
                    RandomValue = RandomDouble()
                    Cumulated = 0
                    'for replicating frequency from baseline
                    j = -1
                    For a = 0 To NAllelesLoc(l) - 1
                        Cumulated = Cumulated + mmAlleleFrequencies(k, l, a)
                        If Cumulated >= RandomValue Then
                            AlleleStringAsDouble = CStr(AlleleIDsLocal(l, a))
                            j = a
                            Exit For
                        End If
                    Next a
                    If j = -1 Then Err.Raise(9999)
                    'see if this allele is already in the list of alleles at this locus
                    'if not add it
                    i = -1
                    ' i stays -1 when the drawn ID is not yet in the replicate's list, in which
                    ' case it is appended at the next index.
                    For a = 0 To NAllelesIDs(l) - 1
                        If aAlleleIDs(l, a) = AlleleStringAsDouble Then
                            i = a
                            Exit For
                        End If
                    Next a
                    If i = -1 Then
                        NAllelesIDs(l) = NAllelesIDs(l) + 1
                        If NAllelesIDs(l) > NAllelesIDMax Then NAllelesIDMax = NAllelesIDs(l)
                        i = NAllelesIDs(l) - 1
                        aAlleleIDs(l, i) = AlleleIDsLocal(l, j)
                    End If
                    AlleleCountsNew(k, l, i) = AlleleCountsNew(k, l, i) + 1
                Next m
            Next l
        Next k

        ' Same mode choice as the bootstrap generator: a sum above 1.0001 means whole-number
        ' counts per population, otherwise proportions with a caller-supplied mixture size.
        Cumulated = Arrays_Sum(mmMixtureProportions)
        If Cumulated < 0.999 Then Err.Raise(9999)
        If Cumulated > 1.0001 Then
            If mmNMixture <> 0 Then Err.Raise(9999)
            mmNMixture = CInt(Cumulated)
        End If

        If Cumulated > 1.0001 Then
            ReDim MixtureOrigins(mmNMixture - 1)
            ReDim MixtureProportionsReestimated(NPopsLocal - 1)
            ReDim GenotypeProportionsParametric(NPopsLocal - 1)

            'Mixture Origins are set from mmMixtureProportions()
            'Do not rescale mmMixtureProportions()

            k = 0
            For i = 0 To NPopsLocal - 1
                For j = 1 To mmMixtureProportions(i)
                    MixtureOrigins(k) = i
                    k = k + 1
                Next j
                MixtureProportionsReestimated(i) = mmMixtureProportions(i) / mmNMixture
                GenotypeProportionsParametric(i) = mmMixtureProportions(i) / mmNMixture
            Next i
        End If

        If Cumulated <= 1.0001 Then
            ReDim MixtureOrigins(mmNMixture - 1)
            ReDim MixtureProportionsReestimated(NPopsLocal - 1)
            ReDim GenotypeProportionsParametric(NPopsLocal - 1)

            'Bootstrap Mixture Origins from parametric mmMixtureProportions()

            For j = 0 To mmNMixture - 1
                k = RandomNumberDistribution(mmMixtureProportions)
                MixtureOrigins(j) = k
                MixtureProportionsReestimated(k) = MixtureProportionsReestimated(k) + 1
            Next j

            'rescale
            For k = 0 To NPops - 1
                MixtureProportionsReestimated(k) = MixtureProportionsReestimated(k) / mmNMixture
                GenotypeProportionsParametric(k) = mmMixtureProportions(k)
            Next k
        End If

        'dimensioning number of copies of each gene in mixture for each locus
        MixtureGenotypesLocalIndex = New Integer(mmNMixture - 1, NLociLocal - 1, 1) {}

        'sampling mixture genotypes from allele frequencies
        For n = 0 To mmNMixture - 1
            k = MixtureOrigins(n)
            For l = 0 To NLociLocal - 1
                'locate alleles in mixture genotype n by sampling alleles in population k
                'and checking that these alleles exist in the baseline for locus l
                RandomValue = RandomDouble()
                Cumulated = 0
                j = -1
                For a = 0 To NAllelesLoc(l) - 1
                    Cumulated = Cumulated + mmAlleleFrequencies(k, l, a)
                    If Cumulated >= RandomValue Then
                        j = a
                        AlleleStringAsDouble = CStr(AlleleIDsLocal(l, a))
                        Exit For
                    End If
                Next a
                If j = -1 Then Err.Raise(9999)

                'see if this allele is already in the list of alleles at this locus
                'if not add it
                i = -1
                For a = 0 To NAllelesIDs(l) - 1
                    If aAlleleIDs(l, a) = AlleleStringAsDouble Then
                        i = a
                        Exit For
                    End If
                Next a
                If i = -1 Then
                    NAllelesIDs(l) = NAllelesIDs(l) + 1
                    If NAllelesIDs(l) > NAllelesIDMax Then NAllelesIDMax = NAllelesIDs(l)
                    i = NAllelesIDs(l) - 1
                    ' CInt of the drawn string gives back the same integer ID stored in
                    ' AlleleIDsLocal.
                    aAlleleIDs(l, i) = CInt(AlleleStringAsDouble)
                End If
                MixtureGenotypesLocalIndex(n, l, 0) = i

                'now get the other allele from population k
                RandomValue = RandomDouble()
                Cumulated = 0
                j = -1
                For a = 0 To NAllelesLoc(l) - 1
                    Cumulated = Cumulated + mmAlleleFrequencies(k, l, a)
                    If Cumulated >= RandomValue Then
                        AlleleStringAsDouble = CStr(AlleleIDsLocal(l, a))
                        j = a
                        Exit For
                    End If
                Next a
                If j = -1 Then Err.Raise(9999)
                'see if this allele is already in the list of alleles at this locus
                'if not add it
                i = -1
                For a = 0 To NAllelesIDs(l) - 1
                    If aAlleleIDs(l, a) = AlleleStringAsDouble Then
                        i = a
                        Exit For
                    End If
                Next a
                If i = -1 Then
                    NAllelesIDs(l) = NAllelesIDs(l) + 1
                    If NAllelesIDs(l) > NAllelesIDMax Then NAllelesIDMax = NAllelesIDs(l)
                    i = NAllelesIDs(l) - 1
                    aAlleleIDs(l, i) = AlleleIDsLocal(l, j)
                End If
                MixtureGenotypesLocalIndex(n, l, 1) = i

            Next l
        Next n
        ' Both arrays are trimmed to the largest number of distinct alleles drawn at any locus.
        ReDim Preserve AlleleCountsNew(NPopsLocal - 1, NLociLocal - 1, NAllelesIDMax - 1)
        ReDim Preserve aAlleleIDs(NLociLocal - 1, NAllelesIDMax - 1)

        newBaseline = New BaselineMixture
        With newBaseline
            If mmNMixture = 0 Then Err.Raise(9999)
            .MixtureOrigins = MixtureOrigins
            .AlleleCounts = AlleleCountsNew
            .AlleleIDs = aAlleleIDs
            .SampleSizes = mmSampleSizes
            .mNPops = NPopsLocal
            .MaxNAlleles = NAllelesIDMax
            .NAlleles = NAllelesIDs
            .mNLoci = NLociLocal
            .MixtureGenotypes = MixtureGenotypesLocalIndex
            .NMixture = mmNMixture
            .MixtureProportionsSample = MixtureProportionsReestimated
            .MixtureProportionsParametric = GenotypeProportionsParametric
            .NReportingUnits = NReportingUnits
            .NPopsPerReportingUnit = NPopsPerReportingUnit
            .PopsInReportingUnits = PopsInReportingUnits
            .ReportingUnitNames = ReportingUnitNames
            .UseLocus = UseLocusSave
            .UsePop = UsePopSave
            .mLocusIDs = LocusIDs
            .mPopNames = PopNames
        End With
        Return newBaseline
    End Function

    'probabilities of origin of each mixture individual, by population and by reporting unit, sorted from most to least likely
    Sub OriginsEstimate(ByRef OriginsPop(,) As Integer, _
                         ByRef OriginsPopProb(,) As Double, _
                         ByRef OriginsRU(,) As Integer, _
                         ByRef OriginsRUProb(,) As Double, _
                Optional ByVal blnUsePrior As Boolean = True)

        ' Fixed True, compared with blnUsePrior to choose how genotype probabilities are weighted.
        Dim blnUsePriorTrue As Boolean = True

        Dim r As Integer
        Dim j As Integer
        Dim j1 As Integer
        Dim l As Integer
        Dim m As Integer
        Dim MixtureProportionsEstimated() As Double
        Dim GenotypeProbabilitiesBaseline(,) As Double
        Dim GenotypeProportionsPopulation(,) As Double
        Dim TotalProb As Double
        Dim NumVals As Integer
        ' Index of the last mixture individual; all output arrays get NMixture rows, and
        ' reporting-unit probabilities start at zero from the ReDim.
        NumVals = NMixture - 1
        Dim MostLikelyOrigins(NumVals) As Integer
        ReDim OriginsPop(NumVals, NPops - 1)
        ReDim OriginsPopProb(NumVals, NPops - 1)
        ReDim OriginsRU(NumVals, NReportingUnits - 1)
        ReDim OriginsRUProb(NumVals, NReportingUnits - 1)

        ' With the prior, each baseline genotype probability is combined with mixture proportions
        ' estimated by the helper functions; without it, the raw per-population genotype
        ' probabilities are used.
        If blnUsePrior = blnUsePriorTrue Then
            MixtureProportionsEstimated = MixtureAnalysis_EstimateMixtureProportions(Me, "RM")
            GenotypeProbabilitiesBaseline = MixturesAnalysis_ProbabilityMultilocusGenotypesFromBaseline(Me, "RM")
            GenotypeProportionsPopulation = MixturesAnalysis_ProbabilityMultilocusGenotypeInMixture(MixtureProportionsEstimated, GenotypeProbabilitiesBaseline)
        Else
            GenotypeProportionsPopulation = MixturesAnalysis_ProbabilityMultilocusGenotypesFromBaseline(Me, "RM")
        End If

        ' Probabilities for each individual are scaled to sum to 1 over populations; for example,
        ' 0.02, 0.06 and 0.02 become 0.2, 0.6 and 0.2. A total of zero raises an error.
        For r = 0 To NMixture - 1
            TotalProb = 0
            For j = 0 To NPops - 1
                TotalProb = TotalProb + GenotypeProportionsPopulation(r, j)
            Next j
            If TotalProb = 0 Then
                Err.Raise(9999)
            End If
            For j = 0 To NPops - 1
                OriginsPop(r, j) = j
                OriginsPopProb(r, j) = GenotypeProportionsPopulation(r, j) / TotalProb
            Next j

            ' A reporting unit's probability is the sum of its member populations' probabilities;
            ' with the numbers above, a unit holding populations 0 and 2 gets 0.4.
            For j = 0 To NReportingUnits - 1
                OriginsRU(r, j) = j
                For m = 0 To NPopsPerReportingUnit(j) - 1
                    j1 = PopsInReportingUnits(j, m)
                    OriginsRUProb(r, j) = OriginsRUProb(r, j) + OriginsPopProb(r, j1)
                Next m
            Next j

            'sort populations from most to least likely, ties broken at random
            For l = 0 To NPops - 1
                For m = l + 1 To NPops - 1
                    If OriginsPopProb(r, m) > OriginsPopProb(r, l) Then
                        SwapDoubles(OriginsPopProb(r, l), OriginsPopProb(r, m))
                        SwapDoubles(OriginsPop(r, l), OriginsPop(r, m))
                    End If
                    If OriginsPopProb(r, m) = OriginsPopProb(r, l) And RandomDouble() < 0.5 Then
                        SwapDoubles(OriginsPopProb(r, l), OriginsPopProb(r, m))
                        SwapDoubles(OriginsPop(r, l), OriginsPop(r, m))
                    End If
                Next m
            Next l

            'sort reporting units from most to least likely
            For l = 0 To NReportingUnits - 1
                For m = l + 1 To NReportingUnits - 1
                    If OriginsRUProb(r, m) > OriginsRUProb(r, l) Then
                        SwapDoubles(OriginsRUProb(r, l), OriginsRUProb(r, m))
                        SwapDoubles(OriginsRU(r, l), OriginsRU(r, m))
                    End If
                Next m
            Next l
        Next r
    End Sub

    ''' <summary>
    ''' Returns a (population, reporting unit) table that is True wherever the population is listed
    ''' in that unit.
    ''' </summary>
    Function PopInRU() As Boolean(,)
        Dim blnPopInRU(NPops - 1, NReportingUnits - 1) As Boolean
        Dim MixtureConstants As Integer
        Dim p As Integer
        Dim fi As Integer

        For p = 0 To NReportingUnits - 1
            For fi = 0 To NPopsPerReportingUnit(p) - 1
                MixtureConstants = PopsInReportingUnits(p, fi)
                blnPopInRU(MixtureConstants, p) = True
            Next fi
        Next p
        Return blnPopInRU
    End Function

    ''' <summary>
    ''' Returns, for each population, the indexes of the reporting units containing it, in ascending
    ''' unit order, in at most 100 columns. The per-population counts are kept only inside this
    ''' method, and unfilled columns hold 0.
    ''' </summary>
    Function RUsContainingPops() As Integer(,)
        Dim NAlleles As Integer
        Dim PopRUs(NPops - 1, 99) As Integer    'hardcoded limitation
        Dim NPopsInRU(NPops - 1) As Integer
        Dim MixtureConstants As Integer
        Dim p As Integer
        Dim fi As Integer

        For p = 0 To NReportingUnits - 1

            NAlleles = 0
            For fi = 0 To NPopsPerReportingUnit(p) - 1
                MixtureConstants = PopsInReportingUnits(p, fi)
                PopRUs(MixtureConstants, NPopsInRU(MixtureConstants)) = p
                NPopsInRU(MixtureConstants) = NPopsInRU(MixtureConstants) + 1
                NAlleles = NAlleles + 1
            Next fi
        Next p
        Return PopRUs
    End Function

    ''' <summary>
    ''' Reads a keyword-sectioned mixture text file against the baseline already loaded; PopNames,
    ''' LocusIDs and AlleleNumber must already be valid. Sections start at a line that is exactly
    ''' TITLE, BASELINE, LOCI, REPORTINGUNITS or MIXTURE and run to the next empty line. Genotypes
    ''' use GENEPOP digit codes. UsePop and UseLocus are reassigned before the later checks, so a
    ''' failed read can leave them changed while the mixture and reporting-unit fields stay as they
    ''' were.
    ''' </summary>
    Function OpenMixtureGENEPOP(Optional ByVal strPath As String = "") As Boolean
        Dim Allele0 As Integer
        Dim Allele1 As Integer
        Dim BaselineLine As Integer
        Dim blnSucceeded As Boolean
        Dim blnBaseline As Boolean
        Dim blnLoci As Boolean
        Dim blnMixture As Boolean
        Dim blnReportingUnits As Boolean
        Dim strLines() As String
        Dim LociLine As Integer
        Dim NPopsPerRUMax As Integer
        Dim MixtureLine As Integer
        Dim NMix As Integer
        Dim aNPopsPerReportingUnit() As Integer
        Dim aNReportingUnits As Integer
        Dim aPopsInReportingUnits(,) As Integer
        Dim aReportingUnitNames() As String
        Dim ReportingUnitsLine As Integer
        Dim strPopName As String
        Dim strGenotype As String
        Dim strTitle As String
        Dim strRUName As String
        Dim strSampleID As String
        Dim PopIndex As Integer
        Dim Individual As Integer
        Dim r As Integer
        Dim Locus As Integer
        Dim LocusIndex As Integer
        Dim aMixtureGenotypes(,,) As Integer
        Dim aMixtureIDs() As String
        Dim NLines As Integer
        Dim NPopsInRU As Integer
        Dim Pop As Integer
        Dim RU As Integer
        Dim strAllele0 As String
        Dim strAllele1 As String
        Dim strFileName As String
        Dim strLine As String

        ' An empty path opens a selection dialog, and cancelling returns False; a non-empty path
        ' is read directly.
        If strPath = "" Then
            Files_ReadArrayFromTextFileSelectedByUser("GENEPOP Mixture (*.*)|*.*", strPath, strLines, blnSucceeded)
            If blnSucceeded = False Then Return False
        End If
        If Not strPath = "" AndAlso Not Files_ReadArrayFromFilePath(strPath, strLines) Then
            Return False
        End If

        strFileName = Strings_FileNameFromPath(strPath)
        NLines = strLines.Length
        For r = 0 To NLines - 1
            ' Lines are cleaned of spaces, tabs and commas before any header test, so a header
            ' matches only when the cleaned line equals the keyword.
            strLines(r) = Strings_StringWithoutJunk(strLines(r), "SPACE", "TAB", "COMMA", "", "", "")
        Next r

        'title
        For r = 0 To NLines - 1
            ' The title is the line after TITLE with quotes removed; the file name is used when
            ' there is none.
            If strLines(r) = "TITLE" Then
                strTitle = strLines(r + 1)
                strTitle = Strings_StringWithoutJunk(strTitle, "QUOTE", "", "", "", "", "")
                Exit For
            End If
        Next r
        If strTitle = "" Then strTitle = strFileName

        'populations of the baseline used
        For r = 0 To NLines - 1
            If strLines(r) = "BASELINE" Then
                BaselineLine = r
                blnBaseline = True
                Exit For
            End If
        Next r
        ' Without a BASELINE section every population is used; with one, only the listed names are
        ' flagged, and a name not found in PopNames stops the read.
        If blnBaseline = False Then
            ReDim UsePop(NPops - 1)
            For Pop = 0 To NPops - 1
                UsePop(Pop) = True
            Next Pop
        End If
        If blnBaseline = True Then
            r = BaselineLine
            ReDim UsePop(NPops - 1)
            Do
                r = r + 1
                strLine = strLines(r)
                If strLine = "" Then Exit Do
                PopIndex = Array.IndexOf(PopNames, strLine)
                If PopIndex = -1 Then
                    MessageBox.Show("The mixture file appears to have a population not found in the baseline file. The offending population is: " & strLine & ".", "Genetic Mixture Analysis", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If
                UsePop(PopIndex) = True
            Loop
        End If

        'loci used
        For r = 0 To NLines - 1
            If strLines(r) = "LOCI" Then
                LociLine = r
                blnLoci = True
                Exit For
            End If
        Next r
        If blnLoci = False Then
            ReDim UseLocus(NLoci - 1)
            For Locus = 0 To NLoci - 1
                UseLocus(Locus) = True
            Next Locus
        End If
        If blnLoci = True Then
            r = LociLine
            ReDim UseLocus(NLoci)
            Do
                r = r + 1
                strLine = strLines(r)
                If strLine = "" Then Exit Do
                LocusIndex = Array.IndexOf(LocusIDs, strLine)
                If LocusIndex = -1 Then
                    MessageBox.Show("The mixture file appears to have a locus not found in the baseline file. The offending locus is: " & strLine & ".", "GSI Utilities", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If
                UseLocus(LocusIndex) = True
            Loop
        End If

        'reporting units
        For r = 0 To NLines - 1
            If strLines(r) = "REPORTINGUNITS" Then
                ReportingUnitsLine = r
                blnReportingUnits = True
                Exit For
            End If
        Next r
        ' Each non-empty line after the header is one reporting unit. A first token that is itself
        ' a population name makes a unit of just that population; otherwise the remaining tokens
        ' are its member populations. For example, "North popA popB" gives unit North with two
        ' members.
        If blnReportingUnits = True Then
            For r = ReportingUnitsLine + 1 To NLines - 1
                If strLines(r) <> "" Then aNReportingUnits = aNReportingUnits + 1
                If strLines(r) = "" Then Exit For
            Next r
            ' Capacity is 1000 units and 1000 populations per unit; both are trimmed after
            ' parsing.
            aNPopsPerReportingUnit = New Integer(999) {}
            ReDim aReportingUnitNames(aNReportingUnits - 1)
            ReDim aPopsInReportingUnits(aNReportingUnits - 1, 999)
            For RU = 0 To aNReportingUnits - 1
                strLine = strLines(ReportingUnitsLine + 1 + RU)
                Strings_GetNextString(strLine, strRUName, "SPACE", "TAB", "COMMA", "", "", "")
                aReportingUnitNames(RU) = strRUName
                PopIndex = Array.IndexOf(PopNames, strRUName)
                If PopIndex > -1 Then
                    aNPopsPerReportingUnit(RU) = 1
                    aPopsInReportingUnits(RU, 0) = PopIndex
                    If NPopsPerRUMax < 1 Then NPopsPerRUMax = 1
                End If
                If PopIndex = -1 Then
                    NPopsInRU = 0
                    Do
                        NPopsInRU = NPopsInRU + 1
                        Strings_GetNextString(strLine, strPopName, "SPACE", "TAB", "COMMA", "", "", "")
                        PopIndex = Array.IndexOf(PopNames, strPopName)
                        If PopIndex = -1 Then
                            MessageBox.Show("Problem reading samples present in Reporting Unit: " & strRUName & ". Population " & strPopName & " is  not found in the baseline file.", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Return False
                        End If
                        aPopsInReportingUnits(RU, NPopsInRU - 1) = PopIndex
                    Loop While strLine <> ""
                    aNPopsPerReportingUnit(RU) = NPopsInRU
                    If NPopsInRU > NPopsPerRUMax Then NPopsPerRUMax = NPopsInRU
                End If
            Next RU
            ReDim Preserve aPopsInReportingUnits(aNReportingUnits - 1, NPopsPerRUMax - 1)
            ReDim Preserve aNPopsPerReportingUnit(aNReportingUnits - 1)
        End If

        'mixture genotypes
        For r = 0 To NLines - 1
            If strLines(r) = "MIXTURE" Then
                MixtureLine = r
                blnMixture = True
                Exit For
            End If
        Next r
        If blnMixture = False Then
            MessageBox.Show("Can't find 'MIXTURE' header in text file.", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If

        ' Mixture individuals are the non-empty lines after MIXTURE, up to the first blank line.
        For r = MixtureLine + 1 To NLines - 1
            If strLines(r) <> "" Then NMix = NMix + 1
            If strLines(r) = "" Then Exit For
        Next r
        ReDim aMixtureGenotypes(NMix - 1, NLoci - 1, 1)
        ReDim aMixtureIDs(NMix)
        For Individual = 0 To NMix - 1
            strLine = strLines(MixtureLine + 1 + Individual)
            ' The first token is the sample ID; after it comes one genotype token per used locus,
            ' in locus order, and loci with UseLocus False are not read from the line and keep 0
            ' in both copies.
            Strings_GetNextString(strLine, strSampleID, "TAB", "COMMA", "SPACE", "", "", "")
            aMixtureIDs(Individual) = strSampleID
            For Locus = 0 To NLoci - 1
                If UseLocus(Locus) = False Then Continue For
                Strings_GetNextString(strLine, strGenotype, "SPACE", "TAB", "", "", "", "")
                If strGenotype = "" Then
                    MessageBox.Show("Problem reading data in the GENEPOP mixture file." & vbCrLf & "Data seems to be missing." & vbCrLf & vbCrLf & _
                                    "Sample ID: " & strSampleID & vbCrLf & _
                                    "Sample #:  " & CStr(Individual + 1) & vbCrLf & _
                                    "Line #:    " & CStr(MixtureLine + 1 + Individual) & vbCrLf & _
                                    "Locus ID:  " & LocusIDs(Locus) & vbCrLf & _
                                    "Locus #:   " & CStr(Locus + 1), "Genetic Mixture Analysis", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If
                ' A GENEPOP genotype is two allele codes of equal width; for example, "120124"
                ' splits into "120" and "124", and "0910" into "09" and "10".
                Select Case Len(strGenotype)
                    Case 4
                        strAllele0 = Left(strGenotype, 2)
                        strAllele1 = Right(strGenotype, 2)
                    Case 6
                        strAllele0 = Left(strGenotype, 3)
                        strAllele1 = Right(strGenotype, 3)
                    Case Else
                        MessageBox.Show("Problem reading data in the GENEPOP mixture file." & vbCrLf & "Genotype does not seem to be 4 or 6 characters." & vbCrLf & vbCrLf & _
                                        "Sample ID: " & strSampleID & vbCrLf & _
                                        "Sample #:  " & CStr(Individual + 1) & vbCrLf & _
                                        "Line #:    " & CStr(MixtureLine + 1 + Individual) & vbCrLf & _
                                        "Locus #:   " & CStr(Locus + 1) & vbCrLf & _
                                        "Locus ID:  " & LocusIDs(Locus) & vbCrLf & _
                                        "Genotype:  " & strGenotype, "Genetic Mixtures Analysis", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Return False
                End Select
                ' An all-zero code means a missing allele and becomes -1 below.
                If strAllele0 = "00" Then strAllele0 = "?"
                If strAllele0 = "000" Then strAllele0 = "?"
                If strAllele1 = "00" Then strAllele1 = "?"
                If strAllele1 = "000" Then strAllele1 = "?"
                ' Up to two leading zeros are removed so that codes match the baseline's allele
                ' IDs; for example, "009" becomes "9" and "09" becomes "9".
                If Left(strAllele0, 1) = "0" Then strAllele0 = Right(strAllele0, strAllele0.Length - 1)
                If Left(strAllele0, 1) = "0" Then strAllele0 = Right(strAllele0, strAllele0.Length - 1)
                If Left(strAllele1, 1) = "0" Then strAllele1 = Right(strAllele1, strAllele1.Length - 1)
                If Left(strAllele1, 1) = "0" Then strAllele1 = Right(strAllele1, strAllele1.Length - 1)
                ' AlleleNumber turns the allele ID at this locus into its position in AlleleIDs.
                If strAllele0 <> "?" Then Allele0 = AlleleNumber(Locus, strAllele0, True)
                If strAllele0 = "?" Then Allele0 = -1
                If strAllele1 <> "?" Then Allele1 = AlleleNumber(Locus, strAllele1, True)
                If strAllele1 = "?" Then Allele1 = -1
                aMixtureGenotypes(Individual, Locus, 0) = Allele0
                aMixtureGenotypes(Individual, Locus, 1) = Allele1
            Next Locus
        Next Individual

        With Me
            .NMixture = NMix
            .MixtureIDs = aMixtureIDs
            .MixtureGenotypes = aMixtureGenotypes
            .MixtureID = strTitle
            .NReportingUnits = aNReportingUnits
            .ReportingUnitNames = aReportingUnitNames
            .NPopsPerReportingUnit = aNPopsPerReportingUnit
            .PopsInReportingUnits = aPopsInReportingUnits
        End With
        ' Genotypes are stored before sorting because the sort renumbers MixtureGenotypes together
        ' with AlleleIDs and AlleleCounts.
        SortAlleleIDsBaselineMixture()
        Return True
    End Function

    ''' <summary>
    ''' Reads a mixture file with the same keyword sections as the GENEPOP reader, but individuals
    ''' carry no IDs and are named "ind-1", "ind-2" and so on. Each genotype token gives one digit
    ''' per baseline allele at that locus, in AlleleIDs order, counting the copies the individual
    ''' carries.
    ''' </summary>
    Function OpenMixtureSPAM(ByVal strPath As String) As Boolean
        Dim a As Integer
        Dim b As Integer
        Dim BaselineLine As Integer
        Dim blnSucceeded As Boolean
        Dim blnBaseline As Boolean
        Dim blnLoci As Boolean
        Dim blnMixture As Boolean
        Dim blnReportingUnits As Boolean
        Dim strLines() As String
        Dim LociLine As Integer
        Dim NPopsPerRUMax As Integer
        Dim MixtureLine As Integer
        Dim NMix As Integer
        Dim aNPopsPerReportingUnit() As Integer
        Dim aNReportingUnits As Integer
        Dim aPopsInReportingUnits(,) As Integer
        Dim aReportingUnitNames() As String
        Dim ReportingUnitsLine As Integer
        Dim strPopName As String
        Dim strGenotype As String
        Dim strTitle As String
        Dim strRUName As String
        Dim PopIndex As Integer
        Dim Individual As Integer
        Dim r As Integer
        Dim Locus As Integer
        Dim LocusIndex As Integer
        Dim aMixtureGenotypes(,,) As Integer
        Dim aMixtureIDs() As String
        Dim NLines As Integer
        Dim NPopsInRU As Integer
        Dim Pop As Integer
        Dim RU As Integer
        Dim NAllelesPresent As Integer
        Dim strFileName As String
        Dim strLine As String

        If strPath = "" Then
            Files_ReadArrayFromTextFileSelectedByUser("GENEPOP Mixture (*.*)|*.*", strPath, strLines, blnSucceeded)
            If blnSucceeded = False Then Return False
        End If
        If Not strPath = "" AndAlso Not Files_ReadArrayFromFilePath(strPath, strLines) Then
            Return False
        End If

        strFileName = Strings_FileNameFromPath(strPath)
        NLines = strLines.Length
        For r = 0 To NLines - 1
            strLines(r) = Strings_StringWithoutJunk(strLines(r), "SPACE", "TAB", "COMMA", "", "", "")
        Next r

        'title
        For r = 0 To NLines - 1
            If strLines(r) = "TITLE" Then
                strTitle = strLines(r + 1)
                strTitle = Strings_StringWithoutJunk(strTitle, "QUOTE", "", "", "", "", "")
                Exit For
            End If
        Next r
        If strTitle = "" Then strTitle = strFileName

        'loci used
        For r = 0 To NLines - 1
            If strLines(r) = "LOCI" Then
                LociLine = r
                blnLoci = True
                Exit For
            End If
        Next r
        If blnLoci = True Then
            r = LociLine
            ReDim UseLocus(NLoci - 1)
            Do
                r = r + 1
                strLine = strLines(r)
                If strLine = "" Then Exit Do
                LocusIndex = Array.IndexOf(LocusIDs, strLine)
                If LocusIndex = -1 Then
                    MessageBox.Show("The mixture file appears to have a locus not found in the baseline file. The offending locus is: " & strLine & ".", "GSI Utilities", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If
                UseLocus(LocusIndex) = True
            Loop
        End If
        If blnLoci = False Then
            ReDim UseLocus(NLoci - 1)
            For Locus = 0 To NLoci - 1
                UseLocus(Locus) = True
            Next Locus
        End If

        'populations of the baseline used
        For r = 0 To NLines - 1
            If strLines(r) = "BASELINE" Then
                BaselineLine = r
                blnBaseline = True
                Exit For
            End If
        Next r
        If blnBaseline = False Then
            ReDim UsePop(NPops - 1)
            For Pop = 0 To NPops - 1
                UsePop(Pop) = True
            Next Pop
        End If
        If blnBaseline = True Then
            r = BaselineLine
            ReDim UsePop(NPops - 1)
            Do
                r = r + 1
                strLine = strLines(r)
                If strLine = "" Then Exit Do
                PopIndex = Array.IndexOf(PopNames, strLine)
                If PopIndex = -1 Then
                    MessageBox.Show("The mixture file appears to have a population not found in the baseline file. The offending population is: " & strLine & ".", "Genetic Mixture Analysis", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If
                UsePop(PopIndex) = True
            Loop
        End If

        'reporting units
        For r = 0 To NLines - 1
            If strLines(r) = "REPORTINGUNITS" Then
                ReportingUnitsLine = r
                blnReportingUnits = True
                Exit For
            End If
        Next r
        If blnReportingUnits = True Then
            For r = ReportingUnitsLine + 1 To NLines - 1
                If strLines(r) <> "" Then aNReportingUnits = aNReportingUnits + 1
                If strLines(r) = "" Then Exit For
            Next r
            aNPopsPerReportingUnit = New Integer(999) {}
            ReDim aReportingUnitNames(aNReportingUnits - 1)
            ReDim aPopsInReportingUnits(aNReportingUnits - 1, 999)
            For RU = 0 To aNReportingUnits - 1
                strLine = strLines(ReportingUnitsLine + 1 + RU)
                Strings_GetNextString(strLine, strRUName, "SPACE", "TAB", "COMMA", "", "", "")
                aReportingUnitNames(RU) = strRUName
                PopIndex = Array.IndexOf(PopNames, strRUName)
                If PopIndex > -1 Then
                    aNPopsPerReportingUnit(RU) = 1
                    aPopsInReportingUnits(RU, 0) = PopIndex
                    If NPopsPerRUMax < 1 Then NPopsPerRUMax = 1
                End If
                If PopIndex = -1 Then
                    NPopsInRU = 0
                    Do
                        NPopsInRU = NPopsInRU + 1
                        Strings_GetNextString(strLine, strPopName, "SPACE", "TAB", "COMMA", "", "", "")
                        PopIndex = Array.IndexOf(PopNames, strPopName)
                        If PopIndex = -1 Then
                            MessageBox.Show("Problem reading samples present in Reporting Unit: " & strRUName & ". Population " & strPopName & " is  not found in the baseline file.", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Return False
                        End If
                        aPopsInReportingUnits(RU, NPopsInRU - 1) = PopIndex
                    Loop While strLine <> ""
                    aNPopsPerReportingUnit(RU) = NPopsInRU
                    If NPopsInRU > NPopsPerRUMax Then NPopsPerRUMax = NPopsInRU
                End If
            Next RU
            ReDim Preserve aPopsInReportingUnits(aNReportingUnits - 1, NPopsPerRUMax - 1)
            ReDim Preserve aNPopsPerReportingUnit(aNReportingUnits - 1)
        End If

        'mixture genotypes
        For r = 0 To NLines - 1
            If strLines(r) = "MIXTURE" Then
                MixtureLine = r
                blnMixture = True
                Exit For
            End If
        Next r
        If blnMixture = False Then
            MessageBox.Show("Can't find 'MIXTURE' header in text file.", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If

        For r = MixtureLine + 1 To NLines - 1
            If strLines(r) <> "" Then NMix = NMix + 1
            If strLines(r) = "" Then Exit For
        Next r
        ' Every entry starts at -1, so loci with UseLocus False and alleles not read remain
        ' missing.
        ReDim aMixtureGenotypes(NMix - 1, NLoci - 1, 1)
        For Individual = 0 To NMix - 1
            For Locus = 0 To NLoci - 1
                aMixtureGenotypes(Individual, Locus, 0) = -1
                aMixtureGenotypes(Individual, Locus, 1) = -1
            Next Locus
        Next Individual
        For Individual = 0 To NMix - 1
            strLine = strLines(MixtureLine + 1 + Individual)
            For Locus = 0 To NLoci - 1
                If UseLocus(Locus) = True Then
                    Strings_GetNextString(strLine, strGenotype, "SPACE", "TAB", "", "", "", "")
                    'each character gives the number of copies of the allele at that position
                    NAllelesPresent = 0
                    ' Each pass reads the first character and then drops it, so a counts positions
                    ' from 1 and b is the zero-based allele index. For example, "0110" gives
                    ' alleles 1 and 2, "0200" gives 1 twice, "0100" gives 1 with the second copy
                    ' missing, and "0000" gives both missing.
                    For a = 1 To strGenotype.Length
                        b = a - 1
                        ' A "1" fills the first empty copy slot; a third copy, or a nonzero digit
                        ' past the baseline's allele count for this locus, stops the read.
                        If Left(strGenotype, 1) = "1" Then
                            NAllelesPresent = NAllelesPresent + 1
                            If NAllelesPresent = 1 Then aMixtureGenotypes(Individual, Locus, 0) = b
                            If NAllelesPresent = 2 Then aMixtureGenotypes(Individual, Locus, 1) = b
                            If NAllelesPresent > 2 Then
                                MessageBox.Show("Problem reading individual #" & CStr(Individual + 1) & " in mixture file. There appears to be more more than two alleles.", "Genetic Mixture Analysis", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                Return False
                            End If
                            If a > NAlleles(Locus) Then
                                MessageBox.Show("Problem reading individual #" & CStr(Individual + 1) & " in the mixture file. This individual appears to have allele #" & CStr(a) & ", and the baseline only has " & CStr(NAlleles(Locus)) & " in it.", "Genetic Mixture Analysis", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                Return False
                            End If
                        End If
                        ' A "2" fills both copies when it is the first nonzero digit, and any
                        ' earlier copy makes the total exceed two and stops the read; digits other
                        ' than 0, 1 and 2 are ignored.
                        If Left(strGenotype, 1) = "2" Then
                            NAllelesPresent = NAllelesPresent + 2
                            If NAllelesPresent = 2 Then
                                aMixtureGenotypes(Individual, Locus, 0) = b
                                aMixtureGenotypes(Individual, Locus, 1) = b
                            End If
                            If NAllelesPresent > 2 Then
                                MessageBox.Show("Problem reading individual #" & CStr(Individual + 1) & " in mixture file. There appears to be more more than two alleles.", "Genetic Mixture Analysis", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                Return False
                            End If
                            If a > NAlleles(Locus) Then
                                MessageBox.Show("Problem reading individual #" & CStr(Individual + 1) & " in the mixture file. This individual appears to have allele #" & CStr(a) & ", and the baseline only has " & CStr(NAlleles(Locus)) & " in it.", "Genetic Mixture Analysis", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                Return False
                            End If
                        End If
                        strGenotype = Right(strGenotype, strGenotype.Length - 1)
                    Next a
                    If NAllelesPresent = 0 Then
                        aMixtureGenotypes(Individual, Locus, 0) = -1
                        aMixtureGenotypes(Individual, Locus, 1) = -1
                    End If
                    If NAllelesPresent = 1 Then aMixtureGenotypes(Individual, Locus, 1) = -1
                End If
            Next Locus
        Next Individual
        ReDim aMixtureIDs(NMix - 1)
        For Individual = 0 To NMix - 1
            aMixtureIDs(Individual) = "ind-" & CStr(Individual + 1)
        Next Individual

        With Me
            .NMixture = NMix
            .MixtureGenotypes = aMixtureGenotypes
            .MixtureID = strTitle
            .MixtureIDs = aMixtureIDs
            .NReportingUnits = aNReportingUnits
            .ReportingUnitNames = aReportingUnitNames
            .NPopsPerReportingUnit = aNPopsPerReportingUnit
            .PopsInReportingUnits = aPopsInReportingUnits
            ' Sorting renumbers the genotypes stored above along with the allele IDs.
            .SortAlleleIDs()
        End With
        Return True
    End Function

    Public Property MixtureGenotypes() As Integer(,,)
        Get
            Return Me.mMixtureGenotypes
        End Get
        Set(ByVal value As Integer(,,))
            Me.mMixtureGenotypes = value
        End Set
    End Property

    'NOT TESTED OR FUNCTIONAL
    Sub NewBaselineMixtureCoalescent(ByRef EvoHist As EvoHist, ByRef PParametric() As Double, ByRef SampleSizes() As Integer, Optional ByVal mmNMixture As Integer = 0)
        Dim TreesPerLocus As Integer = 100
        Dim NPopsInHistory As Integer
        Dim NLociInHistory As Integer
        Dim NMixtureFromPop() As Integer
        Dim NSamplesToAdd() As Integer
        Dim NewSampleSizes() As Integer
        Dim NIndividualsAllocate As Integer
        Dim StockID() As Integer
        Dim blnInBaseline() As Boolean
        Dim SampleNumber As Integer
        Dim SampleStart As Integer
        Dim SampleProportions() As Double
        Dim AlleleString() As String
        Dim CoalescentTree As Tree
        Dim Pop As Integer
        Dim a As Integer
        Dim b As Integer
        Dim f As Integer
        Dim i As Integer
        Dim n As Integer
        Dim m As Integer
        Dim First As Integer
        Dim Last As Integer
        Dim SwapIndex As Integer
        Dim NBaseline As Integer

        NPopsInHistory = EvoHist.NPopsPerPeriod(0)
        NLociInHistory = EvoHist.NLoci
        ' Mixture genotypes and baseline counts are allocated here, with room for 256 allele slots
        ' per locus.
        MixtureGenotypes = New Integer(mmNMixture - 1, NLociInHistory - 1, 1) {}
        AlleleCounts = New Integer(NPopsInHistory - 1, NLociInHistory - 1, 255) {}
        ReDim SampleProportions(NPopsInHistory - 1)
        ReDim AlleleString(NPopsInHistory - 1)

        'number of mixture individuals from each population
        NMixtureFromPop = RandomNumbersMultinomialCounts(PParametric, mmNMixture)
        For Pop = 0 To NPopsInHistory - 1
            SampleProportions(Pop) = NMixtureFromPop(Pop) / mmNMixture
        Next Pop

        ' Raises an error when TreesPerLocus is zero.
        If TreesPerLocus = 0 Then Err.Raise(9999)

        ReDim NSamplesToAdd(NPopsInHistory - 1)
        ' Pads each sample to TreesPerLocus genes; a sample of 60 gets 40 added, while a sample of
        ' 150 gets none.
        For Pop = 0 To NPops - 1
            If SampleSizes(Pop) < TreesPerLocus Then
                NSamplesToAdd(Pop) = TreesPerLocus - SampleSizes(Pop)
            End If
        Next Pop
        ReDim NewSampleSizes(NPopsInHistory - 1)
        For Pop = 0 To NPopsInHistory - 1
            ' Continuing the example, 60 baseline genes, 40 padding genes and 5 mixture
            ' individuals give 60 + 40 + 10 = 110 genes for that population.
            NewSampleSizes(Pop) = SampleSizes(Pop) + NSamplesToAdd(Pop) + 2 * NMixtureFromPop(Pop)
            NIndividualsAllocate = NIndividualsAllocate + NewSampleSizes(Pop)
        Next Pop
        EvoHist.NSampleGenes = NewSampleSizes
        ReDim StockID(NIndividualsAllocate - 1)
        ReDim blnInBaseline(NIndividualsAllocate - 1)

        'stock of each gene: population number for the baseline, -1 for added samples, 999 for the mixture
        SampleNumber = 0
        SampleStart = 0
        For Pop = 0 To NPops - 1
            For a = 0 To SampleSizes(Pop) - 1
                StockID(SampleNumber) = Pop
                SampleNumber = SampleNumber + 1
            Next a
            For b = 1 To NSamplesToAdd(Pop)
                StockID(SampleNumber) = -1
                SampleNumber = SampleNumber + 1
            Next b
            For f = 1 To 2 * NMixtureFromPop(Pop)
                StockID(SampleNumber) = 999
                SampleNumber = SampleNumber + 1
            Next f
            'shuffle the genes of this population
            First = SampleStart
            Last = SampleStart + NewSampleSizes(Pop) - 1
            For i = First To Last
                SwapIndex = RandomInteger(First, Last)
                SwapIntegers(StockID(i), StockID(SwapIndex))
            Next i
            ' The first TreesPerLocus non-mixture genes in the shuffled block are flagged in
            ' blnInBaseline.
            NBaseline = 0
            For n = First To Last
                If StockID(n) <> 999 Then
                    NBaseline = NBaseline + 1
                    blnInBaseline(n) = True
                    If NBaseline = TreesPerLocus Then Exit For
                End If
            Next n
            SampleStart = SampleStart + NewSampleSizes(Pop)
        Next Pop

        For m = 0 To NLociInHistory - 1
            CoalescentTree = New Tree
            CoalescentTree.NewCoalescentTree(EvoHist)
            ' MutationModel values 0 to 3 choose among four mutation routines; the two K variants
            ' receive u converted to an integer.
            If EvoHist.MutationModel = 0 Then CoalescentTree.MutateIAM(EvoHist.u)
            If EvoHist.MutationModel = 1 Then CoalescentTree.MutateSSM(EvoHist.u)
            If EvoHist.MutationModel = 2 Then CoalescentTree.MutateK_IAM(CInt(EvoHist.u), Nothing)
            If EvoHist.MutationModel = 3 Then CoalescentTree.MutateK_SSM(CInt(EvoHist.u), Nothing)
            CoalescentTree.RenumberTreeTips()
            AddTreeTipsToBaselineAndMixture(CoalescentTree, m, StockID)
        Next m

        With Me
            .mNPops = NPopsInHistory
            .mNLoci = NLoci
            .MixtureProportionsParametric = PParametric
            .MixtureProportionsSample = SampleProportions
        End With
    End Sub

    ''' <summary>
    ''' Gives each tip's allele to its stock: -1 genes are dropped, 999 genes fill mixture genotypes
    ''' in tip order, and any other value adds one to that population's count. Tips are read in
    ''' pairs 2*TIP and 2*TIP + 1.
    ''' </summary>
    Private Sub AddTreeTipsToBaselineAndMixture(ByRef tree As Tree, ByVal locus As Integer, ByRef StockID() As Integer)
        Dim blnFirstGenotype As Boolean = True         'alternates between the first and second allele of a mixture genotype
        Dim a As Integer
        Dim b As Integer
        Dim GeneticIDs() As Integer = tree.GeneticIDs
        Dim TIP As Integer
        Dim k As Integer
        ' A binary tree with T tips has 2T - 1 nodes, so (NNodes + 1)/2 is the tip count and
        ' dividing by 4 gives the number of tip pairs; for example, 399 nodes give 200 tips and
        ' 100 pairs.
        Dim NIndividuals As Integer = CInt((tree.NNodes + 1) / 4)
        Dim h As Integer
        Dim Pi As Integer, Pj As Integer 'Pi and Pj are tips in baseline array
        Dim StockI As Integer, StockJ As Integer

        blnFirstGenotype = True

        For TIP = 0 To NIndividuals - 1
            'copy two alleles from each tip into allele array
            Pi = 2 * TIP
            Pj = 2 * TIP + 1

            ' Tip genetic IDs are converted to allele positions at this locus before being stored.
            a = AlleleNumber(locus, CStr(GeneticIDs(Pi)), True)
            b = AlleleNumber(locus, CStr(GeneticIDs(Pj)), True)

            StockI = StockID(Pi)
            StockJ = StockID(Pj)

            If StockI <> -1 Then
                If StockI = 999 Then
                    'copy allele to mixture
                    h = h + 1
                    k = CInt(Int((h - 1) / 2))
                    If blnFirstGenotype = True Then MixtureGenotypes(k, locus, 0) = a
                    If blnFirstGenotype = False Then MixtureGenotypes(k, locus, 1) = a
                    blnFirstGenotype = Not blnFirstGenotype
                Else
                    'copy allele to baseline
                    AlleleCounts(StockI, locus, a) += 1
                End If
            End If

            If StockJ <> -1 Then
                If StockJ = 999 Then
                    h = h + 1
                    k = CInt(Int((h - 1) / 2))
                    If blnFirstGenotype = True Then MixtureGenotypes(k, locus, 0) = b
                    If blnFirstGenotype = False Then MixtureGenotypes(k, locus, 1) = b
                    blnFirstGenotype = Not blnFirstGenotype
                Else
                    AlleleCounts(StockJ, locus, b) += 1
                End If
            End If
        Next TIP
    End Sub

    Sub SortAlleleIDsBaselineMixture()
        'generates new AlleleIDs(), AlleleCounts() and MixtureGenotypes()
        'with the alleles in sorted order

        Dim OldAlleleIDs(,) As Integer
        Dim ArrayNAlleles() As Integer
        Dim OldNLoci As Integer
        Dim l As Integer
        Dim a As Integer

        ' NAlleles and AlleleIDs are read once here and checked locus by locus.
        OldNLoci = NLoci
        ArrayNAlleles = NAlleles
        OldAlleleIDs = AlleleIDs
        Dim blnNotNumeric As Boolean
        ' Stays True while every checked ID is numeric, which selects the integer sort; a False
        ' value selects the string sort.
        blnNotNumeric = True
        For l = 0 To OldNLoci - 1
            For a = 0 To ArrayNAlleles(l) - 1
                If Not IsNumeric(OldAlleleIDs(l, a)) Then
                    blnNotNumeric = False
                    Exit For
                End If
            Next a
            If blnNotNumeric = False Then Exit For
        Next l

        If blnNotNumeric = True Then
            SortAlleleIDsInBaselineMixtureIntegers()
        Else
            SortAlleleIDsStrings()
        End If
    End Sub

    ''' <summary>
    ''' Sorts each locus's allele IDs into ascending order and moves the counts and renumbers the
    ''' mixture genotypes to match, keeping -1 as missing. For example, IDs [124, 120, 130] give
    ''' sort_index [1, 0, 2], so the new IDs are [120, 124, 130], and a genotype (0, 2), meaning
    ''' 124/130, becomes (1, 2).
    ''' </summary>
    Sub SortAlleleIDsInBaselineMixtureIntegers()
        Dim NewAlleleIDs(,) As Integer
        Dim NewAlleleCounts(,,) As Integer
        Dim NewMixtureGenotypes(,,) As Integer
        Dim NewAlleleIndex() As Integer
        Dim alleleNumOld As Integer      'Allele ID before sorting
        Dim alleleNumNew As Integer      'Allele Index After Sorting        
        Dim sort_index() As Integer
        Dim tempAlleleIDsIntoLocus() As Integer
        Dim l As Integer
        Dim a As Integer
        Dim p As Integer
        Dim i As Integer

        'a temp array is filled with the allele IDs of each locus and sorted
        'together with an index array, then the allele IDs, allele counts and
        'mixture genotypes are rearranged in the same order

        NewAlleleIDs = New Integer(NLoci - 1, MaxNAlleles - 1) {}
        NewAlleleCounts = New Integer(NPops - 1, NLoci - 1, MaxNAlleles - 1) {}
        NewMixtureGenotypes = New Integer(NMixture - 1, NLoci - 1, 1) {}

        For l = 0 To NLoci - 1
            ReDim NewAlleleIndex(NAlleles(l) - 1)
            ReDim sort_index(NAlleles(l) - 1)
            ReDim tempAlleleIDsIntoLocus(NAlleles(l) - 1)
            For a = 0 To NAlleles(l) - 1
                tempAlleleIDsIntoLocus(a) = AlleleIDs(l, a)
                sort_index(a) = a
            Next a
            ' sort_index ends up holding, for each sorted position, the allele's old position.
            ParallelBubbleSort(sort_index, tempAlleleIDsIntoLocus)

            ' The sorted ID list is the lookup table for mapping old positions to new ones.
            Array.Sort(tempAlleleIDsIntoLocus)
            For a = 0 To NAlleles(l) - 1
                alleleNumOld = AlleleIDs(l, a)
                ' NewAlleleIndex(old position) gives the new position; an ID occurring twice at a
                ' locus would map both copies to its first position.
                NewAlleleIndex(a) = Array.IndexOf(tempAlleleIDsIntoLocus, alleleNumOld)
            Next a
            For a = 0 To NAlleles(l) - 1
                alleleNumNew = sort_index(a)
                NewAlleleIDs(l, a) = AlleleIDs(l, alleleNumNew)
            Next a
            For a = 0 To NAlleles(l) - 1
                For p = 0 To NPops - 1
                    alleleNumNew = sort_index(a)
                    NewAlleleCounts(p, l, a) = AlleleCounts(p, l, alleleNumNew)
                Next p
            Next a

            'renumber the alleles of the mixture genotypes
            If NMixture > 0 Then
                For i = 0 To NMixture - 1
                    a = MixtureGenotypes(i, l, 0)
                    If a = -1 Then
                        alleleNumNew = -1
                    Else
                        alleleNumNew = NewAlleleIndex(a)
                    End If
                    NewMixtureGenotypes(i, l, 0) = alleleNumNew
                    a = MixtureGenotypes(i, l, 1)
                    If a = -1 Then
                        alleleNumNew = -1
                    Else
                        alleleNumNew = NewAlleleIndex(a)
                    End If
                    NewMixtureGenotypes(i, l, 1) = alleleNumNew
                Next i
            End If
        Next l
        AlleleIDs = NewAlleleIDs
        AlleleCounts = NewAlleleCounts
        MixtureGenotypes = NewMixtureGenotypes
        ' Cached allele frequencies and global counts are marked stale, because their allele
        ' positions no longer match the new order.
        mblnCalculatedAlleleFrequencies = False
        mblnCalculatedAlleleCountsGlobal = False
    End Sub

    Sub SortAlleleIDsStrings()

    End Sub

End Class
