''' <summary>
''' Small helpers for one- and two-dimensional arrays.
''' </summary>
Public Module ArrayProcedures

    Public Function Arrays_Sum(ByVal A() As Integer) As Integer
        Dim Sum As Integer
        For Each x As Integer In A
            Sum += x
        Next
        Return Sum
    End Function

    ''' <summary>
    ''' Index of the first line that begins with strStart, or -1 when none does.
    ''' </summary>
    Public Function Arrays_IndexOfStringBeginningWithString(ByVal strArray() As String, ByVal strStart As String) As Integer
        For i As Integer = 0 To strArray.Length - 1
            If strArray(i) IsNot Nothing AndAlso strArray(i).StartsWith(strStart) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' The first line that begins with strStart, or "" when none does.
    ''' </summary>
    Public Function Arrays_StringFromArrayBeginningWith(ByVal strArray() As String, ByVal strStart As String) As String
        Dim i As Integer = Arrays_IndexOfStringBeginningWithString(strArray, strStart)
        If i = -1 Then Return ""
        Return strArray(i)
    End Function

    ''' <summary>
    ''' Removes element index; the later elements move down one and the array is one shorter.
    ''' </summary>
    Public Sub RemoveStringFromArray(ByRef A() As String, ByVal index As Integer)
        RemoveFromArray(A, index)
    End Sub

    Public Sub RemoveDoubleFromArray(ByRef A() As Double, ByVal index As Integer)
        RemoveFromArray(A, index)
    End Sub

    Private Sub RemoveFromArray(Of T)(ByRef A() As T, ByVal index As Integer)
        For i As Integer = index To A.Length - 2
            A(i) = A(i + 1)
        Next
        ReDim Preserve A(A.Length - 2)
    End Sub

    Public Sub FillArray(ByRef A(,) As Integer, ByVal Value As Integer)
        For i As Integer = 0 To A.GetUpperBound(0)
            For j As Integer = 0 To A.GetUpperBound(1)
                A(i, j) = Value
            Next
        Next
    End Sub

    ''' <summary>
    ''' A square matrix as text: a header of labels, then one labelled row per label, values with
    ''' intDigits decimals, separated by tabs.
    ''' </summary>
    Public Function MatrixToString(ByVal Matrix(,) As Double, ByVal Labels() As String, ByVal intDigits As Integer) As String
        Dim strFormat As String = "0." & New String("0"c, intDigits)
        Dim LabelWidth As Integer
        For Each strLabel As String In Labels
            If strLabel.Length > LabelWidth Then LabelWidth = strLabel.Length
        Next
        Dim S As New System.Text.StringBuilder
        S.Append(Space(LabelWidth))
        For Each strLabel As String In Labels
            S.Append(vbTab & strLabel)
        Next
        S.AppendLine()
        For i As Integer = 0 To Labels.Length - 1
            S.Append(Labels(i).PadRight(LabelWidth))
            For j As Integer = 0 To Labels.Length - 1
                S.Append(vbTab & Format(Matrix(i, j), strFormat))
            Next
            S.AppendLine()
        Next
        Return S.ToString
    End Function

    Public Sub SwapIntegers(ByRef a As Integer, ByRef b As Integer)
        Dim t As Integer = a
        a = b
        b = t
    End Sub

    Public Sub SwapDoubles(ByRef a As Double, ByRef b As Double)
        Dim t As Double = a
        a = b
        b = t
    End Sub

End Module
