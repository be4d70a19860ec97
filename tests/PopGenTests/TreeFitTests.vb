''' <summary>
''' 005 TreeFit, File and Analysis menus: the calls each handler makes after the distance and
''' algorithm dialogs.
''' </summary>
Public Class TreeFitTests

    ''' <summary>
    ''' Distances of the unrooted tree A:1, B:2 | 3 | C:4 | 2 | D:5, E:6 (additive, so NJ finds it
    ''' exactly).
    ''' </summary>
    Private Shared ReadOnly AdditiveD(,) As Double = {{0, 3, 8, 11, 12}, {3, 0, 9, 12, 13}, {8, 9, 0, 11, 12},
                                                      {11, 12, 11, 0, 11}, {12, 13, 12, 11, 0}}
    ''' <summary>
    ''' Distances of the rooted tree ((A, B) at height 1, (C, (D, E) at 2) at 3) at 5, which UPGMA
    ''' finds exactly.
    ''' </summary>
    Private Shared ReadOnly UltrametricD(,) As Double = {{0, 2, 10, 10, 10}, {2, 0, 10, 10, 10}, {10, 10, 0, 6, 6},
                                                         {10, 10, 6, 0, 4}, {10, 10, 6, 4, 0}}
    Private Shared ReadOnly IDs() As String = {"A", "B", "C", "D", "E"}

    Private Shared Function TreeOf(ByVal D(,) As Double, ByVal Algorithm As String) As UnrootedTree
        Dim Tree As New UnrootedTree
        Tree.UseDataFromArrays(IDs, D)
        If Algorithm = "NJ" Then Assert.True(Tree.MakeTreeNJ(False)) Else Tree.MakeTreeUPGMA()
        Return Tree
    End Function

    <Theory>
    <InlineData(PopulationGenetics.GeneticDistanceID.ThetaWC, "Theta (Weir and Cockerham 1984)", "0.4685")>
    <InlineData(PopulationGenetics.GeneticDistanceID.Ds, "Ds (Nei 1978)", "1.1309")>
    <InlineData(PopulationGenetics.GeneticDistanceID.Da, "Da (Nei 1987)", "0.5732")>
    <InlineData(PopulationGenetics.GeneticDistanceID.Dc, "Dc (Cavalli-Sforza 1967)", "0.6802")>
    Public Sub CalculateGeneticDistances_GivesTheChosenMatrix(ByVal ID As PopulationGenetics.GeneticDistanceID,
                                                              ByVal Name As String, ByVal Expected As String)
        ' Dc by hand: 2 sqrt(2) / pi * (sqrt(1 - 0.3536) + sqrt(1 - 0.5)) / 2 = 0.6802.
        Dim Data As CGenotypesInSamples = ReadTwoPopFile()
        Assert.Equal(Name, PopulationGenetics.DistanceIDToString(ID))
        Assert.Equal("b1" & vbTab & Expected, Lines(Data.GeneticDistanceMatrixToString(Data.GeneticDistance(ID), False))(2))
    End Sub

    <Fact>
    Public Sub ViewBranchLengths_NJRecoversAnAdditiveTree()
        Dim Shown() As String = Lines(TreeOf(AdditiveD, "NJ").BranchesToString())
        For Each Terminal As String In {"A" & vbTab & "1.0000", "B" & vbTab & "2.0000", "C" & vbTab & "4.0000",
                                        "D" & vbTab & "5.0000", "E" & vbTab & "6.0000"}
            Assert.Contains(Terminal, Shown)
        Next
        Assert.Contains("3.0000  " & vbTab & "(A, B) <---> (C, D, E)", Shown)
        Assert.Contains("2.0000  " & vbTab & "(D, E) <---> (A, B, C)", Shown)
    End Sub

    <Fact>
    Public Sub ViewBranchLengths_UPGMARecoversAnUltrametricTree()
        Dim Shown() As String = Lines(TreeOf(UltrametricD, "UPGMA").BranchesToString())
        For Each Terminal As String In {"A" & vbTab & "1.0000", "B" & vbTab & "1.0000", "C" & vbTab & "3.0000",
                                        "D" & vbTab & "2.0000", "E" & vbTab & "2.0000"}
            Assert.Contains(Terminal, Shown)
        Next
        ' The root lies on the AB | CDE branch: 4 above (A, B) and 2 above (C, D, E).
        Assert.Contains("6.0000  " & vbTab & "(A, B) <---> (C, D, E)", Shown)
        Assert.Contains("1.0000  " & vbTab & "(D, E) <---> (A, B, C)", Shown)
    End Sub

    <Fact>
    Public Sub CalculateR2_FitsTheTreeDistances()
        Dim Tree As UnrootedTree = TreeOf(AdditiveD, "NJ")
        Assert.Equal(12.0, Tree.FittedDistances()(3, 1), 10)
        Assert.Equal(1.0, Tree.RSquared(), 10)
        Dim Shown() As String = Lines(Tree.ObsVsFittedDistances_ToString())
        Assert.Equal("B" & vbTab & "D" & vbTab & "12.0000" & vbTab & "12.0000", Shown(6))
        Assert.Equal("R Squared = 1.000", Shown.Last)

        ' A matrix off the tree: raising d(A, C) by 2 leaves part of it unexplained.
        Dim Noisy(,) As Double = CType(AdditiveD.Clone(), Double(,))
        Noisy(0, 2) = 10
        Noisy(2, 0) = 10
        Assert.InRange(TreeOf(Noisy, "NJ").RSquared(), 0.5, 0.999)
    End Sub

    <Fact>
    Public Sub MakeTreeviewFile_WritesNexusWithTranslateAndTitle()
        Dim Tree As UnrootedTree = TreeOf(AdditiveD, "NJ")
        Dim Path As String = System.IO.Path.GetTempFileName()
        ' A second write to the same name replaces the first, as Bias simulation's passes do.
        Tree.MakeTreeViewFile(Path, "Ds (Nei 1978)_NJ")
        Tree.MakeTreeViewFile(Path, "Ds (Nei 1978)_NJ")
        Dim Written() As String = Lines(File.ReadAllText(Path))
        Assert.Equal({"#NEXUS", "BEGIN TREES;", "[!]", vbTab & "TRANSLATE", vbTab & "0" & vbTab & "A,"}, Written.Take(5))
        Assert.Equal(vbTab & "4" & vbTab & "E", Written(8))
        Assert.Equal(vbTab & ";", Written(9))
        Assert.StartsWith("UTREE * Ds (Nei 1978)_NJ = (", Written(10))
        Assert.EndsWith(");", Written(10))
        Assert.Contains("0:1, 1:2", Written(10))
        Assert.Equal("ENDBLOCK;", Written(11))
        Assert.Equal(12, Written.Length)

        ' Path lengths read from the Newick string are the tree's fitted distances.
        Dim Paths(,) As Double = NewickPathLengths(Tree.NexusToString, IDs.Length)
        For i = 0 To IDs.Length - 1
            For j = 0 To i - 1
                Assert.Equal(Tree.FittedDistances()(i, j), Paths(i, j), 10)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Path lengths between the numbered leaves of a Newick string: each leaf's own branch plus
    ''' the branches of the groups that hold one leaf and not the other.
    ''' </summary>
    Private Shared Function NewickPathLengths(ByVal Newick As String, ByVal N As Integer) As Double(,)
        Dim Open As New Stack(Of Integer), GroupLengths As New List(Of Double)
        Dim Groups(N - 1)() As Integer, LeafLengths(N - 1) As Double, Paths(N - 1, N - 1) As Double
        For Each Token As Match In Regex.Matches(Newick, "\(|\)(?::([^,)]+))?|(\d+):([^,)]+)")
            If Token.Value = "(" Then
                Open.Push(GroupLengths.Count)
                GroupLengths.Add(0)
            ElseIf Token.Value.StartsWith(")") Then
                If Token.Groups(1).Success Then GroupLengths(Open.Peek()) = Double.Parse(Token.Groups(1).Value)
                Open.Pop()
            Else
                Groups(CInt(Token.Groups(2).Value)) = Open.ToArray()
                LeafLengths(CInt(Token.Groups(2).Value)) = Double.Parse(Token.Groups(3).Value)
            End If
        Next
        For i = 0 To N - 1
            For j = 0 To N - 1
                Dim Between = Groups(i).Except(Groups(j)).Concat(Groups(j).Except(Groups(i)))
                If i <> j Then Paths(i, j) = LeafLengths(i) + LeafLengths(j) + Between.Sum(Function(g) GroupLengths(g))
            Next
        Next
        Return Paths
    End Function

    <Fact>
    Public Sub CalculateGeneticDistances_DcOfEqualFrequenciesIsZero()
        ' 0.2 / 0.4 / 0.3 / 0.1 in both samples: the sum of sqrt(pi * pj) is 1 plus one rounding step.
        Dim Sample() As String = {"POP", "i1, 0101", "i2, 0202", "i3, 0202", "i4, 0303", "i5, 0304"}
        Dim Data As New CGenotypesInSamples
        Assert.True(Data.ReadGENEPOPFile(WriteTempFile({"Equal frequencies", "L1"}.Concat(Sample).Concat(Sample).ToArray())))
        Assert.Equal(0.0, Data.GeneticDistance(PopulationGenetics.GeneticDistanceID.Dc)(1, 0))
    End Sub

    <Fact>
    Public Sub EstimateBootstrapSupport_GivesTheTrueSplitFullSupport()
        Rnd(-1)
        Randomize(9)
        Dim Lines As New List(Of String) From {"Two clusters", "L1, L2, L3, L4"}
        Dim Copies()() As String = {New String() {"0101", "0101", "0101", "0101", "0102"},
                                    New String() {"0101", "0101", "0101", "0102", "0102"},
                                    New String() {"0303", "0303", "0303", "0303", "0304"},
                                    New String() {"0303", "0303", "0304", "0304", "0304"}}
        For pop = 0 To 3
            Lines.Add("POP " & If(pop < 2, "A", "B") & CStr(pop Mod 2 + 1))
            For ind = 0 To 4
                Lines.Add("i" & CStr(ind) & ", " & String.Join(" ", Enumerable.Repeat(Copies(pop)(ind), 4)))
            Next
        Next
        Dim Data As New CGenotypesInSamples
        Assert.True(Data.ReadGENEPOPFile(WriteTempFile(Lines.ToArray)))
        Dim Shown() As String = TestFiles.Lines(Data.BootstrapSupportToString(20, PopulationGenetics.GeneticDistanceID.Da, "NJ"))
        Dim Interior As String = Shown.Single(Function(Line) Line.Contains("<--->"))
        Assert.Contains(vbTab & "1.00" & vbTab & "(A1, A2) <---> (B1, B2)", Interior)
    End Sub

End Class
