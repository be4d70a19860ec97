Public Module MathFunctions
    'z nazwy modułu usunąłem Statistics. - bo to ma być Module matematyczny a nie statystyczny
    '' ================================================
    ''                  PRIVATE VARIABLES
    '' ================================================
    Dim GammaLnCoef() As Double = New Double(5) {76.18009172947146, -86.50532032941678, 24.01409824083091, -1.231739572450155, 0.001208650973866179, -0.000005395239384953}
    '' ================================================
    ''                  PUBLIC METHODS
    '' ================================================
    Public Function PositiveNumber(ByVal x As Double) As Boolean
        ' Zero and NaN both return False.
        If x > 0 Then
            PositiveNumber = True
        End If
    End Function
    Public Function IntegerIsOdd(ByVal x As Integer) As Boolean
        ' Int floors, so negatives also work: -3 / 2 = -1.5 and Int(-1.5) = -2, so -3 is odd. A
        ' failed test returns the default False.
        If Not (x / 2 = Int(x / 2)) Then
            IntegerIsOdd = True
        End If
    End Function
    Public Function IntegerIsEven(ByVal x As Integer) As Boolean
        If x / 2 = Int(x / 2) Then
            IntegerIsEven = True
        End If
    End Function

    'Computes the natural logarithm of Gamma function.
    'INPUTS:
    'x    The value at which the gamma function is evaluated. (Must be greater than 0.)
    'OUTPUTS:
    'GammaLn    The natural logarithm of the gamma function(x)
    Public Function GammaLn(ByVal x As Double) As Double
        Dim temp As Double
        Dim series As Double
        Dim xx As Double
        Dim j As Integer
        '===============================================
        '===============================================
        xx = x
        ' x must be above 0 for the logarithms below. The shifted term x + 5.5 and the six
        ' coefficient terms give ln Gamma(x), and x = 1 gives about 0 because Gamma(1) = 1.
        temp = x + 5.5
        temp = temp - (xx + 0.5) * Math.Log(temp)
        series = 1.000000000190015
        For j = 0 To 5
            xx = xx + 1
            series = series + GammaLnCoef(j) / xx
        Next j
        GammaLn = -temp + Math.Log(2.5066282746310007 * series / x)
    End Function
End Module
