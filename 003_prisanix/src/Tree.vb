''' <summary>
''' Nodes 0 to NTips - 1 are tips at time 0. Internal nodes follow, each with a higher index than
''' its children. Node NNodes - 1 is the root, whose Ancestors entry stays -1. Times are in
''' generations.
''' </summary>
Public Class Tree

    Public ID As String                 'Tree identifier
    Public NNodes As Integer
    Public Times() As Double
    Public Ancestors(), GeneticIDs() As Integer

    Function NewickString() As String
        Dim NewickSubtree, i, n, Ancestor, j As Integer
        Dim br1, br2 As Double
        Dim x, y, z, r As String
        Dim FirstSubtree(), SecondSubtree() As Integer
        Dim Newick(NNodes - 1) As String
        ReDim FirstSubtree(NNodes - 1), SecondSubtree(NNodes - 1)

        For n = 0 To NNodes - 1
            FirstSubtree(n) = -1
            SecondSubtree(n) = -1
        Next
        ' Every non-root node registers with its parent, so each internal node ends with two
        ' children. The lower index becomes the first subtree.
        For n = 0 To NNodes - 2
            Ancestor = Ancestors(n)
            If FirstSubtree(Ancestor) = -1 Then
                FirstSubtree(Ancestor) = n
            Else
                SecondSubtree(Ancestor) = n
            End If
        Next
        For n = 0 To NTips() - 1
            Newick(n) = CStr(n)
        Next

        ' Children have lower indices than their parent, so their strings already exist. The last
        ' string built belongs to the root and is returned. Tips are labelled by node index, not
        ' by GeneticID.
        For n = NTips() To NNodes - 1
            br1 = Times(n) - Times(FirstSubtree(n))
            br2 = Times(n) - Times(SecondSubtree(n))
            ' Branch length is parent time minus child time. For example, 12.5 - 3 gives "9.5000".
            x = Format(br1, "0.0000")
            y = Format(br2, "0.0000")
            z = Newick(FirstSubtree(n))
            j = SecondSubtree(n)
            r = "(" & z & ":" & x & "," & Newick(j) & ":" & y & ")"
            Newick(n) = r
        Next
        NewickString = r
    End Function


    ''' <summary>
    ''' This climbs from whichever side has the younger parent until both parents match. Two
    ''' different parents with the same time raise error 9999, because neither side can be chosen to
    ''' climb.
    ''' </summary>
    Function MostRecentCommonAncestor(ByVal node1 As Integer, ByVal node2 As Integer) As Integer
        Dim Ancestor1, Ancestor2, output As Integer
        Dim T1, T2 As Double
        Ancestor1 = Ancestors(node1)
        Ancestor2 = Ancestors(node2)
        T1 = Times(Ancestor1)
        T2 = Times(Ancestor2)

        If Ancestor1 <> Ancestor2 And T1 = T2 Then Err.Raise(9999)
        If Ancestor1 = Ancestor2 Then 'Nodes are monophyletic
            output = Ancestor1
        Else 'Nodes are not monophyletic
            If T1 < T2 Then 'Need to find ancestor of tip 2
                output = MostRecentCommonAncestor(Ancestor1, node2)
            ElseIf T2 < T1 Then
                output = MostRecentCommonAncestor(Ancestor2, node1)
            Else 'Can't happen
            End If 'Recursively retrace nodes
        End If
        MostRecentCommonAncestor = output
    End Function


    Function DistanceMatrixTree() As Double(,)
        'Creates distance matrix describing divergence of haplotypes
        'along ancestral tree.
        Dim i, j, NTips As Integer
        Dim output(,) As Double
        NTips = Me.NTips()
        ReDim output(NTips - 1, NTips - 1)
        For i = 0 To NTips - 1
            For j = i + 1 To NTips - 1
                ' Tips sit at time 0, so the divergence is twice the MRCA's time. For example, an
                ' ancestor at generation 150 gives 300.
                output(i, j) = 2 * Times(MostRecentCommonAncestor(i, j))
                output(j, i) = output(i, j)
            Next
        Next
        DistanceMatrixTree = output
    End Function


    Function NTips() As Integer
        ' A binary tree with n tips has 2n - 1 nodes, so 9 nodes give 5 tips.
        NTips = CInt((NNodes + 1) / 2)
    End Function

    ''' <summary>
    ''' This counts distinct GeneticIDs among the tips. For example, tip IDs 0, 2, 2, 5 give 3.
    ''' </summary>
    Function NAllelesAtTreeTips(Optional ByVal CountGene() As Boolean = Nothing) As Integer
        Const IS_VISITED As Boolean = True
        Dim ID, MaxID As Integer
        Dim Output As Integer
        Dim NGenesAtTips, i As Integer
        Dim x(,), y() As Boolean
        MaxID = 0
        ' y covers IDs 0 to 1000 only, so every counted tip ID must lie in that range.
        ReDim x(1000, 1000), y(1000)
        ' CInt rounds 0.5 to even, so an unprepared tree with NNodes = 0 gives 0 tips and raises.
        NGenesAtTips = CInt((NNodes + 1) / 2)
        If NGenesAtTips = 0 Then Err.Raise(9999)
        ' CountGene is indexed by tip, and only entries set to True are counted.
        If CountGene Is Nothing Then
            For i = 0 To NGenesAtTips - 1
                ID = GeneticIDs(i)
                If ID > MaxID Then
                    MaxID = ID
                End If
                y(ID) = True
            Next
        End If
        If CountGene IsNot Nothing Then
            For i = 0 To NGenesAtTips - 1
                If CountGene(i) = IS_VISITED Then
                    ID = GeneticIDs(i)
                    If ID > MaxID Then
                        MaxID = ID
                    End If
                    y(ID) = True
                End If
            Next
        End If
        For i = 0 To MaxID
            If y(i) = IS_VISITED Then Output += 1
        Next
        NAllelesAtTreeTips = Output
    End Function

    ''' <summary>
    ''' NewCoalescentTree numbers tips in sample order, so sample i occupies the block after samples
    ''' 0 to i - 1.
    ''' </summary>
    Public Sub RandomizeGeneticIDs(ByRef SampleSizes() As Integer)
        Dim LB, UB, n, i, j As Integer
        Dim r As Integer
        n = SampleSizes.Length
        LB = 0 : UB = SampleSizes(0) - 1
        For i = 0 To n - 1
            If i > 0 Then
                LB += SampleSizes(i - 1)
                UB += SampleSizes(i)
            End If

            For j = LB To UB
                r = RandomInteger(LB, UB)
                SwapIntegers(GeneticIDs(j), GeneticIDs(r))
            Next
        Next
    End Sub

    Public Sub Dimension(ByVal NTotalNodes As Integer)
        'Dimensions arrays that store import coalescent data. NTotalNodes equals
        'the total number of nodes in the tree, counting both tips and internal 
        'nodes, assuming all tree tips were sampled at the same time. Rule is that tips
        'are labeled 0 -> # Sampled Genes - 1, and internal nodes are labeled 
        'sequentially upwards form there.
        ReDim Times(NTotalNodes - 1)
        ReDim Ancestors(NTotalNodes - 1)
        ReDim GeneticIDs(NTotalNodes - 1)
    End Sub

    Public Sub Prepare(ByVal EvoHist As EvoHist)
        'Function dimensions arrays holding tips of tree, and acnestors. All
        'tips are located at indexes 0 -> Number of genes carried by tips. Next
        'its ancestor, then ancestor of ancestor and so on...
        If NNodes > 0 Then Err.Raise(9999) 'An error is thrown if the tree has already been prepared.
        Dim s, n, x, i, j As Integer
        'Count number of tips on tree.
        For i = 0 To EvoHist.NSamples - 1
            n += EvoHist.NSampleGenes(i)
        Next
        ' For example, samples of 3 and 2 give 5 tips and 9 nodes.
        x = n * 2 - 1
        NNodes = x
        ReDim Times(x - 1), Ancestors(x - 1), GeneticIDs(x - 1)

        'Initialize entries to -1
        For i = 0 To x - 1
            ' CoalesceTwoNodes relies on -1 to mark a node with no parent yet. The root keeps this
            ' value.
            Ancestors(i) = -1
            GeneticIDs(i) = -1
        Next

    End Sub

    Public Sub MutateSSM(ByVal u As Double)
        Dim Ancestor, Steps, n As Integer
        Dim Duration, ExpectedNumberOfRepeats As Double
        GeneticIDs(NNodes - 1) = 1000
        For n = NNodes - 2 To 0 Step -1
            Ancestor = Ancestors(n)
            Duration = Times(Ancestor) - Times(n)
            'Determine number of mutations along branch
            ExpectedNumberOfRepeats = Duration * u
            Steps = RandomNumberPoisson(ExpectedNumberOfRepeats)
            'Add mutations to branch.
            Dim DeltaTR As Integer = 0
            For i As Integer = 1 To Steps
                If RandomDouble() > 0.5 Then
                    DeltaTR = DeltaTR + 1
                Else
                    DeltaTR = DeltaTR - 1
                End If
            Next
            GeneticIDs(n) = CInt(GeneticIDs(Ancestor) + DeltaTR)
        Next
    End Sub
    Public Sub MutateIAM(ByVal u As Double)
        Dim Ancestor, Counter, n As Integer
        Dim Duration As Double
        ' The root gets allele 0, and nodes are visited from the highest index down so each parent
        ' is set before its children. A branch with any mutation gets one new ID however many
        ' mutations it carries. Counter starts at 1 and is raised first, so new IDs begin at 2.
        GeneticIDs(NNodes - 1) = 0
        Counter = 1
        For n = NNodes - 2 To 0 Step -1
            Ancestor = Ancestors(n)
            Duration = Times(Ancestor) - Times(n)
            'Determine number of mutations along branch
            If PoissonZero(u * Duration) = False Then
                Counter = Counter + 1
                GeneticIDs(n) = Counter
            Else
                GeneticIDs(n) = GeneticIDs(Ancestor)
            End If
        Next
    End Sub

    Public Sub MutateIAM_NoRecentMutations(ByVal u As Double, ByVal t As Integer)
        Const MUTATION_HAS_OCCURED As Boolean = True
        Dim Ancestor, Counter, n As Integer
        Dim Time0, Time1, Duration, br As Double
        Dim MutationHasOccured As Boolean
        GeneticIDs(NNodes - 1) = 1
        Counter = 1
        For n = NNodes - 2 To 0 Step -1

            Ancestor = Ancestors(n)
            Time0 = Times(Ancestor)
            Time1 = Times(n)
            If Time0 < t Then MutationHasOccured = False
            If Time0 > t And Time1 >= t Then
                Br = Time0 - Time1
                If PoissonZero(u * br) = False Then
                    MutationHasOccured = MUTATION_HAS_OCCURED
                Else
                    MutationHasOccured = False
                End If
            End If
            If Time0 > t And Time1 < t Then
                Br = Time0 - CDbl(t)
                If PoissonZero(u * br) = False Then
                    MutationHasOccured = MUTATION_HAS_OCCURED
                Else
                    MutationHasOccured = False
                End If
            End If

            If MutationHasOccured = MUTATION_HAS_OCCURED Then
                Counter = Counter + 1
                GeneticIDs(n) = Counter
            Else
                GeneticIDs(n) = GeneticIDs(Ancestor)
            End If
        Next
    End Sub
    Public Sub MutateK_IAM(ByVal k As Integer, Optional ByRef CountGene() As Boolean = Nothing)
        'Draw Poisson Number of mutations along branches of the Coalescent Tree.
        'Each mutation must be unique. That is, it is infinite-sites Mutation.
        'Module places mutations onto tips of trees, and trace it back in time.
        Const VISITED As Boolean = True
        Dim r As Double 'Random number, between 0 and 1.
        Dim Cumulative As Double 'Cumulative prob. distribution
        Dim LengthOfTree As Double 'Sum of the branch lengths of gen. tree
        Dim Length As Double, NMutations As Integer
        Dim Ancestor, Node, MutationCounter As Integer, NTips As Integer
        Dim Nloops, NAllelesAtTips As Integer, NNewMutations As Integer
        Dim KeepTree As Boolean, VisitedNodes() As Boolean
        Dim Time1, Time2, br As Double
        Dim NodeLengthProb() As Double 'Prob. distr. of node lengths
        ReDim NodeLengthProb(NNodes), VisitedNodes(NNodes)
        NTips = CInt((NNodes + 1) / 2)

        ' The root carries allele 0, so k - 1 mutations can give at most k alleles at the tips.
        ' This is the smallest number that could reach k.
        NNewMutations = k - 1

        ' The root is excluded because it has no parent. Each branch's share of the total length
        ' is its chance of getting a mutation. For example, a branch of 2 in a tree of length 10
        ' gets 0.2.
        For Node = 0 To NNodes - 2
            Time1 = Times(Node)
            Ancestor = Ancestors(Node)
            Time2 = Times(Ancestor)
            br = Time2 - Time1
            If br = 0 Then Err.Raise(9999, , "Tree has branch length of zero.")
            LengthOfTree = LengthOfTree + br
            NodeLengthProb(Node) = br
        Next
        Dim TotalProb As Double
        For Node = 0 To NNodes - 2
            NodeLengthProb(Node) = NodeLengthProb(Node) / LengthOfTree
            TotalProb = TotalProb + NodeLengthProb(Node)
        Next
        If System.Math.Abs(TotalProb - 1) > 0.000001 Then
            Err.Raise(9999)
        End If

        'Initialize all nodes to contain no mutations.
        For Node = 0 To NNodes - 1
            GeneticIDs(Node) = -1
        Next

        ' k must be reachable among the counted tips, otherwise this loop never exits.
        Do
            For Nloops = 1 To NNewMutations
NextMutation:
                r = RandomDouble()
                Cumulative = 0 'Reset cumulative
                For Node = NNodes - 1 To 0 Step -1
                    Cumulative += NodeLengthProb(Node)
                    If Cumulative > r Then
                        'If Node has sampled gene copy on it, jump to first line of the
                        'for-loop and try again.
                        If VisitedNodes(Node) = VISITED Then
                            GoTo NextMutation
                        Else
                            MutationCounter += 1
                            GeneticIDs(Node) = MutationCounter
                            VisitedNodes(Node) = VISITED
                            GoTo Proceed
                        End If
                    End If
                Next Node
                Err.Raise(9999, , "Can't decide  where to place mutation.")
Proceed:        'Break out of hierarchy of for-loops if this line is reached.
            Next Nloops
            'Copy alleles down to tips.
            GeneticIDs(NNodes - 1) = 0
            NMutations = 0
            For Node = NNodes - 2 To 0 Step -1
                If VisitedNodes(Node) = False Then
                    GeneticIDs(Node) = GeneticIDs(Ancestors(Node))
                Else
                    NMutations = NMutations + 1
                    GeneticIDs(Node) = NMutations
                End If
            Next Node
            NAllelesAtTips = NAllelesAtTreeTips(CountGene)
            If NAllelesAtTips >= k Then
                Exit Do
            Else
                ' Mutations already placed are kept, and only the shortfall is added. A new
                ' mutation raises the allele count by at most one, so the count reaches k without
                ' passing it, as the check after the loop requires.
                NNewMutations = k - NAllelesAtTips
            End If
        Loop
        NAllelesAtTips = NAllelesAtTreeTips(CountGene)

        If NAllelesAtTips <> k Then Err.Raise(9999)
    End Sub

    Public Sub MutateK_SSM(ByVal k As Integer, Optional ByVal CountGene As Object = Nothing)
        Err.Raise(9999, , "this module hasn't been modified to accomodate 'CountGene'")
        'Draw Poisson Number of mutations along branches of the Coalescent Tree.
        'Each mutation must be unique. That is, it is infinite-sites Mutation.
        'Module places mutations onto tips of trees, and trace it back in time.
        Dim te, r As Double 'Random number, between 0 and 1.
        Dim Cumulative As Double 'Cumulative prob. distribution
        Dim LengthOfTree As Double 'Sum of the branch lengths of gen. tree
        Dim Length As Double, NMutations As Integer
        Dim Ancestor, Node, MutationCounter As Integer
        Dim Nloops, NAllelesAtTips As Integer, NNewMutations As Integer
        Dim KeepTree As Boolean, NodeMutations() As Integer
        Dim Time1, Time2, br, TotalProb As Double
        Dim NodeLengthProb() As Double 'Prob. distr. of node lengths
        Dim CumulativeMutations As Integer, Iterations As Integer
        ReDim NodeLengthProb(NNodes), NodeMutations(NNodes)
        NNewMutations = k - 1
        For Node = 1 To NNodes - 1
            Time1 = Times(Node)
            Ancestor = Ancestors(Node)
            Time2 = Times(Ancestor)
            br = Time2 - Time1
            LengthOfTree += br
            NodeLengthProb(Node) = br
            If NodeLengthProb(Node) < 0 Then Err.Raise(9999)
        Next
        For Node = 1 To NNodes - 1
            NodeLengthProb(Node) = NodeLengthProb(Node) / LengthOfTree
            TotalProb += NodeLengthProb(Node)
        Next
        If System.Math.Abs(TotalProb - 1) > 0.0000001 Then Err.Raise(9999)
        For Node = 1 To NNodes
            GeneticIDs(Node) = 0
        Next
        GeneticIDs(NNodes) = 100
        Do
            CumulativeMutations += NNewMutations
            For Nloops = 1 To NNewMutations
                r = RandomDouble()
                Cumulative = 0 'Reset cumulative
                For Node = NNodes - 1 To 1 Step -1
                    Cumulative += NodeLengthProb(Node)
                    If Cumulative > r Then
                        If RandomDouble() < 0.5 Then
                            NodeMutations(Node) = NodeMutations(Node) + 1
                        Else
                            NodeMutations(Node) = NodeMutations(Node) - 1
                        End If
                        GoTo Proceed
                    End If
                Next Node
                Err.Raise(9999, , "Can't decide  where to place mutation.")
Proceed:
            Next Nloops
            'Copy alleles down to tips.
            For Node = NNodes - 1 To 1 Step -1
                Ancestor = Ancestors(Node)
                GeneticIDs(Node) = GeneticIDs(Ancestor) + NodeMutations(Node)
            Next Node
            NAllelesAtTips = NAllelesAtTreeTips(CType(CountGene, Boolean()))
            If NAllelesAtTips >= k Then
                Exit Do
            Else
                NNewMutations = k - NAllelesAtTips
            End If
        Loop
        Iterations += 1
        MsgBox(CStr(CumulativeMutations) & " mutations in " & CStr(Iterations) & " calls ")
        MsgBox(1 / (Times(NNodes) / CumulativeMutations))
        CumulativeMutations = 0
    End Sub

    Public Sub MutateSequencK_IAM(ByVal k As Integer, Optional ByVal CountGene As Object = Nothing)
        'Draw Poisson Number of mutations along branches of the Coalescent Tree.
        'Each mutation must be unique. That is, it is infinite-sites Mutation.
        'Module places mutations onto tips of trees, and trace it back in time.
        Const VISITED As Boolean = True
        Dim r As Double 'Random number, between 0 and 1.
        Dim Cumulative As Double 'Cumulative prob. distribution
        Dim LengthOfTree As Double 'Sum of the branch lengths of gen. tree
        Dim Length As Double, NMutations As Integer
        Dim Ancestor, Node, MutationCounter As Integer, NTips As Integer
        Dim Nloops, NAllelesAtTips As Integer, NNewMutations As Integer
        Dim KeepTree As Boolean, VisitedNodes() As Boolean
        Dim Time1, Time2, br As Double
        Dim NodeLengthProb() As Double 'Prob. distr. of node lengths
        ReDim NodeLengthProb(NNodes - 1), VisitedNodes(NNodes - 1)
        NTips = CInt((NNodes + 1) / 2)

        NNewMutations = k - 1

        For Node = 0 To NNodes - 2
            GeneticIDs(Node) = 0
            Time1 = Times(Node)
            Ancestor = Ancestors(Node)
            Time2 = Times(Ancestor)
            br = Time2 - Time1
            If br = 0 Then Err.Raise(9999, , "Tree has branch length of zero.")
            LengthOfTree += br
            NodeLengthProb(Node) = br
        Next
        Dim TotalProb As Double
        For Node = 0 To NNodes - 2
            NodeLengthProb(Node) = NodeLengthProb(Node) / LengthOfTree
            TotalProb += NodeLengthProb(Node)
        Next
        If System.Math.Abs(TotalProb - 1) > 0.000001 Then
            Err.Raise(9999)
        End If

        'Initialize all nodes to contain no mutations.
        For Node = 0 To NNodes - 1
            GeneticIDs(Node) = 0
        Next

        MutationCounter = 1
        Do
            For Nloops = 1 To NNewMutations
                r = RandomDouble()
                Cumulative = 0 'Reset cumulative
                For Node = NNodes - 1 To 0 Step -1
                    Cumulative += NodeLengthProb(Node)
                    If Cumulative > r Then
                        'If Node has sampled gene copy on it, goto next repetition of DO-LOOP
                        'and try again.
                        If VisitedNodes(Node) = VISITED Then
                            GoTo NextMutation
                        Else
                            MutationCounter += 1
                            GeneticIDs(Node) = MutationCounter
                            VisitedNodes(Node) = VISITED
                            GoTo Proceed
                        End If
NextMutation:
                        'Then jump to first line of this for-loop
                    End If
                Next Node
                Err.Raise(9999, , "Can't decide  where to place mutation.")
Proceed:        'Break out of hierarchy of for-loops if this line is reached.
            Next Nloops
            'Copy alleles down to tips.
            GeneticIDs(NNodes - 1) = 1
            For Node = NNodes - 2 To 0 Step -1
                If VisitedNodes(Node) = False Then
                    GeneticIDs(Node) = GeneticIDs(Ancestors(Node))
                Else
                End If
            Next Node
            NAllelesAtTips = NAllelesAtTreeTips(CType(CountGene, Boolean()))
            If NAllelesAtTips >= k Then
                Exit Do
            Else
                NNewMutations = k - NAllelesAtTips
            End If
        Loop
    End Sub

    Public Function RenumberTreeTips() As Integer
        'Function takes an array of type 'Tips', which has dimension 'NTreeTips - 1'.
        'where Ntips is the number of tips on the backbone tree. For each of the tips,
        'the array contains information about genetic-ID of the tips. The purpose of this
        'function is identify the gentic-IDs that are on the different tips, and to give
        'each one a unique value, starting with zero and increasing by one each time a new
        'ID is encountered.
        'ALGORITHM:
        'Goes through each tree tip, from tip 0 towards tip NNodes. 
        'every time a unique genetic ID is encountered, assigns it the lowest integer that has not yet been assigned to a
        'genetic ID. It starts by assigning the first genetic ID encountered the integer zero,
        'then assigns the second unique genetic ID the integer 1, and so on...
        'When function is finished, each tip indexed by the array 'Tips' contains a
        'genetic ID, and these genetic ID's have been renumbered so that values range from
        'zero to number of unique IDs.
        Dim i, GeneticID As Integer
        Dim OldToNewIDs() As Integer
        Dim Visited() As Boolean
        Dim CurrentID As Integer
        ReDim OldToNewIDs(NNodes - 1), Visited(NNodes - 1)

        ' All nodes, not only tips, are renumbered in index order, and their IDs must lie in 0 to
        ' NNodes - 1. For example, IDs 3, 0, 3, 5 become 0, 1, 0, 2 and the function returns 3.
        For i = 0 To NNodes - 1
            GeneticID = GeneticIDs(i)
            If Visited(GeneticID) = False Then
                Visited(GeneticID) = True
                CurrentID += 1
                OldToNewIDs(GeneticID) = CurrentID - 1
            End If
            GeneticIDs(i) = OldToNewIDs(GeneticID)
        Next
        RenumberTreeTips = CurrentID
    End Function

    Function NewCoalescentTree(ByVal EvoHist As EvoHist) As Boolean
        'Creates a tree describing the evolution of the sampled genes.
        'ALGORITHM
        'Main loop runs until tree is built.
        'First calculates the total probability that an event occurs in the current time period.
        'If no event occurs before the current time period ends, the tree moves to the next
        'time period, where populations may be combined by fragmentation events.
        'Each tree node corresponds to the MRCA of a set of sampled alleles.
        'PrCoalInto(i) holds the population size of cp i relative to the size of the first population.
        'NOTE! Assumes that haploids follow the same evoltionaryhistory as ohter organisims, for now.
        Dim i As Integer
        Dim cp As CCoalescentPop, Gen As Double, Category As Double
        Dim PrCoalInto() As Double
        Dim fe As Integer, Mns, FragEvent As Object
        Dim cp1, cp2 As Double, ColPops As Collection
        Dim r, te, Pr0, TotalCoalProb, TotalMigrationProb As Double
        Dim Nc, NHaploids, NSGenes, NodeIndex, NodeCounter, NTimePeriods, js As Integer
        Dim NSampleGenes() As Integer
        Dim NPopsPerPeriod() As Integer, PopsInPeriod(,) As Integer
        Dim NNodes, TimePeriodIndex, c1, c2, Nt2, MigratingNode As Integer
        Dim MigrationRate As Double
        Dim TempNodes, MigrationMatrixes As Collection
        Dim TimePeriods() As Integer 'Contains TimePeriod data at the time that the function is called.
        NPopsPerPeriod = EvoHist.NPopsPerPeriod
        PopsInPeriod = EvoHist.PopsInPeriod
        ColPops = New Collection
        NTimePeriods = EvoHist.NTimePeriods
        TimePeriods = EvoHist.TimePeriods
        TempNodes = EvoHist.colNe
        MigrationMatrixes = EvoHist.MigrationMatrixes
        NSGenes = EvoHist.NSamples
        Nc = CInt(TempNodes.Item(1))
        NodeIndex = 0
        js = NSGenes
        ReDim NSampleGenes(js - 1)
        For i = 0 To NSGenes - 1
            cp = New CCoalescentPop
            cp.Ne = CInt(EvoHist.colNe.Item("Pop" & CStr(i)))
            For NodeCounter = 0 To EvoHist.NSampleGenes(i) - 1
                cp.Nodes.Add(NodeIndex)
                NodeIndex += 1
            Next

            ColPops.Add(cp, "Pop" & CStr(i))
            NSampleGenes(i) = EvoHist.NSampleGenes(i)
            NHaploids += NSampleGenes(i)
        Next
        NNodes = NHaploids * 2 - 1
        ' Prepare sets the field NNodes to the same 2n - 1 as this local and fills Ancestors with
        ' -1. It raises if the tree was already prepared, so each Tree instance holds one
        ' genealogy.
        Prepare(EvoHist)
        ReDim PrCoalInto(NSGenes - 1)
        fe = 0
        For Each cp In ColPops
            ' Sizes are relative to Nc, the first entry of colNe. A population of 500 against Nc =
            ' 1000 gets 0.5, so it coalesces twice as fast.
            PrCoalInto(fe) = cp.Ne / Nc
            fe += 1
        Next
        Mns = MigrationMatrixes.Item(1)
        ' Tips take indices 0 to NHaploids - 1 in sample order, so internal nodes are numbered
        ' from NHaploids upward.
        NodeCounter = NHaploids - 1
        Do
            'Calculate Pr0
            Pr0 = 0
            ' Pr0 is the total event rate in coalescent units. Each population with n lineages
            ' adds n(n - 1)/2 divided by its relative size. For example, n = 4 with relative size
            ' 0.5 adds 6 / 0.5 = 12.
            For i = 0 To js - 1
                If NSampleGenes(i) > 1 Then
                    Pr0 = Pr0 + NSampleGenes(i) * (NSampleGenes(i) - 1) / (2 * PrCoalInto(i))
                End If
            Next

            'Here is where you add the probability of migration during a generation

            If js > 1 And IsArray(Mns) = True Then
                For c1 = 0 To js - 1
                    For c2 = 0 To js - 1
                        If c1 <> c2 Then
                            MigrationRate = CDbl(Mns(c2, c1))
                            ' Each lineage in c1 adds relative size × MigrationRate × Nc × 2,
                            ' which is the 4 × 0.5 factor.
                            Pr0 = Pr0 + NSampleGenes(c1) * PrCoalInto(c1) _
                            * MigrationRate * Nc * 4 * 0.5
                        End If
                    Next
                Next
            End If


            'Does the total probability that an event occurs in the current time period
            'exceed the probability that the only event that occurs is fragmentation?
            If Pr0 > 0 Then
getrandomnumbera:
                r = RandomDouble()
                ' r = 0 would give a waiting time of zero, which would put this event at the same
                ' generation as the previous one.
                If r = 0 Then GoTo getrandomnumbera
                ' The waiting time to the next event is exponential with rate Pr0. The exponential
                ' has no memory, so a draw that runs past the period boundary can be discarded and
                ' redrawn from the boundary with the new period's rates.
                te = -1 * Math.Log(1 - r) / Pr0
            Else
                'If only event is fragmentation, jump to next time period.
                GoTo MuliplyMutationProbByTime
            End If
            ' One unit of coalescent time is 2 × Nc generations, so te is converted to generations
            ' here. For example, te = 0.1 with Nc = 1000 advances Gen by 200 generations.
            Gen += te * 2 * Nc
            'Does the migration/coalescence event, that occurs prior to the next fragmentation event, 
            'occur after the current time period ends?
            If CurrentTimePeriod(TimePeriods, Gen) > TimePeriodIndex Then
                'If so, jump to next time period.
MuliplyMutationProbByTime:
                'The migration matrixes in the collection 'EvoHist.MigrationMatrixes' run from
                'time zero to recent, one matrix for each time period.
                TimePeriodIndex += 1
                ' Gen restarts exactly at the start of the new period. TimePeriods must hold
                ' ascending start generations. The migration matrix for period p is item p + 1 of
                ' MigrationMatrixes.
                Gen = TimePeriods(TimePeriodIndex)
                For Each FragEvent In EvoHist.FragmentationEvents
                    If FragEvent.TimePeriod = TimePeriodIndex Then
                        ' CombinePops removes the merged populations and appends the new one at
                        ' the end, so population positions shift. NSampleGenes, PrCoalInto and
                        ' this period's matrix all follow the new Collection order.
                        CombinePops(ColPops, FragEvent, TempNodes)
                        ReDim NSampleGenes(ColPops.Count - 1)
                        fe = 0
                        For Each cp In ColPops
                            NSampleGenes(fe) = cp.Nodes.Count
                            fe += 1
                        Next
                    End If
                Next
                js = ColPops.Count
                ReDim PrCoalInto(js - 1)
                fe = 0
                For Each cp In ColPops
                    PrCoalInto(fe) = cp.Ne / Nc
                    fe += 1
                Next
                Mns = MigrationMatrixes.Item(TimePeriodIndex + 1)
            Else
                'If not, then migration/coalescence must occur during the current time period
                'Randomly select which migration/coalescence events happens in the time period.
                '-------------------------------------
                'Selection protocol assumeds that the sum of all the probabilities that event i
                'occurs, P(Ei) = 1. By evaluating the condition statement, it tests
                'whether some selection sum P(Ei) for some i has exceeded the random number calculated above.
                '-------------------------------------
                r = RandomDouble()
                Category = 0
                ' One uniform r selects the event by walking the cumulative shares: coalescence in
                ' each population first, then every ordered migration pair. Each share is its rate
                ' divided by Pr0, so together the shares should reach 1.
                For i = 0 To js - 1
                    If NSampleGenes(i) > 1 Then
                        cp1 = NSampleGenes(i) * (NSampleGenes(i) - 1) / 2
                        cp1 = cp1 / PrCoalInto(i)
                        cp1 = cp1 / Pr0
                        Category = Category + cp1
                        If Category > 1.0000000001 Then
                            Err.Raise(9999)
                        End If
                        If Category > r Then
                            NodeCounter += 1
                            ' ColPops is a 1-based Collection, hence i + 1. NodeCounter is raised
                            ' before use, so the first internal node gets index NHaploids. The
                            ' last internal node, NNodes - 1, is the root, and creating it ends
                            ' the loop.
                            Me.CoalesceTwoNodes(ColPops(i + 1).Nodes, Gen, NodeCounter)
                            ' Two lineages are replaced by their parent, so this population loses
                            ' one. NSampleGenes must stay equal to each cp.Nodes.Count.
                            NSampleGenes(i) = NSampleGenes(i) - 1
                            GoTo proceed
                        End If
                    End If
                Next

                'Calculate the total probability of all events.
                TotalCoalProb = 0
                For i = 0 To js - 1
                    If NSampleGenes(i) > 1 Then
                        cp1 = NSampleGenes(i) * (NSampleGenes(i) - 1) / 2
                        cp1 = cp1 / PrCoalInto(i)
                        cp1 = cp1 / Pr0
                        TotalCoalProb = TotalCoalProb + cp1
                    End If
                Next

                If IsArray(Mns) = True Then
                    For c1 = 0 To js - 1
                        For c2 = 0 To js - 1
                            If c1 <> c2 Then
                                MigrationRate = CDbl(Mns(c2, c1))
                                cp2 = MigrationRate * NSampleGenes(c1) * PrCoalInto(c1) * Nc * 4 * 0.5 / Pr0
                                TotalMigrationProb = TotalMigrationProb + cp2
                                TotalCoalProb = TotalCoalProb + cp2
                            End If
                        Next
                    Next
                End If

                'Check that probabilities sum to 1.
                If System.Math.Abs(TotalCoalProb - 1) > 0.000001 Then
                    Err.Raise(9999)
                End If

                'IsArray tests to make sure Mns is dimensioned, before the migration rates are retrieved from it.
                If Not IsArray(Mns) Then Err.Raise(9999, , "No event selected.")
                If js > 1 And IsArray(Mns) = True Then
                    For c1 = 0 To js - 1
                        For c2 = 0 To js - 1
                            If c1 <> c2 Then

                                MigrationRate = CDbl(Mns(c2, c1))
                                'Check to see if migration is occurring from popuation c2
                                'population c1 in period during time period.
                                cp2 = MigrationRate * NSampleGenes(c1) * PrCoalInto(c1) * Nc * 4 * 0.5 / Pr0
                                Category = Category + cp2

                                If Category > 1.00000001 Then Err.Raise(9999)

                                If Category > r Then
                                    ' This picks a uniform 1-based position among the n lineages
                                    ' of c1. For example, n = 3 and a draw of 0.7 give Int(2.1) +
                                    ' 1 = 3.
                                    Nt2 = CInt(Int(RandomDouble() * NSampleGenes(c1)) + 1)
                                    MigratingNode = CInt(ColPops(c1 + 1).Nodes(Nt2))
                                    ' Looking backward in time, the lineage leaves c1 and joins
                                    ' c2. Both counts change by one, and the total number of
                                    ' lineages stays the same.
                                    ColPops(c1 + 1).Nodes.Remove(Nt2)
                                    ColPops(c2 + 1).Nodes.Add(MigratingNode)
                                    NSampleGenes(c1) = NSampleGenes(c1) - 1
                                    NSampleGenes(c2) = NSampleGenes(c2) + 1
                                    GoTo proceed
                                End If
                            End If
                        Next
                    Next
                End If

                Err.Raise(9999, , "No event was selected.")
            End If

proceed:
        Loop Until NodeCounter = NNodes - 1
    End Function

    Private Function CurrentTimePeriod(ByRef TimePeriods() As Integer, ByVal Gen As Double) As Integer
        Dim i, n As Integer
        n = TimePeriods.Length
        ' This returns the last period whose start is at or below Gen, which requires ascending
        ' starts. With starts 0, 100, 500 and Gen = 250, it returns 1. A Gen below the first start
        ' raises.
        For i = n - 1 To 0 Step -1
            If Gen >= TimePeriods(i) Then
                CurrentTimePeriod = i
                Exit Function
            End If
        Next
        Err.Raise(9999, , "Can't decide which timeperiod generation " & CStr(Gen) & " is in.")
    End Function

    Sub CoalesceTwoNodes(ByRef AvailableNodes As Collection, ByVal Gen As Double, ByVal NodeCounter As Integer)
        Dim Counter, Nodes, i, Z, Node1, Node2, r As Integer
        Nodes = AvailableNodes.Count
        If Nodes = 1 Then Err.Raise("9999", , "Program is trying to coalesce two nodes, but only one if available.")

        'Select two random nodes, without replacement ([Z] is selected after [Node1] is removed).
        r = CInt(RandomInteger(1, Nodes))
        Node1 = CInt(AvailableNodes.Item(r))
        AvailableNodes.Remove(r)
        Nodes = Nodes - 1
        Z = CInt(RandomInteger(1, Nodes))
        Node2 = CInt(AvailableNodes.Item(Z))
        AvailableNodes.Remove(Z)
        Nodes = Nodes - 1

        'Set time at which nodes coalesced.
        Times(NodeCounter) = Gen

        ' -1, set by Prepare, marks a lineage that has no parent yet. This check stops a node from
        ' being joined to two parents.
        If Ancestors(Node1) <> -1 Then Err.Raise(9999)
        If Ancestors(node2) <> -1 Then Err.Raise(9999)
        Ancestors(Node1) = NodeCounter
        Ancestors(node2) = NodeCounter

        ' The parent goes back into the same population as a new lineage, keyed by its index. Two
        ' entries leave and one returns.
        AvailableNodes.Add(NodeCounter, CStr(NodeCounter))

        If Node1 = node2 Then Err.Raise(9999)
        If NodeCounter = -1 Then Err.Raise(9999)
    End Sub

Public Sub CombinePops(ByRef colPops As Collection, ByVal FragEvent As Object, ByVal colNe As Collection)
    'Combine two populations of the collection of Coalescent Populations, colPops, based
    'on the specification of the fragmentation event. The assumption is that the first 
    'population indicated as a source of genes defined by the Fragmentation event is 
    'always the population that is carried over into the subsequent time period.
    Dim strFrag As String
    Dim RightNT As Integer
    Dim colTempNode As New Collection
    Dim CPsource As CCoalescentPop
    'Number of pop's in the time period when the fragmentation event occurs (the current period).
    Dim Pop As Integer = colPops.Count()
    CPsource = New CCoalescentPop
    CPsource.ID = CType(FragEvent.Source, String)
    ' The merged population takes the Source name and reads its Ne from colNe. Moved lineages keep
    ' their node indices.
    CPsource.Ne = CType(colNe.Item(FragEvent.Source), Integer)
    'Loop entries of FragEvent.Fragments transferring the tips of the tree into CPsource
    For Each strFrag In FragEvent.Fragments
        For RightNT = 1 To CType(colPops.Item(strFrag).Nodes.count, Integer)
            CPsource.Nodes.Add(colPops.Item(strFrag).NOdes(RightNT), , , )
        Next
        colPops.Remove(strFrag)
    Next
    ' Collection keys are unique, so Add raises if a population keyed by the Source ID is still
    ' present. Source must therefore be one of the Fragments or absent from colPops.
    colPops.Add(CPsource, CPsource.ID)
End Sub

End Class
