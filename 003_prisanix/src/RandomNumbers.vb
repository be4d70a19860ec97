''' <summary>
''' Random draws through VB's Rnd, which the programs seed with Randomize when their main form
''' loads.
''' </summary>
Public Module RandomNumbers

    ''' <summary>
    ''' Uniform in [0, 1).
    ''' </summary>
    Public Function RandomDouble() As Double
        Return Rnd()
    End Function

    ''' <summary>
    ''' Uniform integer from lo to hi, both included.
    ''' </summary>
    Public Function RandomInteger(ByVal lo As Integer, ByVal hi As Integer) As Integer
        Return lo + CInt(Int((hi - lo + 1) * RandomDouble()))
    End Function

    ''' <summary>
    ''' 0 or 1 with equal chance, as a copy index.
    ''' </summary>
    Public Function Random01() As Integer
        Return RandomInteger(0, 1)
    End Function

    ''' <summary>
    ''' Shuffles the array in place (Fisher-Yates).
    ''' </summary>
    Public Sub RandomizeArray(ByRef A() As Integer)
        For i As Integer = A.Length - 1 To 1 Step -1
            SwapIntegers(A(i), A(RandomInteger(0, i)))
        Next
    End Sub

    ''' <summary>
    ''' n random positive numbers that sum to 1: the pieces of a unit stick broken at n - 1
    ''' uniform points.
    ''' </summary>
    Public Function BrokenStickNumbers(ByVal n As Integer) As Double()
        Dim Breaks(n) As Double
        For i As Integer = 1 To n - 1
            Breaks(i) = RandomDouble()
        Next
        Breaks(n) = 1
        Array.Sort(Breaks)
        Dim Pieces(n - 1) As Double
        For i As Integer = 0 To n - 1
            Pieces(i) = Breaks(i + 1) - Breaks(i)
        Next
        Return Pieces
    End Function

    ''' <summary>
    ''' True when a Poisson draw with this mean is zero, which has probability exp(-mean).
    ''' </summary>
    Public Function PoissonZero(ByVal mean As Double) As Boolean
        Return RandomDouble() < Math.Exp(-mean)
    End Function

    ''' <summary>
    ''' Poisson draw: the number of unit-rate exponential waits that fit into mean.
    ''' </summary>
    Public Function RandomNumberPoisson(ByVal mean As Double) As Integer
        Dim n As Integer
        Dim t As Double = ExponentialWait(1)
        Do While t < mean
            n += 1
            t += ExponentialWait(1)
        Loop
        Return n
    End Function

    ''' <summary>
    ''' Exponential waiting time with this rate; never 0.
    ''' </summary>
    Public Function ExponentialWait(ByVal rate As Double) As Double
        Dim r As Double
        Do
            r = RandomDouble()
        Loop While r = 0
        Return -Math.Log(r) / rate
    End Function

End Module
