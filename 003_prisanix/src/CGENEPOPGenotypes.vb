' Reads a GENEPOP-style text file into arrays of genotypes, then derives per-population allele
' counts, sample sizes and frequencies and renders them as text tables. ReadGENEPOPFile must run
' first. It fills this class's arrays and the locus and allele data held in CGenotypeData (mID,
' mLocusIDs, mNLoci, mNAlleles, mAlleleIDs, mMaxNAlleles), and it clears the cached text. After
' reading, each stored allele is its zero-based position in the sorted allele list of its locus,
' or -1 for missing. AlleleCountsToString and the padded-ID properties build their text on first
' use and keep it until the next read; GenotypesToString maps stored positions back to allele IDs.
Imports System.Text
Imports System.Windows.Forms

Public Class CGENEPOPGenotypes
    Inherits CGenotypeData
    ''' <summary>
    ''' Population names taken from each POP line or the line after it; the index matches the first
    ''' dimension of the genotype and count arrays.
    ''' </summary>
    Private mPopIDs() As String
    ''' <summary>
    ''' Filled on first access to PopIDsPadded and set to Nothing by each read so it is rebuilt from
    ''' new data.
    ''' </summary>
    Private mPopIDsPadded() As String
    Private mstrFileName As String
    Private mNPops As Integer
    ''' <summary>
    ''' Individuals per population: each non-POP line after a POP line adds one to the current
    ''' population.
    ''' </summary>
    Private mNIndsPerPop() As Integer
    ''' <summary>
    ''' Indexed (pop, ind); the second dimension is sized by the largest population, so slots past
    ''' NIndsPerPop(pop) stay Nothing in smaller populations.
    ''' </summary>
    Private mIndIDs(,) As String
    Private mIndIDsPadded(,) As String
    ''' <summary>
    ''' Count divided by sample size for each (pop, locus, allele position); the sample size counts
    ''' gene copies, so 3 fully typed individuals give a denominator of 6.
    ''' </summary>
    Private mAlleleFrequencies(,,) As Double
    Private mAlleleCounts(,,) As Integer
    ''' <summary>
    ''' Holds raw allele numbers while parsing, then allele positions in the sorted allele list of
    ''' each locus, with -1 for a missing gene copy.
    ''' </summary>
    Private mGenotypes(,,,) As Integer    'pop, ind, locus, chromsome
    Private mMaxNIndsPerPop As Integer
    ''' <summary>
    ''' Non-missing gene copies per population and locus, two for each fully typed individual.
    ''' </summary>
    Private mSampleSizes(,) As Integer  '(pop,locus)
    ''' <summary>
    ''' Cache for AlleleCountsToString; an empty string means the table has not been built since the
    ''' last read.
    ''' </summary>
    Private mstrAlleleCountsToString As String 'Sun Mar 29 2009

    Public ReadOnly Property FileName() As String
        Get
            Return mstrFileName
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
    ''' <summary>
    ''' Returns the array held by this object, so changes made through it alter this object's
    ''' genotypes without updating counts, frequencies or cached text.
    ''' </summary>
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
    Public ReadOnly Property SampleSizes() As Integer(,)
        Get
            Return mSampleSizes
        End Get
    End Property
    Public ReadOnly Property AlleleFrequencies() As Double(,,)
        Get
            Return mAlleleFrequencies
        End Get
    End Property
    Public ReadOnly Property IndIDs() As String(,)
        Get
            Return mIndIDs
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

    ''' <summary>
    ''' Draws a random individual and uses RandomNumbers.Random01 as the chromosome index, repeating
    ''' until the value is not -1. The loop only exits on a non-missing value, so the population
    ''' needs at least one typed gene copy at the locus. The result is an allele position, not an
    ''' allele ID.
    ''' </summary>
    Public Function RandomlySelectedAllele(ByVal pop As Integer, ByVal locus As Integer) As Integer
        'OCT 30, 2002
        'randomly selects an allele from all the individuals in a population
        Dim intAllele As Integer
        Dim intID As Integer

        Do 'until a non-missing allele is selected
            intID = RandomNumbers.RandomInteger(0, NIndsPerPop(pop) - 1)
            intAllele = mGenotypes(pop, intID, locus, RandomNumbers.Random01)
        Loop Until intAllele <> -1

        Return intAllele

    End Function
    ''' <summary>
    ''' Works in a fixed order: title, locus names, population boundaries, population IDs, raw
    ''' genotypes, then per-locus renumbering of alleles, counts and frequencies. Each later stage
    ''' indexes arrays sized by the earlier ones. Most failures show a message and return False; an
    ''' unreadable genotype token leaves through Exit Function with the default False and partly
    ''' filled arrays.
    ''' </summary>
    Public Function ReadGENEPOPFile(Optional ByVal strPath As String = "") As Boolean
        Dim blnItWorked As Boolean
        Dim strarrData(0) As String  'array for genotypes data file

        Try

            ' An empty path hands file selection to the user through FileProcedures; any other
            ' path is read directly.
            If strPath = "" Then
                FileProcedures.Files_ReadArrayFromTextFileSelectedByUser("GENEPOP (*.*)|*.*", strPath, strarrData, blnItWorked)
                If blnItWorked = False Then Return False
            Else
                If Not FileProcedures.Files_ReadArrayFromFilePath(strPath, strarrData) Then
                    Return False
                End If
            End If

        Catch ex As System.Exception
            MessageBox.Show("Unable to open the file.", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

        Try
            ' Only the name part of the path is kept; if it cannot be taken, a message is shown
            ' and reading goes on.
            mstrFileName = My.Computer.FileSystem.GetName(strPath)
        Catch
            MessageBox.Show("error reading file path: ." & strPath)
        End Try

        'Remove blank lines
        FileProcedures.Files_RemoveBlankLinesFromArray(strarrData)

        'Check that the file is not empty
        Dim intNLines As Integer
        ' Counted after blank lines are removed, so every index below refers to non-blank lines
        ' only.
        intNLines = strarrData.Length

        If intNLines = 0 Then

            MessageBox.Show("The file seems to be empty.", "", MessageBoxButtons.OK, MessageBoxIcon.Error)

            Return False

        Else
            Try
                ' The first non-blank line is taken as the title.
                mID = strarrData(0)  'ID is first line
            Catch
                MessageBox.Show("There was an error reading the title.", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End Try
        End If

        Dim intFirstPopLine As Integer

        'find the first pop
        Dim i As Integer
        ' Matches any line whose first three letters are POP in any case, e.g. "Pop", "POP 1" or
        ' "population".
        For i = 0 To intNLines - 1
            If UCase(Left(strarrData(i), 3)) = "POP" Then
                intFirstPopLine = i
                Exit For
            End If
        Next

        'check to see if the first pop line was found
        If intFirstPopLine = Nothing Then
            ' intFirstPopLine stays 0 when no POP line exists, and 0 equals Nothing for an
            ' Integer, so a POP line at index 0 is rejected the same way.
            MessageBox.Show("The first population could not be found; or it was on the very first line of the file.", " ", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        'the locus id's should be above here
        Dim j As Integer  'counter

        Try
            ' A POP line at index 2 leaves one line between title and POP, read as a
            ' comma-separated locus list: "L1, L2,<tab>L3" gives three names trimmed of tabs and
            ' spaces.
            If intFirstPopLine = 2 Then
                'then there is one line with the locus IDs in it.
                'get locus names
                mLocusIDs = strarrData(1).Split(",")
                mNLoci = mLocusIDs.Length

                For j = 0 To mNLoci - 1
                    mLocusIDs(j) = mLocusIDs(j).Trim(Chr(9), " ")
                Next
            End If

            ' Otherwise every line from index 1 up to the POP line is one locus name, used
            ' untrimmed; a POP line at index 5 gives 4 loci.
            If intFirstPopLine > 2 Then
                'then the loci are on several rows
                mNLoci = intFirstPopLine - 1
                ReDim mLocusIDs(mNLoci - 1)
                For j = 0 To mNLoci - 1
                    mLocusIDs(j) = strarrData(j + 1)
                Next
            End If
        Catch
            MessageBox.Show("Error reading locus names.", " ", MessageBoxButtons.OK, MessageBoxIcon.Warning)

            Return False
        End Try

        If mNLoci = 0 Then
            MessageBox.Show("No loci were found.", "", MessageBoxButtons.OK, MessageBoxIcon.Error)

            Return False
        End If

        ' One counter per locus, increased each time a new allele number appears at that locus.
        ReDim mNAlleles(mNLoci - 1)   'will count the number of alleles per locus

        'count the number of populations in the file
        Dim intLineNumber As Integer
        ' Room for 1000 populations before ReDim Preserve trims the arrays; a 1001st POP line goes
        ' out of range and the Catch below reports it.
        Dim intaPopLines(999) As Integer	'records the line numbers of where the populations start
        ReDim mNIndsPerPop(999)  'array for number of individuals per population
        ' A file read into an object that held another starts its counts, maxima and cached text
        ' afresh.
        mNPops = 0
        mMaxNIndsPerPop = 0
        mMaxNAlleles = 0
        mstrAlleleCountsToString = ""
        mPopIDsPadded = Nothing
        mIndIDsPadded = Nothing

        Try
            ' Counting starts at the first POP line, so mNPops is at least 1 before any individual
            ' line is counted.
            For intLineNumber = intFirstPopLine To intNLines - 1
                If UCase(Left(strarrData(intLineNumber), 3)) = "POP" Then
                    mNPops = mNPops + 1
                    intaPopLines(mNPops - 1) = intLineNumber
                Else
                    mNIndsPerPop(mNPops - 1) = mNIndsPerPop(mNPops - 1) + 1
                End If
            Next
        Catch
            MessageBox.Show("Error counting the number of populations/samples in the file.", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

        ReDim Preserve intaPopLines(mNPops - 1)
        ReDim Preserve mNIndsPerPop(mNPops - 1)

        ReDim mPopIDs(mNPops - 1)    'redimension the pop id array

        If mNPops = 0 Then
            MessageBox.Show("No populations were found.", "Subroutine: Open GENEPOP File", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        'read the population IDs array
        Dim intLineNo As Integer  '
        Dim strPopID As String
        Dim strTemp As String 'strPopIDLine
        Dim intPopCount As Integer 'intPopNumber

        Try
            For intPopCount = 0 To mNPops - 1
                intLineNo = intaPopLines(intPopCount)
                strTemp = strarrData(intLineNo)
                ' A POP line with more text uses the rest as the ID, trimmed of spaces, tabs, line
                ' breaks and colons, so "Pop: North" gives "North".
                If Len(strTemp) > 3 Then
                    'cases 1, 2, 3: e.g., "pop Loc A"
                    strPopID = Right(strTemp, Len(strTemp) - 3)
                    strPopID = strPopID.Trim(" ", Chr(9), Chr(10), Chr(13), ":")
                Else
                    ' A bare POP line takes its ID from the next line, so a bare POP on the last
                    ' line raises an index error caught below. A next line that starts with a
                    ' comma has no name and gets a numbered ID, e.g. "Pop-3" for the third
                    ' population.
                    strTemp = strarrData(intLineNo + 1)
                    'cases 4, 5, 6,
                    If Left(strTemp, 1) = "," Then
                        'case 4: e.g., "Pop" -> no comma, no id
                        'case 5: e.g., "Pop" -> no comma, but there is an id
                        strPopID = "Pop-" & intPopCount + 1
                    Else
                        ' Otherwise the text Strings_GetNextString returns for a COMMA delimiter,
                        ' trimmed of spaces, commas, tabs and line breaks, becomes the ID.
                        Strings_GetNextString(strTemp, strPopID, "COMMA", "", "", "", "", "")
                        'case 6: e.g., "Pop" -> has comma, and maybe
                        ' there is, or was an ID, but we do not take it.
                        strPopID = strPopID.Trim(" ", ",", Chr(9), Chr(13), Chr(10))
                    End If
                End If
                mPopIDs(intPopCount) = strPopID
            Next
        Catch
            MessageBox.Show("Error reading population names.", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

        'find the max number of individuals
        For intPopCount = 0 To mNPops - 1
            ' The largest population sets the second dimension of mIndIDs and mGenotypes.
            If mNIndsPerPop(intPopCount) > mMaxNIndsPerPop Then mMaxNIndsPerPop = mNIndsPerPop(intPopCount)
        Next

        ' Raw allele numbers index this table directly, so they must lie between 0 and 1004. The
        ' range 1001 to 1004 holds the letters A, C, G and T coded below, and a larger number
        ' raises an index error that is not caught here.
        Dim blnaAlleleExists(mNLoci - 1, 1004) As Boolean
        'array of alleles with each cell  true or false => allele exists

        ReDim mAlleleIDs(mNLoci - 1, 1004)
        'array of allele names

        ReDim mIndIDs(mNPops - 1, mMaxNIndsPerPop - 1)
        'array for individual IDs  postion, individual, 

        ReDim mGenotypes(mNPops - 1, mMaxNIndsPerPop - 1, mNLoci - 1, 1)
        'multidimensional array for genotypes pop, individual id, locus, chromosome or gene type. These are zero-adjusted 

        Dim intPop As Integer      'pop number
        Dim intIndInPop As Integer  'individual number within the pop
        Dim intLocus As Integer   'locus

        For intPop = 0 To mNPops - 1

            For intIndInPop = 0 To mNIndsPerPop(intPop) - 1

                Dim introw As Integer
                ' Individual lines follow their POP line directly, so individual k of a population
                ' sits on POP line + k + 1.
                introw = intaPopLines(intPop) + intIndInPop + 1 'the row where the genotype will be

                strTemp = strarrData(introw)

                'individual IDs
                Dim strIndID As String

                ' A line that starts with a comma has no name and gets a zero-based ID such as
                ' "Ind-0". The leading comma, spaces and tabs are stripped so that strTemp starts
                ' with the genotype tokens.
                If Left(strTemp, 1) = "," Then
                    strIndID = "Ind-" & intIndInPop
                    strTemp = strTemp.Trim(" ", Chr(9), ",")
                Else
                    Strings_GetNextString(strTemp, strIndID, "COMMA", "", "", "", "", "")
                    strIndID = strIndID.Trim(" ", Chr(9))
                End If

                mIndIDs(intPop, intIndInPop) = strIndID

                Dim intAllele1 As Integer  'this is the number, not the position!
                Dim intAllele2 As Integer  'this is the number not the position!
                Dim btemp As String 'temp variable for genotype reading

                For intLocus = 0 To mNLoci - 1

                    ' Each locus takes its next token from strTemp, with space or tab as
                    ' delimiter.
                    Strings_GetNextString(strTemp, btemp, "SPACE", "TAB", "", "", "", "")
                    'read the next genotype

                    If btemp.Contains("/") Then
                        'the alleles are already set out in the form "ddd/ddd"
                        Dim intCharPos As Integer
                        Dim strAlleleA As String
                        Dim strAlleleB As String
                        ' In the slash form the text before the slash is allele 1 and the text
                        ' after it is allele 2, so "120/134" gives 120 and 134. Other non-numeric
                        ' text fails the implicit string-to-integer conversion.
                        intCharPos = btemp.IndexOf("/")
                        strAlleleA = Left(btemp, intCharPos)
                        strAlleleB = Right(btemp, btemp.Length - intCharPos - 1)
                        'check for blanks with question marks '?'
                        If strAlleleA = "?" Then
                            intAllele1 = 0
                            intAllele2 = 0
                        Else
                            intAllele1 = strAlleleA
                        End If
                        ' A "?" on either side makes the whole genotype missing.
                        If strAlleleB = "?" Or strAlleleA = "?" Then
                            intAllele2 = 0
                            intAllele1 = 0
                        Else
                            intAllele2 = strAlleleB
                        End If
                    Else
                        'the genotype is made up of character letters, such as AT, or ?T
                        '(for A and T), or digits
                        Select Case Len(btemp) - 2
                            ' The token length picks the layout: 2 characters means one character
                            ' per allele, 4 means two digits each, 6 means three digits each. Here
                            ' letters A, C, G and T in either case become 1001 to 1004, and "?"
                            ' blanks only its own allele, so "aT" gives 1001 and 1004 and "1?"
                            ' gives 1 and 0.
                            Case 0 'e.g., A?
                                Dim strAllele1, strAllele2 As String
                                'get the alleles
                                strAllele1 = Left(btemp, 1)
                                strAllele2 = Right(btemp, 1)
                                'change A/C/G/T to integer values
                                If strAllele1.ToUpper = "A" Then strAllele1 = "1001"
                                If strAllele1.ToUpper = "C" Then strAllele1 = "1002"
                                If strAllele1.ToUpper = "G" Then strAllele1 = "1003"
                                If strAllele1.ToUpper = "T" Then strAllele1 = "1004"
                                If strAllele2.ToUpper = "A" Then strAllele2 = "1001"
                                If strAllele2.ToUpper = "C" Then strAllele2 = "1002"
                                If strAllele2.ToUpper = "G" Then strAllele2 = "1003"
                                If strAllele2.ToUpper = "T" Then strAllele2 = "1004"
                                'check for blanks with question marks '?'
                                If strAllele1 = "?" Then
                                    intAllele1 = 0
                                Else
                                    intAllele1 = strAllele1
                                End If
                                If strAllele2 = "?" Then
                                    intAllele2 = 0
                                Else
                                    intAllele2 = strAllele2
                                End If

                            ' "0102" gives alleles 1 and 2; "0000" gives two zeros, which are
                            ' treated as missing below.
                            Case 2 'e.g.,  0102
                                intAllele1 = Left(btemp, 2)
                                intAllele2 = Right(btemp, 2)
                            ' "120134" gives 120 and 134; "000000" also ends as missing, because 0
                            ' marks a blank.
                            Case 4  'e.g., ??????  or  001002
                                If btemp = "??????" Then
                                    intAllele1 = 0 : intAllele2 = 0
                                Else
                                    intAllele1 = Left(btemp, 3)
                                    intAllele2 = Right(btemp, 3)
                                End If
                            Case Else
                                ' Any other token length shows where reading stopped and ends the
                                ' function with its default False.
                                MessageBox.Show("Problem reading genotype at line " & introw + 1 & vbNewLine & vbNewLine & "Pop number = " & intPop + 1 & vbNewLine & "Pop ID = " & mPopIDs(intPop) & vbNewLine & "Ind number = " & intIndInPop + 1 & vbNewLine & "IndID = " & mIndIDs(intPop, intIndInPop) & vbNewLine & "Locus number = " & intLocus + 1 & vbNewLine & "Locus ID = " & mLocusIDs(intLocus) & vbNewLine & "Genotype = " & btemp, _
                                "Subroutine: OpenGENEPOPFile", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                Exit Function
                        End Select
                    End If

                    'if not blank, add allele to allele list 
                    'allele 1
                    If intAllele1 > 0 Then
                        If blnaAlleleExists(intLocus, intAllele1) = False Then
                            mNAlleles(intLocus) = mNAlleles(intLocus) + 1
                            If mNAlleles(intLocus) > mMaxNAlleles Then mMaxNAlleles = mNAlleles(intLocus)
                            blnaAlleleExists(intLocus, intAllele1) = True
                            mAlleleIDs(intLocus, mNAlleles(intLocus) - 1) = intAllele1
                        End If
                    End If

                    'allele 2
                    If intAllele2 > 0 Then
                        If (blnaAlleleExists(intLocus, intAllele2) = False) Then
                            mNAlleles(intLocus) = mNAlleles(intLocus) + 1
                            If mNAlleles(intLocus) > mMaxNAlleles Then mMaxNAlleles = mNAlleles(intLocus)
                            blnaAlleleExists(intLocus, intAllele2) = True
                            mAlleleIDs(intLocus, mNAlleles(intLocus) - 1) = intAllele2
                        End If
                    End If

                    ' Raw numbers are stored for now and replaced by sorted positions in the
                    ' renumbering pass.
                    mGenotypes(intPop, intIndInPop, intLocus, 0) = intAllele1
                    mGenotypes(intPop, intIndInPop, intLocus, 1) = intAllele2

                Next

            Next

        Next

        'now go through genotypes and convert allele ids to allele numbers

        ReDim mSampleSizes(mNPops - 1, mNLoci - 1)
        ' Sized by the largest allele count over loci, so loci with fewer alleles leave unused
        ' zero cells at the end.
        ReDim mAlleleCounts(mNPops - 1, mNLoci - 1, mMaxNAlleles - 1)
        ' ReDim Preserve may only change the last dimension, which is the one trimmed here from
        ' 1005 slots to mMaxNAlleles.
        ReDim Preserve mAlleleIDs(mNLoci - 1, mMaxNAlleles - 1)

        Dim intaPtrs() As Integer
        Dim intAllelePosition() As Integer
        Dim intOldAllel, intNewAllel As Integer
        Dim intAllele As Integer

        'change non-integer alleles to integer values
        For intLocus = 0 To mNLoci - 1
            ' Maps each raw allele number to its new position; it is rebuilt for every locus.
            ReDim intAllelePosition(1004)
            ReDim intaPtrs(mNAlleles(intLocus) - 1)

            Dim intA As Integer
            For intA = 0 To mNAlleles(intLocus) - 1
                intaPtrs(intA) = mAlleleIDs(intLocus, intA)
            Next

            ' Sorting sets the positions in ascending raw order, so letter codes always follow
            ' numeric alleles: alleles seen as 134, 120, 1003 become 0 = 120, 1 = 134, 2 = G.
            Array.Sort(intaPtrs)

            'redo the AllelePositions Array
            For intAllele = 0 To mNAlleles(intLocus) - 1
                intOldAllel = intaPtrs(intAllele)
                ' The allele IDs are rewritten in sorted order, with codes 1001 to 1004 turned
                ' back into their letters.
                If intOldAllel > 1000 Then
                    If intOldAllel = 1001 Then mAlleleIDs(intLocus, intAllele) = "A"
                    If intOldAllel = 1002 Then mAlleleIDs(intLocus, intAllele) = "C"
                    If intOldAllel = 1003 Then mAlleleIDs(intLocus, intAllele) = "G"
                    If intOldAllel = 1004 Then mAlleleIDs(intLocus, intAllele) = "T"
                Else
                    mAlleleIDs(intLocus, intAllele) = intOldAllel
                End If
                ' In the example above, intAllelePosition(134) becomes 1.
                intAllelePosition(intOldAllel) = intAllele
            Next

            'go through each individual population and change the allele ids to numbers
            Dim intPopCount2 As Integer
            Dim intIndCount As Integer
            For intPopCount2 = 0 To mNPops - 1
                For intIndCount = 0 To mNIndsPerPop(intPopCount2) - 1

                    'allele 1
                    intOldAllel = mGenotypes(intPopCount2, intIndCount, intLocus, 0)

                    'if blank count but don't try to enter into allele array!
                    If intOldAllel = 0 Then
                        ' Raw 0 becomes -1, and that gene copy adds nothing to the sample size or
                        ' the counts.
                        mGenotypes(intPopCount2, intIndCount, intLocus, 0) = -1 'missing data
                    Else
                        ' Raw 134 becomes position 1, adding one to mAlleleCounts(pop, locus, 1)
                        ' and one to the sample size.
                        intNewAllel = intAllelePosition(intOldAllel)
                        mGenotypes(intPopCount2, intIndCount, intLocus, 0) = intNewAllel
                        mSampleSizes(intPopCount2, intLocus) = mSampleSizes(intPopCount2, intLocus) + 1
                        mAlleleCounts(intPopCount2, intLocus, intNewAllel) = mAlleleCounts(intPopCount2, intLocus, intNewAllel) + 1
                    End If

                    ' The second gene copy goes through the same conversion and counting.
                    intOldAllel = mGenotypes(intPopCount2, intIndCount, intLocus, 1)

                    If intOldAllel = 0 Then
                        mGenotypes(intPopCount2, intIndCount, intLocus, 1) = -1 'missing data
                    Else
                        intNewAllel = intAllelePosition(intOldAllel)
                        mGenotypes(intPopCount2, intIndCount, intLocus, 1) = intNewAllel
                        mSampleSizes(intPopCount2, intLocus) = mSampleSizes(intPopCount2, intLocus) + 1
                        mAlleleCounts(intPopCount2, intLocus, intNewAllel) = mAlleleCounts(intPopCount2, intLocus, intNewAllel) + 1
                    End If

                Next
            Next

        Next

        'populate the allele frequencies array

        ReDim mAlleleFrequencies(mNPops - 1, mNLoci - 1, mMaxNAlleles - 1)  'frequencies of each allele at each locus for each pop

        For intPop = 0 To mNPops - 1
            For intLocus = 0 To mNLoci - 1
                For intAllele = 0 To mNAlleles(intLocus) - 1
                    ' With counts 3 and 5 over 8 gene copies, the frequencies are 0.375 and 0.625.
                    ' A population with no typed copies at a locus divides 0 by 0 in Double, which
                    ' gives NaN rather than an error.
                    mAlleleFrequencies(intPop, intLocus, intAllele) = CDbl(mAlleleCounts(intPop, intLocus, intAllele)) / CDbl(mSampleSizes(intPop, intLocus))
                Next
            Next
        Next

        ' Reached only when every genotype token was parsed.
        ReadGENEPOPFile = True

    End Function

    ''' <summary>
    ''' Builds one block per locus: a header row of allele IDs, then one row of counts per
    ''' population, each column right-aligned in 6 characters. Later calls return the cached text
    ''' until ReadGENEPOPFile clears it.
    ''' </summary>
    Public Function AlleleCountsToString() As String
        'Apr 26, 2006  Copied from CBruvoGenotypes
        'Aug 31, 2007
        'Jan 30, 2008
        'Mar 29, 2009
        'does not alter the string data if it already exists

        If mstrAlleleCountsToString = "" Then

            'calculate the longest pop ID
            Dim intMaxPopIDLength As Integer
            ' The population column is as wide as the longest pop ID plus 4, so IDs "North" and
            ' "S" give a width of 9.
            Dim intPop As Integer
            For intPop = 0 To mNPops - 1
                If Len(PopIDs(intPop)) > intMaxPopIDLength Then
                    intMaxPopIDLength = Len(PopIDs(intPop))
                End If
            Next

            Dim intLocus As Integer
            Dim intAllele As Integer
            Dim strBuff As String
            Dim strTemp As String

            For intLocus = 0 To NLoci - 1
                strTemp = ""
                strTemp = strTemp & "Locus: " & mLocusIDs(intLocus) & vbNewLine

                'alleles
                strTemp = strTemp & " ".PadRight(intMaxPopIDLength + 4)
                For intAllele = 0 To NAlleles(intLocus) - 1
                    strTemp = strTemp & AlleleIDs(intLocus, intAllele).PadLeft(6)
                Next
                strTemp = strTemp & vbNewLine
                For intPop = 0 To mNPops - 1
                    strTemp = strTemp & PopIDs(intPop).PadRight(intMaxPopIDLength + 4)
                    For intAllele = 0 To NAlleles(intLocus) - 1
                        strTemp = strTemp & CStr(mAlleleCounts(intPop, intLocus, intAllele)).PadLeft(6)
                    Next
                    strTemp = strTemp & vbNewLine
                Next

                ' Puts a blank line between locus blocks but not after the last one.
                If intLocus < NLoci - 1 Then strTemp = strTemp & vbNewLine

                strBuff = strBuff & strTemp

            Next

            'Sun Mar 29 2009
            mstrAlleleCountsToString = strBuff

        End If

        'Sun Mar 29 2009
        Return mstrAlleleCountsToString

    End Function

    ''' <summary>
    ''' Writes each population as its padded ID line followed by one line per individual: padded ID,
    ''' a tab, then "a/b" per locus using allele IDs. Allele 1 is left-padded and allele 2
    ''' right-padded to 3 characters so the slashes line up, and -1 prints as "???".
    ''' </summary>
    Public Function GenotypesToString() As String

        Dim strBuilderGenotypes As New StringBuilder
        Dim intPop As Integer
        Dim intInd As Integer
        Dim intLocus As Integer
        Dim a As Integer, b As Integer

        ' Raises error 9999 when no file has been read, since the genotype array is then unset.
        If Genotypes Is Nothing Then
            Err.Raise(9999)
        End If

        For intPop = 0 To mNPops - 1
            strBuilderGenotypes.Append(PopIDsPadded(intPop) & vbNewLine)

            For intInd = 0 To mNIndsPerPop(intPop) - 1
                strBuilderGenotypes.Append(IndIDsPadded(intPop, intInd) & vbTab)

                For intLocus = 0 To mNLoci - 1
                    a = Genotypes(intPop, intInd, intLocus, 0)
                    b = Genotypes(intPop, intInd, intLocus, 1)
                    If a = -1 Then
                        strBuilderGenotypes.Append("???")
                    Else
                        strBuilderGenotypes.Append(mAlleleIDs(intLocus, a).PadLeft(3))
                    End If
                    strBuilderGenotypes.Append("/")
                    If b = -1 Then
                        strBuilderGenotypes.Append("???")
                    Else
                        strBuilderGenotypes.Append(mAlleleIDs(intLocus, b).PadRight(3))
                    End If

                    If intLocus < mNLoci - 1 Then strBuilderGenotypes.Append(vbTab)
                Next

                ' No line break after the last individual; the two line breaks after the loop
                ' close the block.
                If intInd < NIndsPerPop(intPop) - 1 Then strBuilderGenotypes.Append(vbNewLine)
            Next

            strBuilderGenotypes.Append(vbNewLine & vbNewLine)

        Next

        Return strBuilderGenotypes.ToString

    End Function

    ''' <summary>
    ''' Pads every individual ID to the length of the longest ID across all populations. It is built
    ''' on first access and kept until the next read resets it.
    ''' </summary>
    Public ReadOnly Property IndIDsPadded() As String(,)
        Get
            If mIndIDsPadded Is Nothing Then

                ReDim mIndIDsPadded(mNPops - 1, mMaxNIndsPerPop - 1)

                'find the longest ind name in a pop
                Dim intLenMax As Integer
                Dim intPop As Integer
                Dim intInd As Integer

                For intPop = 0 To mNPops - 1
                    For intInd = 0 To mNIndsPerPop(intPop) - 1
                        If Len(mIndIDs(intPop, intInd)) > intLenMax Then
                            intLenMax = Len(mIndIDs(intPop, intInd))
                        End If
                    Next
                Next

                'pad out the ind IDs
                For intPop = 0 To mNPops - 1
                    For intInd = 0 To mNIndsPerPop(intPop) - 1
                        mIndIDsPadded(intPop, intInd) = mIndIDs(intPop, intInd).PadRight(intLenMax)
                    Next
                Next

            End If

            Return mIndIDsPadded

        End Get
    End Property
    ''' <summary>
    ''' Pads every population ID to the longest one; it is built on first access and kept until the
    ''' next read resets it.
    ''' </summary>
    Public ReadOnly Property PopIDsPadded() As String()
        Get
            If mPopIDsPadded Is Nothing Then

                ReDim mPopIDsPadded(mNPops - 1)

                'find the longest pop name 
                Dim intLenMax As Integer
                Dim intPop As Integer

                For intPop = 0 To mNPops - 1
                    If Len(mPopIDs(intPop)) > intLenMax Then
                        intLenMax = Len(mPopIDs(intPop))
                    End If
                Next

                'pad out the pop IDs
                For intPop = 0 To mNPops - 1
                    mPopIDsPadded(intPop) = mPopIDs(intPop).PadRight(intLenMax)
                Next

            End If

            Return mPopIDsPadded

        End Get
    End Property
End Class
