' Builds an unrooted tree from a symmetric pairwise distance matrix, either by neighbour joining
' or by size-weighted average clustering, and then reports on it. A loader fills mSampleIDs and
' mDObs. A tree builder then fills the shared arrays: BranchLengths, X (which branches lie on each
' taxon pair's path), RightOrLeft (which taxa sit on each branch's True side), TerminalBranch and
' strNexus, a Newick string that uses taxon index numbers. FittedDistances turns X and
' BranchLengths into path lengths for RSquared and the text reports. MakeTreeViewFile maps the
' index numbers back to IDs, so a tree must be built before any output is requested.
Imports System.Text

Public Class UnrootedTree
    ''' <summary>
    ''' Set only by ReadDistanceMatrixFromFile; the matrix text reports print it above the rows when
    ''' it is not empty.
    ''' </summary>
    Private mTitle As String
    Private mNSamples As Integer
    Private mSampleIDs() As String
    Private mDObs(,) As Double
    ''' <summary>
    ''' Longest sample ID length, worked out lazily by MaxLSampleID the first time it is below 1 and
    ''' kept from then on.
    ''' </summary>
    Private mMaxLSampleID As Integer
    ''' <summary>
    ''' False after every loader and at the start of each builder; set True only when a builder
    ''' reaches its end.
    ''' </summary>
    Public blnTreeMade As Boolean
    ''' <summary>
    ''' Indexed (taxon, taxon, branch): 1 when the branch lies on the path between the two taxa,
    ''' else 0. Both orders of the pair are always set together, so the first two indices are
    ''' symmetric.
    ''' </summary>
    Private X(,,) As Integer
    ''' <summary>
    ''' Indexed (branch, taxon): True for the taxa inside the cluster that the branch joins to its
    ''' new node, False for every taxon on the other side.
    ''' </summary>
    Public RightOrLeft(,) As Boolean
    ''' <summary>
    ''' An unrooted binary tree on n taxa has 2n - 3 branches, e.g. 5 samples give 7.
    ''' </summary>
    Private mNBranches As Integer
    Private BranchLengths() As Double
    Private TerminalBranch() As Boolean
    ''' <summary>
    ''' Holds each intermediate subtree while a builder runs and the whole tree once it ends; leaves
    ''' are written as index numbers, not IDs.
    ''' </summary>
    Private strNexus As String

    ReadOnly Property Title() As String
        Get
            Return mTitle
        End Get
    End Property

    ReadOnly Property NComparisons() As Integer
        Get
            ' Number of unordered pairs n(n-1)/2, e.g. 5 samples give 10; RSquared divides by it
            ' to get the mean observed distance.
            Return CInt(mNSamples * (mNSamples - 1) / 2)
        End Get
    End Property


    ReadOnly Property NBranches() As Integer
        Get
            Return mNBranches
        End Get
    End Property

    ReadOnly Property MaxLSampleID() As Integer
        Get
            Dim strID As String
            ' The cached value is computed only while it is still below 1, so later calls reuse
            ' it.
            If mMaxLSampleID < 1 Then
                For Each strID In mSampleIDs
                    If strID.Length > mMaxLSampleID Then mMaxLSampleID = strID.Length
                Next
            End If
            Return mMaxLSampleID
        End Get
    End Property


    ReadOnly Property NexusToString() As String
        Get
            Return strNexus
        End Get
    End Property

    ''' <summary>
    ''' Copies the whole N x N matrix, diagonal included, so D must be at least as large as IDs in
    ''' both dimensions; neither argument is changed despite ByRef.
    ''' </summary>
    Sub UseDataFromArrays(ByRef IDs() As String, ByRef D(,) As Double)
        Dim N As Integer
        Dim I As Integer, J As Integer
        N = IDs.Length
        mNSamples = N
        blnTreeMade = False
        ReDim mDObs(N - 1, N - 1)
        ReDim mSampleIDs(N - 1)
        For I = 0 To N - 1
            mSampleIDs(I) = IDs(I)
        Next
        For I = 0 To N - 1
            For J = 0 To N - 1
                mDObs(I, J) = D(I, J)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Loads a fixed five-sample matrix; each distance is written to both triangles and the
    ''' diagonal stays 0 from the ReDim.
    ''' </summary>
    Sub ReadExampleDataSwofford()
        ReDim mSampleIDs(4)
        ReDim mDObs(4, 4)
        mNSamples = 5
        blnTreeMade = False
        mSampleIDs(0) = "Bsu"
        mSampleIDs(1) = "Bst"
        mSampleIDs(2) = "Lvi"
        mSampleIDs(3) = "Amo"
        mSampleIDs(4) = "Mlu"
        mDObs(0, 1) = 0.1715
        mDObs(1, 0) = 0.1715
        mDObs(0, 2) = 0.2147
        mDObs(2, 0) = 0.2147
        mDObs(0, 3) = 0.3091
        mDObs(3, 0) = 0.3091
        mDObs(0, 4) = 0.2326
        mDObs(4, 0) = 0.2326
        mDObs(1, 2) = 0.2991
        mDObs(2, 1) = 0.2991
        mDObs(1, 3) = 0.3399
        mDObs(3, 1) = 0.3399
        mDObs(1, 4) = 0.2058
        mDObs(4, 1) = 0.2058
        mDObs(2, 3) = 0.2795
        mDObs(3, 2) = 0.2795
        mDObs(2, 4) = 0.3943
        mDObs(4, 2) = 0.3943
        mDObs(3, 4) = 0.4289
        mDObs(4, 3) = 0.4289
    End Sub

    ''' <summary>
    ''' Path length between each pair: for every pair I &lt; J it adds the length of each branch K
    ''' with X(I, J, K) = 1 and mirrors the sum. For example, in a three-taxon tree, taxa 0 and 1
    ''' get the sum of their own two branches. The diagonal stays 0.
    ''' </summary>
    Function FittedDistances() As Double(,)
        Dim D(mNSamples - 1, mNSamples - 1) As Double
        Dim I As Integer, J As Integer, K As Integer
        For I = 0 To mNSamples - 1
            For J = I + 1 To mNSamples - 1
                For K = 0 To mNBranches - 1
                    If X(I, J, K) = 1 Then
                        D(I, J) += BranchLengths(K)
                        D(J, I) = D(I, J)
                    End If
                Next K
            Next
        Next
        Return D
    End Function

    Function ObsVsFittedDistances_ToString() As String
        Dim S As New StringBuilder
        Dim FittedD(,) As Double
        Dim Rsq As Double
        Dim I As Integer, J As Integer
        ' Raises error 9999 when no tree has been built, because X and BranchLengths would then be
        ' empty or stale.
        If blnTreeMade = False Then
            Err.Raise(Number:=9999)
        End If
        FittedD = FittedDistances()
        Rsq = RSquared()
        Dim intLongSampleID As Integer
        ' Width of the longest ID, so both ID columns line up when padded.
        For I = 0 To mNSamples - 1
            If mSampleIDs(I).Length > intLongSampleID Then intLongSampleID = CInt(mSampleIDs(I).Length)
        Next
        S.Append(Space(intLongSampleID) + vbTab + Space(intLongSampleID) + vbTab + "Obs D" + vbTab + "Fitted D" + vbCrLf)
        S.AppendLine()
        For I = 0 To mNSamples - 1
            For J = I + 1 To mNSamples - 1
                S.Append(mSampleIDs(I).PadRight(intLongSampleID) + vbTab + mSampleIDs(J).PadRight(intLongSampleID) + vbTab)
                S.Append(Format(mDObs(I, J), "0.0000") + vbTab + Format(FittedD(I, J), "0.0000"))
                If I <> mNSamples & J <> mNSamples Then S.AppendLine()
            Next
        Next
        S.AppendLine()
        S.AppendLine()
        S.Append("R Squared = " + Format(Rsq, "0.000"))
        Return S.ToString
    End Function

    ''' <summary>
    ''' Neighbour joining on mDObs. If a value turns NaN or infinite, or no pair can be chosen, it
    ''' shows a message box and returns False. blnTreeMade is cleared first and set only on
    ''' success, as the tree arrays are re-dimensioned before any failure.
    ''' </summary>
    Function MakeTreeNJ(Optional ByVal blnMakeNegativeBranchLengthsZero As Boolean = False) As Boolean
        ' Cleared before anything else, so a failure anywhere below leaves it False.
        blnTreeMade = False
        Try
            Dim D0(,) As Double, D(,) As Double
            Dim U() As Double, d0_ij As Double
            Dim Dad As Double, Dbro As Double
            Dim I As Integer, J As Integer, K As Integer, L As Integer
            Dim iBranch As Integer, jBranch As Integer
            Dim BranchNo As Integer, mNodeLevel As Integer
            Dim Cur_n As Integer, row As Integer
            Dim Lowest_dstar As Double
            Dim Q As Double, e As Double
            Dim iLowest As Integer, jLowest As Integer
            Dim IDs() As String
            Dim NTaxa() As Integer
            Dim Branchesi()() As Integer, Branchesi_temp() As Integer
            Dim Size_i As Integer, Size_j As Integer
            Dim Dstarstar(,) As Double
            Dim Br_i As Integer, Br_j As Integer
            Dim n_i As Integer, n_j As Integer
            Dim N As Integer

            'Initializing arrays
            ReDim D0(mNSamples - 1, mNSamples - 1)
            ReDim NTaxa(mNSamples - 1)
            ReDim Branchesi(mNSamples - 1)
            ' Each of the n - 2 joins below adds two branches and the final pair adds one: 2(n -
            ' 2) + 1 = 2n - 3, e.g. 3 joins give 6 branches plus 1 for 5 samples.
            mNBranches = mNSamples * 2 - 3
            ReDim BranchLengths(mNBranches - 1)

            'Initializing some key arrays
            ReDim X(mNSamples - 1, mNSamples - 1, mNBranches - 1)
            ReDim RightOrLeft(mNBranches - 1, mNSamples - 1)
            ReDim TerminalBranch(mNBranches - 1)

            ' Every taxon starts as its own cluster: Branchesi(I) lists the original taxon indices
            ' inside active node I.
            For I = 0 To mNSamples - 1
                NTaxa(I) = 1
                Branchesi(I) = New Integer() {I}
            Next
            ' Only the upper triangle of mDObs is read and mirrored, so D0 is symmetric with a
            ' zero diagonal. NaN or infinite input raises 9999, which lands in the Catch.
            For I = 0 To mNSamples - 1
                For J = I + 1 To mNSamples - 1
                    d0_ij = mDObs(I, J)
                    If Double.IsNaN(d0_ij) Then Err.Raise(9999)
                    If Double.IsInfinity(d0_ij) Then Err.Raise(9999)
                    D0(I, J) = d0_ij
                    'Assigning reciprocal values to the lower triangle of the matrix for calculation purposes
                    D0(J, I) = d0_ij
                Next J
            Next I

            'Initializing array with OTU IDs
            ReDim IDs(mNSamples - 1)
            ' Leaves are labelled by their index numbers so strNexus matches the TRANSLATE block
            ' that MakeTreeViewFile writes.
            For I = 0 To mNSamples - 1
                IDs(I) = CStr(I)
            Next
            N = mNSamples
            BranchNo = 0
            ' Runs n - 2 times and N drops by one each time, so the last pass works on N = 3 and N
            ' - 2 below is never 0. Two nodes remain afterwards.
            For mNodeLevel = 0 To mNSamples - 3
                'Pick taxa to join, calculate branch lengths to these new internal nodes
                ReDim U(N - 1)
                ' U(I) is the row sum of node I's distances to all active nodes. A non-zero
                ' diagonal raises, because the D0 rebuild below keeps it 0.
                For I = 0 To N - 1
                    If D0(I, I) <> 0 Then Err.Raise(9999)
                    For J = 0 To N - 1
                        U(I) += D0(I, J)
                        If Double.IsNaN(U(I)) Then Err.Raise(9999)
                        If Double.IsInfinity(U(I)) Then Err.Raise(9999)
                    Next
                Next
                ReDim D(N - 1, N - 1)
                ' Acts as the starting minimum; any pair scoring 9999 or more can never be picked.
                Lowest_dstar = 9999
                'Calculate "Dstar"
                For I = 0 To N - 1
                    For J = I + 1 To N - 1
                        ' Rate-corrected distance d_ij - (U_i + U_j)/(N - 2). The strict < keeps
                        ' the first pair found on ties.
                        D(I, J) = D0(I, J) - (U(I) + U(J)) / (N - 2)
                        If Double.IsNaN(D(I, J)) Then Err.Raise(9999)
                        If Double.IsInfinity(D(I, J)) Then Err.Raise(9999)
                        If D(I, J) < Lowest_dstar Then
                            iLowest = I
                            jLowest = J
                            Lowest_dstar = D(I, J)
                        End If
                    Next
                Next

                If Lowest_dstar = 9999 Then Err.Raise(9999, Description:="Can't find minimum rate selected distance.")
                'Calculate the branch lengths to the new node
                Dad = D0(iLowest, jLowest) / 2 + (U(iLowest) - U(jLowest)) / (2 * (N - 2))
                Dbro = D0(iLowest, jLowest) - Dad
                If Double.IsNaN(Dad) Then Err.Raise(9999)
                If Double.IsInfinity(Dad) Then Err.Raise(9999)
                If Double.IsNaN(Dbro) Then Err.Raise(9999)
                If Double.IsInfinity(Dbro) Then Err.Raise(9999)
                ' Zeroing is optional, so by default a negative length is kept, both in
                ' BranchLengths and in the Newick string.
                If blnMakeNegativeBranchLengthsZero = True Then
                    'Set negative branch lengths to zero
                    If Dbro < 0 Then Dbro = 0
                    If Dad < 0 Then Dad = 0
                End If
                ' Branch numbers are handed out in join order: iBranch leads to cluster iLowest
                ' and jBranch to cluster jLowest.
                iBranch = BranchNo : BranchNo = BranchNo + 1
                jBranch = BranchNo : BranchNo = BranchNo + 1
                BranchLengths(iBranch) = Dad : BranchLengths(jBranch) = Dbro
                'Adding branches introduced and terminal taxa to Newick string
                If IDs(iLowest) < IDs(jLowest) Then
                    strNexus = "(" + IDs(iLowest)
                    strNexus = strNexus + ":" + CStr(Dad)
                    strNexus = strNexus + ", " + IDs(jLowest)
                    strNexus = strNexus + ":" + CStr(Dbro)
                    strNexus = strNexus + ")"
                Else
                    strNexus = "(" + IDs(jLowest) + ":"
                    strNexus = strNexus + CStr(Dbro) + ", "
                    strNexus = strNexus + IDs(iLowest)
                    strNexus = strNexus + ":" + CStr(Dad)
                    strNexus = strNexus + ")"
                End If

                'Remove the joined taxa from IDs and put the new node in the last row
                If iLowest > jLowest Then
                    ArrayProcedures.RemoveStringFromArray(IDs, iLowest)
                    ArrayProcedures.RemoveStringFromArray(IDs, jLowest)
                Else
                    ArrayProcedures.RemoveStringFromArray(IDs, jLowest)
                    ArrayProcedures.RemoveStringFromArray(IDs, iLowest)
                End If
                ' The merged subtree goes last. That is the same slot the new node takes in
                ' Branchesi and in the rebuilt D0, so all three stay aligned by index.
                ReDim Preserve IDs(N - 2)
                IDs(N - 2) = strNexus
                For I = 0 To N - 1
                    'Creating a combination of branches among taxa to left and right of updated branch
                    If I <> iLowest Then
                        For K = 0 To Branchesi(I).Length - 1
                            For L = 0 To Branchesi(iLowest).Length - 1
                                Br_i = Branchesi(I)(K)
                                Br_j = Branchesi(iLowest)(L)
                                X(Br_i, Br_j, iBranch) = 1
                                X(Br_j, Br_i, iBranch) = 1
                            Next L
                        Next K
                    End If
                    If I <> jLowest Then
                        For K = 0 To Branchesi(I).Length - 1
                            For L = 0 To Branchesi(jLowest).Length - 1
                                Br_i = Branchesi(I)(K)
                                Br_j = Branchesi(jLowest)(L)
                                X(Br_i, Br_j, jBranch) = 1
                                X(Br_j, Br_i, jBranch) = 1
                            Next L
                        Next K
                    End If
                Next I
                ' Only taxa inside each joined cluster are marked True; all others keep the False
                ' from the ReDim.
                For Each n_i In Branchesi(iLowest)
                    RightOrLeft(iBranch, n_i) = True
                Next
                For Each n_j In Branchesi(jLowest)
                    RightOrLeft(jBranch, n_j) = True
                Next

                ' A branch is terminal when the cluster it joins is still a single original taxon.
                If Branchesi(iLowest).Length = 1 Then TerminalBranch(iBranch) = True
                If Branchesi(jLowest).Length = 1 Then TerminalBranch(jBranch) = True

                'Reconstruct the Branchesi array
                Size_i = Branchesi(iLowest).Length
                Size_j = Branchesi(jLowest).Length
                ReDim Branchesi_temp(Size_i + Size_j - 1)
                For I = 0 To Size_i - 1
                    Branchesi_temp(I) = Branchesi(iLowest)(I)
                Next
                For I = 0 To Size_j - 1
                    Branchesi_temp(I + Size_i) = Branchesi(jLowest)(I)
                Next
                'First, shift values in Branchesi
                'Second, put Branchesi_temp at N-2
                'Third, ReDim the array

                'If the jLowest branch is above the iLowest branch, shift up values from iLowest branch
                'to the one above jLowest branch
                If iLowest > jLowest Then
                    For I = iLowest To N - 2
                        Branchesi(I) = Branchesi(I + 1)
                    Next
                    For I = jLowest To N - 3
                        Branchesi(I) = Branchesi(I + 1)
                    Next
                    Branchesi(N - 2) = Branchesi_temp
                    ReDim Preserve Branchesi(N - 2)
                Else
                    For I = jLowest To N - 2
                        Branchesi(I) = Branchesi(I + 1)
                    Next
                    For I = iLowest To N - 3
                        Branchesi(I) = Branchesi(I + 1)
                    Next
                    Branchesi(N - 2) = Branchesi_temp
                    ReDim Preserve Branchesi(N - 2)
                End If
                'Calculating proportional distances to the new ancestral nodes
                ReDim Dstarstar(N, N)
                For I = 0 To N - 1
                    For J = 0 To N - 1
                        Dstarstar(I, J) = D0(I, J)
                    Next
                Next
                For K = 0 To N - 1
                    ' Distance from node K to the new node: (d_iK + d_jK - d_ij)/2, e.g. 0.5, 0.3
                    ' and 0.4 give 0.2. The values at K = iLowest or jLowest are dropped in the
                    ' rebuild, and Dstarstar(N, N) stays 0.
                    Q = (Dstarstar(iLowest, K) + Dstarstar(jLowest, K) - Dstarstar(iLowest, jLowest)) / 2
                    If Double.IsInfinity(Q) Then Err.Raise(9999)
                    If Double.IsNaN(Q) Then Err.Raise(9999)
                    Dstarstar(K, N) = Q                          'Adding the horizontal one
                    Dstarstar(N, K) = Q                          'Adding the vertical one
                Next K
                'Removing old rows and columns from D0
                'Do not remove the new rows or columns corresponding to the new OTUs
                ReDim D0(N - 2, N - 2)                   'New number of taxa
                Cur_n = 0 : row = 0
                'First, remove the i and j rows and then the i and j columns
                For I = 0 To N 'Original number of taxa
                    If I <> iLowest And I <> jLowest Then                'Removing elements of the row
                        Cur_n = Cur_n + 1 : row = 0
                        For J = 0 To N                           'Original number of taxa(N-2 rows and N columns)
                            If J <> iLowest And J <> jLowest Then
                                row = row + 1
                                D0(Cur_n - 1, row - 1) = Dstarstar(I, J)
                            End If
                        Next J
                    End If
                Next I

                'Remove iLowest and jLowest taxa
                'Change number of active taxa
                N = N - 1
            Next
            ' The last two nodes are joined by one branch of length d_01, and the Newick string
            ' writes half of that length on each side of the pair.
            e = D0(0, 1)
            ' Uses the slot after the last pair of join branches, which is index 2n - 4, the final
            ' one.
            BranchLengths(BranchNo) = e
            If IDs(0) < IDs(1) Then
                strNexus = "(" + IDs(0)
                strNexus = strNexus + ":" + CStr(e / 2)
                strNexus = strNexus + ", " + IDs(1)
                strNexus = strNexus + ":" + CStr(e / 2)
                strNexus = strNexus + ")"
            Else
                strNexus = "(" + IDs(1)
                strNexus = strNexus + ":" + CStr(e / 2)
                strNexus = strNexus + ", " + IDs(0)
                strNexus = strNexus + ":" + CStr(e / 2)
                strNexus = strNexus + ")"
            End If
            'Adding last internal branch to X matrix
            For I = 0 To Branchesi(0).Length - 1
                For J = 0 To Branchesi(1).Length - 1
                    Br_i = Branchesi(0)(I)
                    Br_j = Branchesi(1)(J)
                    X(Br_i, Br_j, BranchNo) = 1
                    X(Br_j, Br_i, BranchNo) = 1
                Next J
            Next I
            'Add a True to RightOrLeft for last internal branch for taxa in Branchesi(0)
            'and False for taxa in Branchesi(1)
            For Each n_i In Branchesi(0)
                RightOrLeft(BranchNo, n_i) = True
            Next

            ' Either side being a single taxon makes the final branch terminal.
            If Branchesi(0).Length = 1 Then TerminalBranch(BranchNo) = True
            If Branchesi(1).Length = 1 Then TerminalBranch(BranchNo) = True

            blnTreeMade = True
        Catch
            MsgBox("error making tree")
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Clusters by joining the closest pair of nodes each step and placing the new node at half
    ''' their distance. Unlike MakeTreeNJ it has no Try and no NaN checks, so any exception goes to
    ''' the caller with blnTreeMade still False.
    ''' </summary>
    Sub MakeTreeUPGMA()
        blnTreeMade = False
        Dim D(,) As Double
        Dim U() As Double
        Dim Dad As Double, Dbro As Double
        Dim I As Integer, J As Integer, m As Integer, K As Integer, L As Integer
        Dim iBranch As Integer, jBranch As Integer
        Dim BranchNo As Integer, mNodeLevel As Integer
        Dim Cur_n As Integer, row As Integer
        Dim Lowest_dstar As Double
        Dim iLowest As Integer, jLowest As Integer, Umin As Double
        Dim IDs() As String
        Dim Branchesi()() As Integer, Branchesi_temp() As Integer
        Dim Size_i As Integer, Size_j As Integer
        Dim Davg(,) As Double
        Dim Br_i As Integer, Br_j As Integer
        Dim n_i As Integer, n_j As Integer

        'Creating a distance matrix
        ReDim D(mNSamples - 1, mNSamples - 1)

        'Creating a jagged array for the branches originating from each node involving taxa to the right of the node
        ReDim Branchesi(mNSamples - 1)

        'Number of branches in an unrooted tree
        mNBranches = mNSamples * 2 - 3

        ReDim BranchLengths(mNBranches - 1)

        'Initializing some key arrays
        ReDim X(mNSamples - 1, mNSamples - 1, mNBranches - 1)
        ReDim RightOrLeft(mNBranches - 1, mNSamples - 1)
        ReDim TerminalBranch(mNBranches - 1)

        For K = 0 To mNSamples - 1
            Branchesi(K) = New Integer() {K}
        Next

        ' Only the upper triangle of mDObs is read; D is mirrored and its diagonal stays 0.
        For I = 0 To mNSamples - 1
            For J = I + 1 To mNSamples - 1
                D(I, J) = mDObs(I, J)
                D(J, I) = mDObs(I, J)
            Next
        Next

        'Initializing array with OTU IDs
        ReDim U(mNSamples - 1)
        ReDim IDs(mNSamples - 1)
        For I = 0 To mNSamples - 1
            IDs(I) = CStr(I)
        Next

        Dim N As Integer
        N = mNSamples
        BranchNo = 0
        For mNodeLevel = 0 To mNSamples - 3
            Lowest_dstar = 9999

            ' Picks the smallest raw distance among active pairs. The strict < keeps the first
            ' pair found on ties.
            For I = 0 To N - 1
                For J = I + 1 To N - 1
                    If D(I, J) < Lowest_dstar Then
                        iLowest = I
                        jLowest = J
                        Lowest_dstar = D(I, J)
                    End If
                Next
            Next
            ' Each branch runs from the child's height up to the new height. Example: distance 0.3
            ' joining a leaf (U = 0) with a node of height 0.1 gives Dad = 0.15 and Dbro = 0.05.
            Umin = 0.5 * Lowest_dstar
            Dad = Umin - U(iLowest)
            Dbro = Umin - U(jLowest)
            iBranch = BranchNo : BranchNo = BranchNo + 1
            jBranch = BranchNo : BranchNo = BranchNo + 1
            BranchLengths(iBranch) = Dad : BranchLengths(jBranch) = Dbro
            'Adding branches introduced and terminal taxa to Newick string
            If IDs(iLowest) < IDs(jLowest) Then
                strNexus = "(" + IDs(iLowest)
                strNexus = strNexus + ":" + CStr(Dad)
                strNexus = strNexus + ", " + IDs(jLowest)
                strNexus = strNexus + ":" + CStr(Dbro)
                strNexus = strNexus + ")"
            Else
                strNexus = "(" + IDs(jLowest) + ":"
                strNexus = strNexus + CStr(Dbro) + ", "
                strNexus = strNexus + IDs(iLowest)
                strNexus = strNexus + ":" + CStr(Dad)
                strNexus = strNexus + ")"
            End If
            'Remove the joined taxa from IDs and put the new node in the last row
            If iLowest > jLowest Then
                ArrayProcedures.RemoveStringFromArray(IDs, iLowest)
                ArrayProcedures.RemoveStringFromArray(IDs, jLowest)
            Else
                ArrayProcedures.RemoveStringFromArray(IDs, jLowest)
                ArrayProcedures.RemoveStringFromArray(IDs, iLowest)
            End If
            ' As in MakeTreeNJ, the merged subtree sits last, matching the new node's index in
            ' Branchesi and in the rebuilt D.
            ReDim Preserve IDs(N - 2)
            IDs(N - 2) = strNexus
            ' Same path marking as in MakeTreeNJ: each joined branch is recorded on the path
            ' between its cluster's taxa and every taxon outside that cluster.
            For I = 0 To N - 1
                'Creating a combination of branches among taxa to left and right of updated branch
                If I <> iLowest Then
                    For K = 0 To Branchesi(I).Length - 1
                        For L = 0 To Branchesi(iLowest).Length - 1
                            Br_i = Branchesi(I)(K)
                            Br_j = Branchesi(iLowest)(L)
                            X(Br_i, Br_j, iBranch) = 1
                            X(Br_j, Br_i, iBranch) = 1
                        Next L
                    Next K
                End If
                If I <> jLowest Then
                    For K = 0 To Branchesi(I).Length - 1
                        For L = 0 To Branchesi(jLowest).Length - 1
                            Br_i = Branchesi(I)(K)
                            Br_j = Branchesi(jLowest)(L)
                            X(Br_i, Br_j, jBranch) = 1
                            X(Br_j, Br_i, jBranch) = 1
                        Next L
                    Next K
                End If
            Next I
            For Each n_i In Branchesi(iLowest)
                RightOrLeft(iBranch, n_i) = True
            Next
            For Each n_j In Branchesi(jLowest)
                RightOrLeft(jBranch, n_j) = True
            Next

            If Branchesi(iLowest).Length = 1 Then TerminalBranch(iBranch) = True
            If Branchesi(jLowest).Length = 1 Then TerminalBranch(jBranch) = True

            'Reconstruct the Branchesi array
            Size_i = Branchesi(iLowest).Length
            Size_j = Branchesi(jLowest).Length
            ReDim Branchesi_temp(Size_i + Size_j - 1)
            For I = 0 To Size_i - 1
                Branchesi_temp(I) = Branchesi(iLowest)(I)
            Next
            For I = 0 To Size_j - 1
                Branchesi_temp(I + Size_i) = Branchesi(jLowest)(I)
            Next

            'Resizing the U array to account for a new node
            ReDim Preserve U(N)
            U(N) = Umin

            'Calculating average distances to the new node
            Dim U_average As Double
            ReDim Davg(N, N)
            For I = 0 To N - 1
                For J = 0 To N - 1
                    Davg(I, J) = D(I, J)
                Next
            Next
            ' Distance to the new node is the size-weighted mean of the two joined clusters'
            ' distances. Example: sizes 1 and 2 with d_im = 0.2 and d_jm = 0.5 give (0.2 + 1.0)/3
            ' = 0.4.
            For m = 0 To N - 1
                If m <> iLowest Then
                    If m <> jLowest Then
                        U_average = (Davg(iLowest, m) * Size_i + Davg(jLowest, m) * Size_j) / (Size_i + Size_j)
                        Davg(m, N) = U_average          'Adding the horizontal one
                        Davg(N, m) = U_average          'Adding the vertical one
                    End If
                End If

            Next m
            'First, remove iLowest and jLowest value from U and place values below iLowest up one unit
            If iLowest > jLowest Then
                ArrayProcedures.RemoveDoubleFromArray(U, iLowest)
                ArrayProcedures.RemoveDoubleFromArray(U, jLowest)
            Else
                ArrayProcedures.RemoveDoubleFromArray(U, jLowest)
                ArrayProcedures.RemoveDoubleFromArray(U, iLowest)
            End If

            'Second, remove iLowest and jLowest rows from Branchesi and lower rows up one unit
            If iLowest > jLowest Then
                For K = iLowest To N - 2
                    Branchesi(K) = Branchesi(K + 1)
                Next
                For m = jLowest To N - 3
                    Branchesi(m) = Branchesi(m + 1)
                Next
                Branchesi(N - 2) = Branchesi_temp
                ReDim Preserve Branchesi(N - 2)
            Else
                For m = jLowest To N - 2
                    Branchesi(m) = Branchesi(m + 1)
                Next
                For K = iLowest To N - 3
                    Branchesi(K) = Branchesi(K + 1)
                Next
                Branchesi(N - 2) = Branchesi_temp
                ReDim Preserve Branchesi(N - 2)
            End If
            'Removing old rows and columns from D
            'Do not remove the new rows or columns corresponding to the new OTUs
            ReDim D(N - 2, N - 2)                   'New number of taxa
            Cur_n = 0 : row = 0
            'First, remove the i and j rows and then the i and j columns
            For I = 0 To N 'Original number of taxa
                If I <> iLowest And I <> jLowest Then                'Removing elements of the row
                    Cur_n = Cur_n + 1 : row = 0
                    For J = 0 To N                           'Original number of taxa(N-2 rows and N columns)
                        If J <> iLowest And J <> jLowest Then
                            row = row + 1
                            D(Cur_n - 1, row - 1) = Davg(I, J)
                        End If
                    Next J
                End If
            Next I

            'Remove iLowest and jLowest taxa
            'Change number of active taxa
            N = N - 1
        Next

        'Adding last internal branch
        Umin = D(0, 1) / 2
        Dad = Umin - U(0)
        Dbro = Umin - U(1)
        BranchLengths(BranchNo) = Dad + Dbro
        If IDs(0) < IDs(1) Then
            strNexus = "(" + IDs(0)
            strNexus = strNexus + ":" + CStr(Dad)
            strNexus = strNexus + ", " + IDs(1)
            strNexus = strNexus + ":" + CStr(Dbro)
            strNexus = strNexus + ")"
        Else
            strNexus = "(" + IDs(1)
            strNexus = strNexus + ":" + CStr(Dbro)
            strNexus = strNexus + ", " + IDs(0)
            strNexus = strNexus + ":" + CStr(Dad)
            strNexus = strNexus + ")"
        End If

        ' Marks the central branch on the path of every pair that spans the two remaining
        ' clusters.
        For I = 0 To Branchesi(0).Length - 1
            For J = 0 To Branchesi(1).Length - 1
                Br_i = Branchesi(0)(I)
                Br_j = Branchesi(1)(J)
                X(Br_i, Br_j, BranchNo) = 1
                X(Br_j, Br_i, BranchNo) = 1
            Next J
        Next I
        'Add a True to RightOrLeft for last internal branch for taxa in Branchesi(0)
        'and False for taxa in Branchesi(1)
        For Each n_i In Branchesi(0)
            RightOrLeft(BranchNo, n_i) = True
        Next

        If Branchesi(0).Length = 1 Then TerminalBranch(BranchNo) = True
        If Branchesi(1).Length = 1 Then TerminalBranch(BranchNo) = True

        blnTreeMade = True
    End Sub

    ''' <summary>
    ''' Ratio of terminal branch length to total branch length, from 0 to 1. Example: terminal
    ''' branches adding to 0.6 out of a total of 0.8 give 0.75.
    ''' </summary>
    Function PercentTerminal() As Double
        Dim I As Integer, J As Integer, D As Double
        For I = 0 To mNBranches - 1
            D += BranchLengths(I)
            Dim num_true As Integer = 0
            For J = 0 To mNSamples - 1
                If RightOrLeft(I, J) = True Then num_true = num_true + 1
            Next
            'A branch with a single taxon on one side is terminal
            If num_true = 1 Then PercentTerminal = PercentTerminal + BranchLengths(I)
            If num_true = mNSamples - 1 Then PercentTerminal = PercentTerminal + BranchLengths(I)
        Next I
        PercentTerminal = PercentTerminal / D
    End Function
    ''' <summary>
    ''' Writes terminal branches as taxon and length, then interior branches as the two taxon groups
    ''' they separate. BootstrapSupport, when given, is indexed by branch number like BranchLengths.
    ''' </summary>
    Function BranchesToString(Optional ByRef BootstrapSupport() As Double = Nothing) As String
        Dim S As New StringBuilder
        Dim nTrue As Integer, nFalse As Integer
        Dim I As Integer, J As Integer, K As Integer

        S.Append("TERMINAL BRANCHES" + vbCrLf + vbCrLf)
        S.Append("Taxon".PadRight(MaxLSampleID) + vbTab + "Branch length" + vbCrLf)
        For I = 0 To mNBranches - 1
            ' GoTo Continue_I skips to Next, acting as a continue for branches that are not
            ' terminal.
            If TerminalBranch(I) = False Then GoTo Continue_I
            nTrue = 0
            nFalse = 0
            For J = 0 To mNSamples - 1
                If RightOrLeft(I, J) = True Then nTrue = nTrue + 1
            Next
            nFalse = mNSamples - nTrue
            'If nTrue = 1 then the single taxon on the True side is the terminal taxon
            If nTrue = 1 Then
                For J = 0 To mNSamples - 1
                    If RightOrLeft(I, J) = True Then
                        S.Append(mSampleIDs(J).PadRight(MaxLSampleID) + vbTab)
                        GoTo Done1
                    End If
                Next
            End If
Done1:
            'If nFalse = 1 then the single taxon on the False side is the terminal taxon
            If nFalse = 1 Then
                For J = 0 To mNSamples - 1
                    If RightOrLeft(I, J) = False Then
                        S.Append(mSampleIDs(J).PadRight(MaxLSampleID) + vbTab)
                    End If
                Next
            End If
            S.Append(Format(BranchLengths(I), "0.0000") + vbCrLf)
Continue_I:
        Next
        S.AppendLine()
        S.AppendLine()
        S.Append("INTERIOR BRANCHES" + vbCrLf)
        S.AppendLine()
        If BootstrapSupport Is Nothing Then
            S.Append("Length" + vbTab + vbTab + "Populations separated" + vbCrLf)
        Else
            S.Append("Length" + vbTab + vbTab + "B.S." + vbTab + "Populations separated" + vbCrLf)
        End If

        For I = 0 To mNBranches - 1
            If TerminalBranch(I) = True Then GoTo Continue_I2
            ' Length is padded to 8 characters so the tab after it lines up the next columns.
            S.Append(Format(BranchLengths(I), "0.0000").PadRight(8) + vbTab)
            If BootstrapSupport Is Nothing = False Then S.Append(Format(BootstrapSupport(I), "0.00") + vbTab)
            Dim nLeft As Integer = 0, nRight As Integer = 0
            For J = 0 To mNSamples - 1
                If RightOrLeft(I, J) = True Then nLeft = nLeft + 1
            Next
            nRight = mNSamples - nLeft
            ' The smaller side is printed first; K counts names written so that no comma follows
            ' the last one.
            If nLeft <= nRight Then
                S.Append("(")
                K = 0
                For J = 0 To mNSamples - 1
                    If RightOrLeft(I, J) = True Then
                        S.Append(mSampleIDs(J))
                        K = K + 1
                        If K < nLeft Then S.Append(", ")
                    End If
                Next
                S.Append(") <---> ")
                S.Append("(")
                K = 0
                For J = 0 To mNSamples - 1
                    If RightOrLeft(I, J) = False Then
                        S.Append(mSampleIDs(J))
                        K = K + 1
                        If K < nRight Then S.Append(", ")
                    End If
                Next
                S.Append(")")
                S.AppendLine()
            Else
                S.Append("(")
                K = 0
                For J = 0 To mNSamples - 1
                    If RightOrLeft(I, J) = False Then
                        S.Append(mSampleIDs(J))
                        K = K + 1
                        If K < nRight Then S.Append(", ")
                    End If
                Next
                S.Append(") <---> ")
                S.Append("(")
                K = 0
                For J = 0 To mNSamples - 1
                    If RightOrLeft(I, J) = True Then
                        S.Append(mSampleIDs(J))
                        K = K + 1
                        If K < nLeft Then S.Append(", ")
                    End If
                Next
                S.Append(")")
                S.AppendLine()
            End If
Continue_I2:
        Next
        Return S.ToString
    End Function

    Sub MakeTreeViewFile(Optional ByVal strFileName As String = "", Optional ByVal strDescription As String = "")
        ' Raises 9999 before asking for a file name, so nothing is written without a tree.
        If blnTreeMade = False Then Err.Raise(9999)
        Dim I As Integer, S As String
        ' An empty name makes FileProcedures prompt for one.
        If strFileName = "" Then strFileName = FileProcedures.Files_GetFileNameToSaveAs("Tree view file | *.tre", "Name of File to Create")
        S = "#NEXUS" + vbCrLf
        S = S + vbCrLf + vbCrLf
        S = S + "BEGIN TREES;" + vbCrLf
        S = S + "[!]" + vbCrLf
        ' TRANSLATE maps each index number used as a leaf label in strNexus to its sample ID.
        ' Every entry but the last ends in a comma, and the block closes with a semicolon.
        S = S + vbTab + "TRANSLATE" + vbCrLf
        For I = 0 To mNSamples - 1
            S = S + vbTab + CStr(I) + vbTab + mSampleIDs(I)
            If I < mNSamples - 1 Then S = S + ","
            S = S + vbCrLf
        Next I
        S = S + vbTab + ";" + vbCrLf
        S = S + "UTREE * " + strDescription + " = " + strNexus + ";" + vbCrLf
        S = S + "ENDBLOCK;"
        FileProcedures.Files_MakeTextFile(strFileName)
        FileProcedures.Files_WriteToFile(strFileName, S)
    End Sub

    ''' <summary>
    ''' Writes the full observed matrix, diagonal included, with IDs padded to the longest one. No
    ''' line break follows the last row.
    ''' </summary>
    Function DistanceMatrixToString() As String
        Dim I As Integer, J As Integer, lngLong As Integer
        Dim S As New StringBuilder
        For I = 0 To mNSamples - 1
            If mSampleIDs(I).Length > lngLong Then lngLong = CInt(mSampleIDs(I).Length)
        Next
        If mTitle <> "" Then S.Append(mTitle + vbCrLf + vbCrLf)
        For I = 0 To mNSamples - 1
            S.Append(mSampleIDs(I).PadRight(lngLong))
            For J = 0 To mNSamples - 1
                S.Append(vbTab + Format(mDObs(I, J), "0.0000"))
            Next
            If I < mNSamples - 1 Then S.AppendLine()
        Next
        Return S.ToString
    End Function

    ''' <summary>
    ''' Same layout as DistanceMatrixToString but with the path lengths from FittedDistances, so it
    ''' needs a built tree.
    ''' </summary>
    Function DistanceMatrixFittedToString() As String
        Dim I As Integer, J As Integer, lngLong As Integer
        Dim S As New StringBuilder
        Dim FittedD(,) As Double
        FittedD = FittedDistances()
        For I = 0 To mNSamples - 1
            If mSampleIDs(I).Length > lngLong Then lngLong = CInt(mSampleIDs(I).Length)
        Next
        If mTitle <> "" Then S.Append(mTitle + vbCrLf + vbCrLf)
        For I = 0 To mNSamples - 1
            S.Append(mSampleIDs(I).PadRight(lngLong))
            For J = 0 To mNSamples - 1
                S.Append(vbTab + Format(FittedD(I, J), "0.0000"))
            Next
            If I < mNSamples - 1 Then S.AppendLine()
        Next
        Return S.ToString
    End Function

    ''' <summary>
    ''' Reads through a DistanceMatrix and returns False when it reports failure, leaving the
    ''' current data unchanged.
    ''' </summary>
    Function ReadDistanceMatrixFromFile(Optional ByVal strPath As String = "") As Boolean
        Dim I As Integer, J As Integer
        With New DistanceMatrix
            If .ReadMatrixFromTextFile(strPath) = False Then Return False
            mTitle = .Title
            mNSamples = .NPops
            ReDim mSampleIDs(mNSamples - 1)
            For I = 0 To mNSamples - 1
                mSampleIDs(I) = .IDs(I)
            Next
            ReDim mDObs(mNSamples - 1, mNSamples - 1)
            For I = 0 To mNSamples - 1
                ' Only the lower triangle (J < I) is read and mirrored, so the stored matrix is
                ' symmetric with a zero diagonal whatever the source holds above it.
                For J = 0 To I - 1
                    mDObs(I, J) = .D(I, J)
                    mDObs(J, I) = mDObs(I, J)
                Next
            Next
            Return True
        End With
    End Function

    ''' <summary>
    ''' Coefficient of determination of fitted against observed distances over all pairs I &lt; J: 1
    ''' - SSres/SSd. Example: SSres = 0.002 and SSd = 0.04 give 0.95.
    ''' </summary>
    Function RSquared() As Double
        Dim FittedD(,) As Double
        Dim I As Integer, J As Integer
        Dim mean As Double, SSd As Double, SSres As Double
        FittedD = FittedDistances()
        For I = 0 To mNSamples - 1
            For J = I + 1 To mNSamples - 1
                mean += mDObs(I, J)
            Next
        Next
        mean /= NComparisons
        For I = 0 To mNSamples - 1
            For J = I + 1 To mNSamples - 1
                SSres += (FittedD(I, J) - mDObs(I, J)) ^ 2
                SSd += (mDObs(I, J) - mean) ^ 2
            Next
        Next
        RSquared = 1 - SSres / SSd
    End Function
End Class
