Public Module Sorting

    ''' <summary>
    ''' Steps combination to the next k-subset of {0, ..., n} in increasing order, n being the
    ''' highest index. Start from all -1 to get {0, 1, ..., k - 1}; after the last subset
    ''' {n - k + 1, ..., n} element 0 is set back to -1.
    ''' </summary>
    Public Sub NextCombination(ByRef combination() As Integer, ByVal n As Integer, ByVal k As Integer)
        If combination(0) = -1 Then
            For i As Integer = 0 To k - 1
                combination(i) = i
            Next
            If k - 1 > n Then combination(0) = -1
            Return
        End If
        ' The rightmost element that can still move up.
        Dim j As Integer = k - 1
        Do While j >= 0 AndAlso combination(j) = n - (k - 1 - j)
            j -= 1
        Loop
        If j < 0 Then
            combination(0) = -1
            Return
        End If
        combination(j) += 1
        For i As Integer = j + 1 To k - 1
            combination(i) = combination(i - 1) + 1
        Next
    End Sub

End Module
