Public Module Phylogeny

    ''' <summary>
    ''' Newick string of the neighbour-joining tree of D, with samples labelled by index.
    ''' </summary>
    Public Function NJTreeNexusString(ByVal D(,) As Double) As String
        Dim IDs(D.GetUpperBound(0)) As String
        For i As Integer = 0 To IDs.Length - 1
            IDs(i) = CStr(i)
        Next
        Dim Tree As New UnrootedTree
        Tree.UseDataFromArrays(IDs, D)
        Tree.MakeTreeNJ()
        Return Tree.NexusToString
    End Function

End Module
