Imports prisanix.FileProcedures
Imports prisanix.StringProcedures
Imports prisanix.ArrayProcedures

'An EvoHist object stores the evolutionary history of a particular set of populations (usually those defined in a PopulationStruct object).
'
Public Class EvoHist

    Public Enum MutationModels
        IAM
        SSM
        K_IAM
        K_SSM
    End Enum

    Public Structure FragmentationEvent
        Dim TimePeriod As Integer
        Dim Source As String
        Dim Fragments As Collection 'collection of strings that have the fragment names
    End Structure

    Public ID As String
    Public NLoci As Integer
    Public NSamples As Integer
    Public u As Double 'mutation rate (per locus per gene per time period)
    Public NTimePeriods As Integer
    Public TimePeriods() As Integer ' start time of each Period (years before present)
    Public NPopsPerPeriod() As Integer 'number of contemporaneous populations
    Public NSampleGenes() As Integer 'actual number of sampled genes for each population per period
    Public colNe As Collection
    Public MigrationMatrixes As New Collection
    Public FragmentationEvents As New Collection
    Public NPopsTotal As Integer  'total number of subpopulations
    Public PopsInPeriod(,) As Integer 'Indexes the subpops in each Period (so that subpops have a unique number and data is easier to manage
    Public MutationModel As Integer 'MutationModels.IAM, etc.

    'Format of file (* denotes optional lines:
    '
    '*#Comment lines can appear above ID line only.
    'ID:=EvoHist 1
    'NUMBER OF SAMPLES=15
    'NUMBER OF LOCI=10
    'MUTATION MODEL=K_IAM
    'MUTATION RATE=5.1e-006 or MUTATION RATE=10^-5.23 
    'NUMBER OF TIME PERIODS=1
    'NUMBER OF GENES SAMPLED=20000,20000,20000
    'TIME PERIODS BEGIN:0
    '
    'BEGIN Ne
    'Population 1   30
    'Population 2   100
    'END
    '
    '
    '
    'BEGIN MIGRATION HISTORY
    'TIME PERIOD=0
    'MIGRATION MATRIX
    '0.01     0.01
    '0.1      0.1
    'TIME PERIOD=1
    'NO MIGRATION
    'END
    'BEGIN Fragmentation history
    '#Period  Maternal subpopulation   offspring subpopulations
    '0  1   2   3
    '1  2   4   5
    'END
    'END
    Public Function ReadEvolutionaryHistoryFromFile(Optional ByVal strPath As String = "") As Boolean

        'Data file format
        'ID:=EvoHist 1
        'NUMBER OF SAMPLES=15
        'NUMBER OF LOCI=10
        'MUTATION MODEL=K_IAM
        'MUTATION RATE=5.1e-006 or MUTATION RATE=10^-5.23 
        'NUMBER OF TIME PERIODS=1
        'NUMBER OF GENES SAMPLED=20000,20000,20000
        'TIME PERIODS BEGIN:0,2
        '
        'BEGIN Ne
        'Population 1   30
        'Population 2   100
        'END
        '
        '
        '
        'BEGIN MIGRATION HISTORY
        'TIME PERIOD=0
        'MIGRATION MATRIX
        '0.01     0.01
        '0.1      0.1
        'TIME PERIOD=1
        'NO MIGRATION
        'END
        'BEGIN Fragmentation history
        '#Period  source subpopulation   offspring subpopulations
        '0   1   2   3
        '0   2 3
        'END

        Dim blnCancel As Boolean
        ' These locals shadow the fields of the same names; the fields are set only once the whole
        ' file has parsed, so an error raised partway leaves the object unchanged.
        Dim strLines() As String
        Dim strTemp As String, i As Integer, j As Integer
        Dim k As Object, m As Object
        Dim colNe As New Collection
        Dim strLine As String
        Dim FragEv As FragmentationEvent
        Dim strSourcePop As String
        Dim strOffspringPop As String
        Dim strlblPop As String
        Dim intValue As Integer
        Dim u As Double '(per locus per gene per time period)
        Dim migrations(,) As Double
        Dim colFragEvents As New Collection
        Dim colMatrixes As Collection
        Dim ID As String
        Dim NTimePeriods As Integer
        Dim NSamples As Integer
        Dim NLoci As Integer
        Dim intMutationModel As Integer
        Dim TimePeriods() As Integer
        Dim NSampleGenes() As Integer
        Dim strTemp3 As String
        Dim strToken2 As String

        'determine filepath if one not sent to function
        If strPath = "" Then
            Call Files_ReadArrayFromTextFileSelectedByUser("Evolutionary History (*.*)|*.*", strPath, strLines, blnCancel)
            If blnCancel = False Then GoTo Exit_ReadEvolutionaryHistoryFromFile
        Else
            Call Files_ReadArrayFromFilePath(strPath, strLines)
        End If

        '****read ID line
        strTemp = "ID:="
        strLine = Arrays_StringFromArrayBeginningWith(strLines, strTemp)
        strTemp = Strings_StringAfterString(strLine, "=", False)
        ID = strTemp
        '****read NUMBER OF SAMPLES line
        strTemp = "NUMBER OF SAMPLES="
        strLine = Arrays_StringFromArrayBeginningWith(strLines, strTemp)
        strTemp = Strings_StringAfterString(strLine, "=", False)
        NSamples = CLng(strTemp)
        ' A zero count is rejected here because it is used below to size arrays and loops.
        If NSamples = 0 Then
            Err.Raise(9999)
        End If

        '****read NUMBER OF TIME PERIODS line
        strTemp = "NUMBER OF TIME PERIODS="
        strLine = Arrays_StringFromArrayBeginningWith(strLines, strTemp)
        strTemp = Strings_StringAfterString(strLine, "=", False)
        NTimePeriods = CLng(strTemp)
        If NTimePeriods = 0 Then
            Err.Raise(9999)
        End If


        ' One start time per period; the TIME PERIODS BEGIN line must supply at least this many
        ' values, and extra values are ignored.
        ReDim TimePeriods(NTimePeriods - 1)


        '****read NUMBER OF LOCI line
        i = Arrays_IndexOfStringBeginningWithString(strLines, "NUMBER OF LOCI=")
        strLine = strLines(i)
        strTemp = Strings_StringAfterString(strLine, "=", False)
        NLoci = CLng(strTemp)

        '****read mutationmodel and mutation rate
        i = Arrays_IndexOfStringBeginningWithString(strLines, "MUTATION MODEL=")
        strLine = strLines(i)

        strTemp = Strings_StringAfterString(strLine, "MUTATION MODEL=", False)
        ' Exact, case-sensitive match on the text after the key.
        Select Case strTemp
            Case "IAM"
                intMutationModel = EvoHist.MutationModels.IAM
            Case "K_IAM"
                intMutationModel = EvoHist.MutationModels.K_IAM
            Case "SSM"
                intMutationModel = EvoHist.MutationModels.SSM
            Case "K_SSM"
                intMutationModel = EvoHist.MutationModels.K_SSM
            Case Else
                MsgBox("Can't decide what the mutational model is. Available choices are: IAM, SSM, K_IAM, K_SSM")
                ReadEvolutionaryHistoryFromFile = False
                GoTo Exit_ReadEvolutionaryHistoryFromFile
        End Select

        'mutation rate string may be formatted like this "MUTATION RATE=10^-3.630723" or like "MUTATION RATE=5.1e-003"
        i = Arrays_IndexOfStringBeginningWithString(strLines, "MUTATION RATE=")
        strLine = strLines(i)
        ' IAM and SSM accept only the "10^-x" form, while K_IAM and K_SSM take a plain number. For
        ' example, "MUTATION RATE=10^-5.23" gives u = 10^-5.23, about 5.9e-6.
        If intMutationModel <> EvoHist.MutationModels.K_IAM And intMutationModel <> EvoHist.MutationModels.K_SSM Then
            If Left(strLine, 18) <> "MUTATION RATE=10^-" Then
                Err.Raise(9999)
            Else
                ' Drops the 18-character prefix "MUTATION RATE=10^-", leaving only the exponent.
                strLine = Mid(strLine, 19, Len(strLine) - 18)
                u = 10 ^ -CDbl(strLine)
            End If
        Else
            If InStr(strLine, "10^-") > 0 Then
                Err.Raise(9999)
            Else
                strLine = Strings_StringAfterString(strLine, "MUTATION RATE=", False)
                u = CDbl(strLine)
            End If

        End If

        '****read TIME PERIODS BEGIN line
        'TIME PERIODS BEGIN:0,
        i = Arrays_IndexOfStringBeginningWithString(strLines, "TIME PERIODS BEGIN:")
        strLine = strLines(i)
        strTemp = Strings_StringAfterString(strLine, ":", False)
        Dim strNs() As String
        ' Values may be separated by spaces, commas, tabs or line breaks.
        strNs = Strings_SplitStringIntoArray(strTemp, " "c, ","c, vbTab, Chr(10), Chr(13))
        For j = 0 To NTimePeriods - 1
            TimePeriods(j) = CInt(strNs(j))
        Next

        ReDim NSampleGenes(NSamples - 1)

        '****Read NUMBER OF GENES SAMPLED line
        strTemp = "NUMBER OF GENES SAMPLED="
        i = Arrays_IndexOfStringBeginningWithString(strLines, strTemp)
        strLine = strLines(i)
        strTemp = Strings_StringAfterString(strLine, "=", False)
        ' Unlike the time periods, this line is split on commas only and needs one value per
        ' sample, since NSamples sets the count.
        strNs = Strings_SplitStringIntoArray(strTemp, ","c, ","c)
        For j = 0 To NSamples - 1
            NSampleGenes(j) = CInt(strNs(j))
        Next

        '****read Ne block 
        'BEGIN Ne
        'Population 1     30
        'Population 2     100
        'END
        strTemp = "BEGIN Ne"
        i = Arrays_IndexOfStringBeginningWithString(strLines, strTemp)
        Do
            i = i + 1
            strLine = strLines(i)
            If strLine = "END" Then Exit Do
            ' The last token of each row is Ne and the text before it, spaces included, is the
            ' collection key; a repeated key makes Collection.Add raise an error.
            strTemp = Trim(Replace(strLine, vbTab, " "))
            strlblPop = Trim(Left(strTemp, InStrRev(strTemp, " ")))
            strTemp = Mid(strTemp, InStrRev(strTemp, " ") + 1)
            Call colNe.Add(CInt(strTemp), strlblPop, , )
        Loop
        '****Read Fragmentation history block
        'BEGIN Fragmentation history
        '#Time   Maternal subpopulation  offspring subpopulations
        '1	1	1	3	9	10
        '2	2	5	6
        '3	4	2	3
        'END

        i = Array.IndexOf(strLines, "BEGIN Fragmentation history")
        i = i + 1
        strLine = strLines(i)
        ' Only a single comment line directly after the header is skipped.
        If Left(strLine, 1) = "#" Then
            i = i + 1
            strLine = strLines(i)
        End If

        Do Until strLine = "END"
            FragEv = New FragmentationEvent
            With FragEv
                .Fragments = New Collection
                ' Each row holds the period, then the source subpopulation, then every remaining
                ' token as an offspring name.
                Call Strings_GetNextString(strLine, strTemp3, "SPACE", "COMMA", "TAB")
                Call Strings_GetNextString(strLine, strSourcePop, "SPACE", "COMMA", "TAB")
                .TimePeriod = CInt(strTemp3)
                .Source = strSourcePop
                j = 0
                Do Until Len(strLine) = 0
                    Call Strings_GetNextString(strLine, strOffspringPop, "SPACE", "COMMA", "TAB")
                    .Fragments.Add(strOffspringPop)
                    j = j + 1
                Loop
                i = i + 1
                strLine = strLines(i)
            End With
            colFragEvents.Add(FragEv, , , )
        Loop

        '**** Read MIGRATION HISTORY block
        colMatrixes = New Collection
        ' Read strictly in sequence: periods must appear as 0, 1, 2, ... up to NTimePeriods - 1,
        ' each followed directly by its migration line.
        i = Array.IndexOf(strLines, "BEGIN MIGRATION HISTORY")
        For j = 0 To NTimePeriods - 1
            i = i + 1
            strLine = strLines(i)
            strLine = Strings_StringWithoutJunk(strLine, "SPACE", "COMMA", "TAB")
            If strLine <> "TIME PERIOD=" & j Then
                Err.Raise(9999)
            End If
            i = i + 1
            strLine = strLines(i)
            strLine = Strings_StringWithoutJunk(strLine, "SPACE", "COMMA", "TAB")

            Select Case strLine
                Case "MIGRATION", "MIGRATION MATRIX"
                    i = i + 1
                    strLine = strLines(i)
                    'count number of cells
                    intValue = 0
                    ' The token count of the first matrix row sets the matrix size n; the n rows
                    ' after that each need at least n values.
                    Do
                        Call Strings_GetNextString(strLine, strToken2, "SPACE", "COMMA", "TAB")
                        intValue = intValue + 1
                    Loop Until strLine = ""
                    ' A matrix needs at least two populations.
                    If intValue < 2 Then
                        Err.Raise(9999)
                    End If
                    ReDim migrations(intValue - 1, intValue - 1)

                    ' i was not advanced after counting, so the first row is read again here, this
                    ' time for its values.
                    For k = 0 To intValue - 1
                        strLine = strLines(i)
                        For m = 0 To intValue - 1
                            Call Strings_GetNextString(strLine, strToken2, "SPACE", "COMMA", "TAB")
                            migrations(k, m) = CDbl(strToken2)
                        Next 'm
                        i = i + 1
                    Next 'k
                    ' Back onto the last matrix row, so the next period's i + 1 reads its header.
                    i = i - 1
                    colMatrixes.Add(migrations, , , )

                Case "NO MIGRATION"
                    ' Nothing stands in for this period so that MigrationMatrixes keeps one entry
                    ' per period, in period order.
                    colMatrixes.Add(Nothing, , , )
            End Select
        Next 'j

        With Me
            .MigrationMatrixes = colMatrixes
            .MutationModel = intMutationModel
            .ID = ID
            .NSamples = NSamples
            .NLoci = NLoci
            .u = u
            .NTimePeriods = NTimePeriods
            .colNe = colNe
            .TimePeriods = TimePeriods
            .FragmentationEvents = colFragEvents
            .NSampleGenes = NSampleGenes
        End With

        ReadEvolutionaryHistoryFromFile = True
Exit_ReadEvolutionaryHistoryFromFile:
        Exit Function
    End Function

End Class
