' Holds the parameters of a migration simulation: loci count, per-population sample sizes and
' effective sizes, mutation rate and model, and a square migration matrix. It offers several ways
' to fill them. Three builders generate the matrix from a single rate using island, grid or linear
' stepping-stone layouts, and one copies a caller's matrix. The file reader takes ID, counts,
' mutation rate, sample sizes and Ne from keyword lines and leaves M untouched. Every builder
' resizes the per-population arrays and M to the population count and overwrites earlier contents,
' so the last call made decides the state.
Imports prisanix.FileProcedures

Public Class CMigrationHistory
    ''' <summary>
    ''' Set only by the file reader, from the text after the first '=' of the line beginning ID=.
    ''' </summary>
    Public ID As String
    Public NLoci As Integer 'The number of loci to simulate
    Public NSamples As Integer
    ''' <summary>
    ''' One entry per population, indexed like the rows of M.
    ''' </summary>
    Public NGenesPerSample() As Integer
    Public u As Double
    Public Ne() As Integer    'The effective population size (number of genomes) of each population
    Public MutationModel As String
    Public M(,) As Double         'Migration matrix. FROM is by column; TO is by row. This allows addressing M(i,j) as migration from row i to column j. This has the advantage that the diagonal is the probability of staying put in the population

    'This subroutine creates a history that is identical to that of the Wright Island Model
    Public Sub MakeMigEvoHist_IslandModel(ByVal mmNLoci As Integer, ByVal mmNGenesPerSample() As Integer, ByVal mmNPops As Integer, ByVal mmNe As Integer, ByVal mmM As Double, ByVal mmU As Double, ByVal mmMutationModel As String)

        Dim i As Integer, j As Integer
        NLoci = mmNLoci
        NSamples = mmNPops
        u = mmU
        MutationModel = mmMutationModel
        ' ReDim discards earlier contents; mmNGenesPerSample must have at least mmNPops entries,
        ' one copied per population, while every population gets the same Ne.
        ReDim NGenesPerSample(mmNPops - 1)
        ReDim Me.Ne(mmNPops - 1)
        For j = 0 To mmNPops - 1
            NGenesPerSample(j) = mmNGenesPerSample(j)
            Me.Ne(j) = mmNe
        Next
        ReDim M(mmNPops - 1, mmNPops - 1)

        ' Needs at least two populations, because the divisor below is mmNPops - 1. With mmM = 0.2
        ' and 5 populations, each pair gets 0.05 and the diagonal 0.8.
        For i = 0 To mmNPops - 1
            For j = 0 To mmNPops - 1
                If (j <> i) Then M(i, j) = mmM / (mmNPops - 1)
                If (j = i) Then M(i, j) = 1 - mmM
            Next
        Next

    End Sub

    Public Sub MakeMigEvoHist_GridSteppingStones(ByVal mmNLoci As Integer, ByVal mmNGenesPerSample As Integer, ByVal mmNPops As Integer, ByVal mmNe As Integer, ByVal mmM As Double, ByVal mmU As Double, ByVal mmMutationModel As String)
        Dim i As Integer, j As Integer
        Dim Row As Integer, Column As Integer
        Dim LeftNabe As Integer
        Dim RightNabe As Integer
        Dim TopNabe As Integer
        Dim BottomNabe As Integer
        Dim NSideSquares As Integer

        ' Populations must fill a square grid: 9 gives side 3 and passes, while 8 raises error
        ' 9999 before any field changes.
        If (Math.Sqrt(mmNPops) <> Int(Math.Sqrt(mmNPops))) Then
            Err.Raise(9999)
        End If

        ' Assigning the Double to an Integer is exact here because the root was just checked to be
        ' whole.
        NSideSquares = Math.Sqrt(mmNPops)
        NLoci = mmNLoci
        NSamples = mmNPops
        u = mmU
        MutationModel = mmMutationModel
        ReDim NGenesPerSample(mmNPops - 1)
        ReDim Me.Ne(mmNPops - 1)
        For j = 0 To mmNPops - 1
            NGenesPerSample(j) = mmNGenesPerSample
            Me.Ne(j) = mmNe
        Next

        ' ReDim leaves every entry zero, so pairs that are not linked, and the diagonal, stay
        ' zero.
        ReDim M(mmNPops - 1, mmNPops - 1)
        For i = 0 To mmNPops - 1

            Row = RowOfMatrix(i, NSideSquares)
            Column = ColumnOfMatrix(i, NSideSquares)

            ' With side 3, index i±3 lies in the neighbouring row of the same column and i±1 in
            ' the same row; for example, i=4 gets 1, 7, 3 and 5 as candidates.
            LeftNabe = i - NSideSquares
            RightNabe = i + NSideSquares
            TopNabe = i - 1
            BottomNabe = i + 1

            ' Each link is written in both directions, so M stays symmetric; a pair reached again
            ' from its other end just gets the same value written twice.
            If (LeftNabe > 0) Then
                M(i, LeftNabe) = mmM
                M(LeftNabe, i) = mmM
            End If
            If (RightNabe < mmNPops - 1) Then
                M(i, RightNabe) = mmM
                M(RightNabe, i) = mmM
            End If
            If (TopNabe >= 0) Then
                ' Indices one apart can sit in different rows; with side 3, index 3 (row 2) and
                ' index 2 (row 1) are rejected here, which stops links wrapping from one row's end
                ' to the next row's start.
                If (RowOfMatrix(TopNabe, NSideSquares) = Row) Then
                    M(i, TopNabe) = mmM
                    M(TopNabe, i) = mmM
                End If
            End If
            If (BottomNabe <= mmNPops - 1) Then
                If (RowOfMatrix(BottomNabe, NSideSquares) = Row) Then
                    M(i, BottomNabe) = mmM
                    M(BottomNabe, i) = mmM
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Converts a zero-based flat index to a one-based row with NColumns per row: i=5, NColumns=3
    ''' gives Int(1.67)+1 = 2.
    ''' </summary>
    Public Function RowOfMatrix(ByVal i As Integer, ByVal NColumns As Integer) As Integer
        RowOfMatrix = Int(i / NColumns) + 1
    End Function

    ''' <summary>
    ''' One-based column of a flat index: i=5, NRows=3 gives 5 Mod 3 + 1 = 3. Despite the parameter
    ''' name, the divisor acts as the row width.
    ''' </summary>
    Public Function ColumnOfMatrix(ByVal i As Integer, ByVal NRows As Integer) As Integer
        ColumnOfMatrix = (i Mod NRows) + 1
    End Function

    Public Sub MakeMigEvoHist_ArbitraryMigrationMatrix(ByVal mmNLoci As Integer, ByVal mmNGenesPerSample As Integer, ByVal mmNPops As Integer, ByVal mmNe As Integer, ByVal mmM(,) As Double, ByVal mmU As Double, ByVal mmMutationModel As String)

        Dim i As Integer, j As Integer

        NLoci = mmNLoci
        NSamples = mmNPops
        u = mmU
        MutationModel = mmMutationModel
        ReDim NGenesPerSample(mmNPops - 1)
        ReDim Me.Ne(mmNPops - 1)
        ' Every population gets the same sample size and Ne here, unlike the island and linear
        ' builders, which take per-population sample sizes.
        For j = 0 To mmNPops - 1
            NGenesPerSample(j) = mmNGenesPerSample
            Me.Ne(j) = mmNe
        Next

        ' M is freshly sized and filled element by element, so it holds its own values; mmM must
        ' cover at least mmNPops by mmNPops.
        ReDim M(mmNPops - 1, mmNPops - 1)

        For i = 0 To mmNPops - 1
            For j = 0 To mmNPops - 1
                M(i, j) = mmM(i, j)
            Next
        Next

    End Sub


    Public Sub MakeMigEvoHist_LinearSteppingStones(ByVal mmNLoci As Integer, ByVal mmNGenesPerSample() As Integer, ByVal mmNPops As Integer, ByVal mmNe As Integer, ByVal mmM As Double, ByVal mmU As Double, ByVal mmMutationModel As String)
        Dim i As Integer, j As Integer

        NLoci = mmNLoci
        NSamples = mmNPops
        u = mmU
        MutationModel = mmMutationModel
        ReDim NGenesPerSample(mmNPops - 1)
        ReDim Me.Ne(mmNPops - 1)
        For j = 0 To mmNPops - 1
            NGenesPerSample(j) = mmNGenesPerSample(j)
            Me.Ne(j) = mmNe
        Next

        ReDim M(mmNPops - 1, mmNPops - 1)

        ' Only immediate neighbours exchange migrants at rate mmM, and the diagonal stays zero
        ' from ReDim. With 4 populations, row 0 sets only M(0,1), rows 1 and 2 set both sides, and
        ' row 3 sets only M(3,2).
        For i = 0 To mmNPops - 1
            If (i > 0) Then M(i, i - 1) = mmM
            If (i < mmNPops - 1) Then M(i, i + 1) = mmM
        Next

    End Sub


    ''' <summary>
    ''' Returns True only when every keyword section is read. An empty strPath asks the user to
    ''' choose a file, and cancelling that choice returns False.
    ''' </summary>
    Public Function ReadMigrationEvolutionaryHistoryFromFile(Optional ByVal strPath As String = "") As Boolean
        Dim bOK As Boolean
        Dim strFileArray() As String
        Dim i As Integer
        Dim Found As Integer
        Dim NextValue As String
        Dim VariableName As String
        Dim strLocusName As String
        Dim str As String
        ' This local shadows the field until it is copied into Me.NSamples below.
        Dim NSamples As Integer
        Dim strNumberOfGenes As String
        Dim NGenesPerSample() As Integer
        Dim strGenes() As String
        Dim strNumberOfLoci As String
        Dim strPopName As String
        Dim strNe As String

        If strPath = "" Then
            FileProcedures.Files_ReadArrayFromTextFileSelectedByUser("Evolutionary History (*.*)|*.*", strPath, strFileArray, bOK)
            If (bOK = False) Then GoTo ErrHandler
        Else
            FileProcedures.Files_ReadArrayFromFilePath(strPath, strFileArray)
        End If

        'Get Sample Name
        str = "ID="
        str = ArrayProcedures.Arrays_StringFromArrayBeginningWith(strFileArray, str)
        VariableName = StringProcedures.Strings_StringAfterString(str, "=", False)
        strLocusName = VariableName
        ID = VariableName

        str = "NUMBER OF SAMPLES="
        str = ArrayProcedures.Arrays_StringFromArrayBeginningWith(strFileArray, str)
        VariableName = StringProcedures.Strings_StringAfterString(str, "=", False)
        ' A zero count is reported to the user and makes the function return False.
        NSamples = CLng(VariableName)
        If (NSamples = 0) Then
            MessageBox.Show("Unable to identify how many samples to simulate. The EVH file must have a line beginning: 'NUMBER OF SAMPLES='", " ", MessageBoxButtons.OK, MessageBoxIcon.Information)
            GoTo ErrHandler
        End If

        'Get Number of Loci
        Found = ArrayProcedures.Arrays_IndexOfStringBeginningWithString(strFileArray, "NUMBER OF LOCI=")
        str = strFileArray(Found)
        VariableName = StringProcedures.Strings_StringAfterString(str, "=", False)
        NLoci = CLng(VariableName)

        'Get Mutation Model
        Found = ArrayProcedures.Arrays_IndexOfStringBeginningWithString(strFileArray, "MUTATION MODEL=")
        str = strFileArray(Found)
        ' strNumberOfLoci holds the mutation model text here, which must be exactly IAM or K_IAM.
        strNumberOfLoci = StringProcedures.Strings_StringAfterString(str, "MUTATION MODEL=", False)
        Select Case (strNumberOfLoci)
            Case "IAM"
            Case "K_IAM"
            Case Else
                MsgBox("Can't decide what the mutational model is. Available choices are: IAM,  K_IAM")
                ReadMigrationEvolutionaryHistoryFromFile = False
                GoTo ErrHandler
        End Select


        'Get Mutation Rate
        Found = ArrayProcedures.Arrays_IndexOfStringBeginningWithString(strFileArray, "MUTATION RATE=")
        str = strFileArray(Found)
        ' For IAM the rate is written as a negative power of ten: 'MUTATION RATE=10^-4' keeps the
        ' text from position 19, '4', and gives u = 0.0001. For K_IAM the rate must be a plain
        ' number such as 0.0005, and any '10^-' raises error 9999.
        If (strNumberOfLoci <> "K_IAM") And (strNumberOfLoci <> "K_SSM") Then
            If Left((str), 18) <> "MUTATION RATE=10^-" Then Err.Raise(9999)
            str = Mid((str), 19, Len(str) - 18)
            u = (10 ^ (-CDbl(str)))
        Else
            If InStr(str, "10^-") > 0 Then Err.Raise(9999)
            str = StringProcedures.Strings_StringAfterString(str, "MUTATION RATE=", False)
            u = CDbl(str)
        End If

        'Get Number of Genes sampled in each population
        ReDim NGenesPerSample(NSamples - 1)
        str = "NUMBER OF GENES SAMPLED="
        Found = ArrayProcedures.Arrays_IndexOfStringBeginningWithString(strFileArray, str)
        str = strFileArray(Found)
        strNumberOfGenes = StringProcedures.Strings_StringAfterString(str, "=", False)
        ' The comma-separated list needs at least one entry per sample, for example '10,12,8' for
        ' three samples; extra entries are ignored.
        strGenes = StringProcedures.Strings_SplitStringIntoArray(strNumberOfGenes, ","c, ","c, Chr(0), Chr(0), Chr(0), Chr(0))
        For i = 0 To NSamples - 1
            NGenesPerSample(i) = CInt(strGenes(i))
        Next
        ' Me.NSamples must be assigned before the Ne block, which sizes Me.Ne from it.
        Me.NSamples = NSamples
        Me.NGenesPerSample = NGenesPerSample

        'Get Ne
        ReDim Me.Ne(Me.NSamples - 1)
        str = "BEGIN Ne"
        Found = ArrayProcedures.Arrays_IndexOfStringBeginningWithString(strFileArray, str)
        ' Reads the NSamples lines after the BEGIN Ne line in order. Each line is split on tab or
        ' space, with the first piece going to strPopName and the second to strNe, which becomes
        ' that population's Ne.
        For i = 0 To Me.NSamples - 1
            Found = Found + 1
            NextValue = strFileArray(Found)
            StringProcedures.Strings_GetNextString(NextValue, strPopName, "TAB", "SPACE", "", "", "", "")
            StringProcedures.Strings_GetNextString(NextValue, strNe, "TAB", "SPACE", "", "", "", "")
            Ne(i) = CInt(strNe)
        Next

        ReadMigrationEvolutionaryHistoryFromFile = True
        GoTo ExitHandler

' Both failure exits land here, while the success path jumps past this line to ExitHandler so its
' True result is kept.
ErrHandler:
        ReadMigrationEvolutionaryHistoryFromFile = False
ExitHandler:

    End Function

End Class
