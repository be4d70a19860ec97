Public Module Linear_Algebra
    Public Function MatrixDeterminant(ByVal a(,) As Double, ByRef index() As Integer) As Double
        'jak widzisz tutaj w LUDecomposition_ludcmp też podawana jest macierz a oraz index. Potem ta fukncja je modyfikuje - tak jakby chyba przekazywane były przez ref 
        Dim d As Double
        Dim n As Integer
        Dim i As Integer
        '=============================================================
        n = UBound(a, 1) + 1

        ' The determinant is the swap sign d times the product of U's diagonal. Both a and index
        ' are changed for the caller, so they can be passed on to LUBKSB.
        Call LUDecomposition_ludcmp(a, index, d)
        For i = 0 To n - 1
            d = d * a(i, i)
        Next i
        MatrixDeterminant = d
    End Function

    ''' <summary>
    ''' Overwrites a with L below the diagonal, whose unit diagonal is implied, and U on and above
    ''' it, with rows permuted. Arrays are references, so the caller's a changes even though it is
    ''' passed ByVal. index gets the pivot row of each column, and d gets +1 or -1 by the parity of
    ''' row swaps.
    ''' </summary>
    Public Sub LUDecomposition_ludcmp(ByVal a(,) As Double, ByRef index() As Integer, ByRef d As Double)
        Dim e As Double
        Dim n As Integer
        Dim imax As Integer
        Dim TINY As Double
        Dim vv() As Double        ' vv stores the implicit scaling of each row.
        Dim dum As Double
        Dim sum As Double
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        '===========================================================
        'sprawdzamy czy macierz jest kwadratowa
        If UBound(a, 1) <> UBound(a, 2) Then Err.Raise(9999)
        n = UBound(a, 1) + 1
        TINY = 0.00000000000000000001
        ReDim vv(n - 1)
        ReDim index(n - 1)
        d = 1
        ' ***** Loop over rows to get the implicit scaling information. *****
        For i = 0 To n - 1
            dum = 0
            For j = 0 To n - 1
                If Math.Abs(a(i, j)) > dum Then dum = Math.Abs(a(i, j))
            Next j
            ' An all-zero row shows a message and returns before any factoring, leaving a
            ' unchanged and d at 1.
            If dum = 0 Then 'if kilka liniii zamienilem na jedna do sprawdznia
                MsgBox("Singular matrix")
                Exit Sub
            End If
            ' Rows are scaled by their largest magnitude, so a pivot is judged relative to its own
            ' row rather than by absolute size.
            vv(i) = 1 / dum
        Next i
        ' ***** This is the loop over columns of Crout's method. *****
        For j = 0 To n - 1
            For i = 0 To j - 1
                sum = a(i, j)
                For k = 0 To i - 1
                    sum = sum - a(i, k) * a(k, j)
                Next k
                a(i, j) = sum
            Next i
            ' ***** Pivot search. ***** 
            dum = 0
            For i = j To n - 1
                sum = a(i, j)
                For k = 0 To j - 1
                    sum = sum - a(i, k) * a(k, j)
                Next k
                a(i, j) = sum
                ' ****** Is figure of merit better than the best so far? *****
                e = vv(i) * Math.Abs(sum)
                ' With >=, ties go to the later row.
                If e >= dum Then
                    imax = i
                    dum = e
                End If

            Next i
            ' ****** Do we need to interchange rows? *****
            If j <> imax Then
                For k = 0 To n - 1
                    e = a(imax, k)
                    a(imax, k) = a(j, k)
                    a(j, k) = e
                Next k
                ' Each row swap flips the determinant's sign.
                d = -d
                vv(imax) = vv(j)
            End If
            index(j) = imax
            ' ***** If the whole row is zero, the matrix is singular. ***** 
            If a(j, j) = 0 Then
                ' A zero pivot becomes TINY so the division below cannot fail, and a determinant
                ' built from it comes out tiny rather than 0.
                a(j, j) = TINY
            End If
            ' ***** Now divide by the pivot element. *****
            If j <> n Then
                e = 1 / a(j, j)
                For i = j + 1 To n - 1
                    a(i, j) = a(i, j) * e
                Next i
            End If
        Next j
        ' ***** End j-loop ***** 
    End Sub
    ''' <summary>
    ''' Solves A x = b from a and index produced by LUDecomposition_ludcmp on the same matrix. b is
    ''' overwritten with x.
    ''' </summary>
    Public Sub LUBKSB(ByRef a(,) As Double, ByVal index() As Integer, ByRef b() As Double)
        Dim i As Integer
        Dim ii As Integer
        Dim ll As Integer
        Dim j As Integer
        Dim n As Integer
        Dim sum As Double

        n = UBound(a, 1) + 1
        ii = -1

        ' ***** Forward substitution *****
        For i = 0 To n - 1
            ll = index(i)
            sum = b(ll)
            ' index replays the row swaps on b as it goes.
            b(ll) = b(i)
            If ii <> -1 Then
                For j = ii To i - 1
                    sum = sum - a(i, j) * b(j)
                Next j
            Else
                ' ii marks the first nonzero entry of b, so leading zeros skip the inner loop.
                If sum <> 0 Then
                    ii = i
                End If
            End If
            b(i) = sum
        Next i
        ' ***** Backsubstitution *****
        For i = n - 1 To 0 Step -1
            sum = b(i)
            For j = i + 1 To n - 1
                sum = sum - a(i, j) * b(j)
            Next j
            ' Only U's diagonal divides here, because L's diagonal is an implied 1.
            b(i) = sum / a(i, i)
        Next i
        ' ***** End backsubstitution *****
    End Sub

    Public Sub Matrix__InverseAndDeterminateInverse(ByVal a(,) As Double, ByRef Inverse(,) As Double, ByRef DeterminateInverse(,) As Double)


    End Sub
    ''' <summary>
    ''' Full-pivot Gauss-Jordan on a copy, so a is not changed. If the matrix is singular, a message
    ''' is shown and Nothing is returned.
    ''' </summary>
    Public Function MatrixInverse_GaussJordan(ByVal a(,) As Double) As Double(,)
        Dim tmpColumn As Integer
        Dim tmpRow As Integer
        Dim n As Integer
        Dim row As Integer
        Dim column As Integer
        Dim index_column() As Integer
        Dim index_row() As Integer
        Dim ipivot() As Integer
        Dim MatrixB(,) As Double
        Dim tmpPivot As Double
        Dim pivot As Double
        Dim etap As Integer
        Dim c As Integer
        '=======================================================
        '=======================================================
        n = a.GetUpperBound(0) + 1
        ReDim index_column(n - 1)
        ReDim index_row(n - 1)
        ReDim ipivot(n - 1)

        ReDim MatrixB(n - 1, n - 1)
        ' Copy a: MatrixB <- a
        For row = 0 To n - 1
            For column = 0 To n - 1
                MatrixB(row, column) = a(row, column)

            Next column
        Next row
        For column = 0 To n - 1
            ipivot(column) = 0

        Next column
        For etap = 0 To n - 1
            tmpPivot = 0.0
            For row = 0 To n - 1
                ' Buduje ipivot :
                If ipivot(row) <> 1 Then
                    For column = 0 To n - 1

                        ' ipivot counts how often each column has served as pivot. A column chosen
                        ' a second time means the matrix is singular.
                        If ipivot(column) = 0 Then
                            If Math.Abs(MatrixB(row, column)) >= tmpPivot Then
                                tmpPivot = Math.Abs(MatrixB(row, column))
                                tmpRow = row
                                tmpColumn = column
                            End If
                        ElseIf ipivot(column) > 1 Then
                            MsgBox("Error:  matrix is singular")
                            Return Nothing
                        End If
                    Next column
                End If
            Next row
            ipivot(tmpColumn) = ipivot(tmpColumn) + 1
            ' The swap puts the pivot on the diagonal. index_row and index_column record it so the
            ' columns can be swapped back at the end.
            If (tmpRow <> tmpColumn) Then
                For c = 0 To n - 1
                    pivot = MatrixB(tmpRow, c)
                    MatrixB(tmpRow, c) = MatrixB(tmpColumn, c)
                    MatrixB(tmpColumn, c) = pivot
                Next c
            End If
            index_row(etap) = tmpRow
            index_column(etap) = tmpColumn
            ''  division by 0 - singular matrix
            If MatrixB(tmpColumn, tmpColumn) = 0.0 Then
                MsgBox("error: matrix is singular")
                Return Nothing
            End If
            pivot = 1.0 / MatrixB(tmpColumn, tmpColumn)
            ' Setting the pivot to 1 before scaling leaves 1/pivot in its place. That is how the
            ' inverse is built inside MatrixB without a separate identity matrix.
            MatrixB(tmpColumn, tmpColumn) = 1.0
            For c = 0 To n - 1
                MatrixB(tmpColumn, c) = MatrixB(tmpColumn, c) * pivot
            Next c
            For row = 0 To n - 1
                If row <> tmpColumn Then
                    pivot = MatrixB(row, tmpColumn)
                    ' Zeroed before the subtraction, so this cell ends up holding the inverse's
                    ' entry for this pivot column.
                    MatrixB(row, tmpColumn) = 0.0

                    For c = 0 To n - 1
                        MatrixB(row, c) = MatrixB(row, c) - MatrixB(tmpColumn, c) * pivot

                    Next c
                End If
            Next row


        Next etap
        ' Swap columns:
        For c = n - 1 To 0 Step -1

            ' Column swaps are undone in reverse order of the pivot steps.
            If (index_row(c) <> index_column(c)) Then
                For column = 0 To n - 1
                    pivot = MatrixB(column, index_row(c))
                    MatrixB(column, index_row(c)) = MatrixB(column, index_column(c))
                    MatrixB(column, index_column(c)) = pivot

                Next column
            End If

        Next c

        Return MatrixB
        '========================================================
    End Function
    ''' <summary>
    ''' Reduces the augmented matrix [A | I], 2n wide, until its left half is I. The right half is
    ''' then the inverse, and MatrixA is only read.
    ''' </summary>
    Public Function MatrixInverse_GaussElimination(ByVal MatrixA(,) As Double) As Double(,)
        Dim pivot As Integer
        Dim MatrixB(,) As Double
        Dim col1 As Integer
        Dim col2 As Integer
        Dim Row As Integer
        Dim column As Integer
        Dim c As Double
        Dim pom As Double
        Dim etap As Integer
        Dim n As Integer
        Dim MatrixC(,) As Object

        '=================================================================
        '                   FORWARD CYCLE
        '      Find pivot in column  i  starting in row  i :
        '=================================================================
        n = MatrixA.GetUpperBound(0) + 1 '' wymiar metody
        ReDim MatrixB(n - 1, n - 1)
        ' MatrixC is Object, so its arithmetic is late-bound. Cells never assigned stay Nothing,
        ' which counts as 0 in the sums and comparisons below.
        ReDim MatrixC(n - 1, 2 * n - 1)
        For col1 = 0 To n - 1
            For col2 = 0 To n - 1
                MatrixC(col2, col1) = MatrixA(col2, col1)
            Next col2
        Next col1
        For col1 = 0 To n - 1
            MatrixC(col1, col1 + n) = 1
        Next col1
        For etap = 0 To n - 1
            ' Only a zero diagonal entry triggers a row swap. Otherwise that entry is used as the
            ' pivot.
            If MatrixC(etap, etap) = 0 Then      '' Find nonzero pivot :
                ' Czy są zera na przekątnej głównej
                For col1 = etap + 1 To n - 1
                    If MatrixC(col1, etap) <> 0 Then
                        pivot = col1
                        Exit For
                    End If
                Next col1
                ''Swap rows etap and pivot:
                For col2 = etap To 2 * n - 1
                    c = MatrixC(etap, col2)
                    MatrixC(etap, col2) = MatrixC(pivot, col2)
                    MatrixC(pivot, col2) = c
                Next col2
            End If
            ''Mamy macierz ze zdefiniowanym elementem przekątnej
            '' teraz dzielimy przez nią pozostałe elementy z kolumny etap
            pom = MatrixC(etap, etap)
            For col1 = etap To 2 * n - 1
                MatrixC(etap, col1) = MatrixC(etap, col1) / pom
            Next col1
            ' substract proper multiple of the pivot
            '    from each row below it to get zero in
            '    the pivot column
            For col1 = 0 To n - 1
                ' Skips the pivot row itself, and ends the loop when that row is the last one.
                If col1 = etap And col1 = n - 1 Then Exit For
                If col1 = etap And col1 < n Then col1 = col1 + 1
                ' Rows above and below the pivot are both cleared, so the left half becomes the
                ' identity without back substitution.
                If MatrixC(col1, etap) <> 0 Then
                    ' The pivot row was just divided by pom, so MatrixC(etap, etap) is 1 here and
                    ' c equals the entry being cleared.
                    c = MatrixC(col1, etap) / MatrixC(etap, etap)
                    For col2 = etap To 2 * n - 1
                        MatrixC(col1, col2) = MatrixC(col1, col2) - MatrixC(etap, col2) * c
                    Next col2
                End If

            Next col1
        Next etap
        '=================================================================
        '                   BACKWARD CYCLE
        '=================================================================

        For col1 = 0 To n - 1
            For col2 = 0 To n - 1
                ' The right half of MatrixC is copied out as the inverse.
                MatrixB(col1, col2) = MatrixC(col1, n + col2)
            Next col2

        Next col1
        Return MatrixB

    End Function
    ''' <summary>
    ''' The number-of variables hold upper bounds, not counts, and the loops run to them
    ''' inclusively. For example, A 2x3 (bounds 1, 2) times B 3x4 (bounds 2, 3) gives a 2x4 result.
    ''' Error 9999 is raised when A's column count and B's row count differ.
    ''' </summary>
    Public Function MatrixProduct(ByVal A(,) As Double, ByVal B(,) As Double) As Double(,)

        Dim AproductB(,) As Double
        Dim AnumberOfRows, AnumberOfColumns As Integer
        Dim BnumberOfRows, BnumberOfColumns As Integer
        Dim AproductBnumberOfRows, AproductBnumberOfColumns As Integer
        Dim i, j, k As Integer

        '======================================================================================
        '   Check whether matrices with A [a*b] and B[c*d] dimensions can be multiply
        '   AxB = C given by:
        '   C[i, j]= sum over index k of (A[i,k] * B[k,j]
        '   where i = 1 . . . a, j = 1 . . . d, and k = 1 . . . b (k = 1 . . . c)
        '======================================================================================
        AnumberOfRows = A.GetUpperBound(0)
        AnumberOfColumns = A.GetUpperBound(1)
        BnumberOfRows = B.GetUpperBound(0)
        BnumberOfColumns = B.GetUpperBound(1)
        

        ' Resulting matrix:    AxB = C  of dimensions a x d
        ReDim AproductB(AnumberOfRows, BnumberOfColumns)
        If AnumberOfColumns <> BnumberOfRows Then Err.Raise(9999)
        ' Start for multiplication of this matrix
        For i = 0 To AnumberOfRows
            For j = 0 To BnumberOfColumns
                AproductB(i, j) = 0.0
                For k = 0 To AnumberOfColumns
                    AproductB(i, j) = AproductB(i, j) + A(i, k) * B(k, j)
                Next k
            Next j
        Next i
        Return AproductB
    End Function
    ''' <summary>
    ''' The same rule applies for a vector: A 2x3 times a length-3 B gives a length-2 result.
    ''' </summary>
    Public Function MatrixProduct(ByVal A(,) As Double, ByVal B() As Double) As Double()

        Dim AproductB() As Double
        Dim AnumberOfRows, AnumberOfColumns As Integer
        Dim AnumberOfRowsProductB As Integer
        Dim i, k As Integer

        '======================================================================================
        '   Check whether matrices with A [a*b] and B[c*d] dimensions can be multiply
        '   AxB = C given by:
        '   C[i, j]= sum over index k of (A[i,k] * B[k,j]
        '   where i = 1 . . . a, j = 1 . . . d, and k = 1 . . . b (k = 1 . . . c)
        '======================================================================================
        AnumberOfRows = A.GetUpperBound(0)
        AnumberOfColumns = A.GetUpperBound(1)
        AnumberOfRowsProductB = B.GetUpperBound(0)


        ' Resulting vector:    AxB = C  of dimension a
        ReDim AproductB(AnumberOfRows)
        If AnumberOfColumns <> AnumberOfRowsProductB Then Err.Raise(9999)
        ' Start for multiplication of this matrix
        For i = 0 To AnumberOfRows
            AproductB(i) = 0.0
            For k = 0 To AnumberOfColumns
                AproductB(i) = AproductB(i) + A(i, k) * B(k)
            Next k
        Next i
        Return AproductB
    End Function
    ''' <summary>
    ''' The result has swapped bounds, so A 2x3 gives a 3x2 matrix.
    ''' </summary>
    Public Function TransposeMatrix(ByVal A(,) As Double) As Double(,)
        Dim Atranspose(,) As Double
        Dim i, j As Integer
        Dim AnumberOfRowsA As Integer
        Dim AnumberOfColumnsA As Integer
        '======================================================================================
        ' Transposition of matrix A is given by:
        '         C[i, j]= A[j,i]
        'i dimensions of Matrix C are b * a (b Rows and a columns)
        '======================================================================================
        AnumberOfRowsA = A.GetUpperBound(0)
        AnumberOfColumnsA = A.GetUpperBound(1)
        ReDim Atranspose(AnumberOfColumnsA, AnumberOfRowsA)
        For i = 0 To AnumberOfRowsA
            For j = 0 To AnumberOfColumnsA
                Atranspose(j, i) = A(i, j)
            Next j
        Next i
        Return Atranspose
    End Function
    '================================================================================================
End Module
