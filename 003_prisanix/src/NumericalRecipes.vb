Public Module NumericalRecipes

    Private Function AMOEBA(ByRef parameters() As Double) As Boolean
        'Numerical recipes - downhill simplex method
        'p(0:mpts - 1, 0 : ndim - 1), y(0 : mpts - 1), pb(0 : ndim - 1)
        'number of dimensions
        Dim ftol As Double
        Dim iter As Integer
        Dim mpts, ihi, i, inhi, ndim, ilo, j, nfunc As Integer
        Dim rtol As Double
        Dim alpha, beta, gamma, ypr, yprr As Double

        ' parameters holds the start point and receives the best vertex on either return. True
        ' means the relative spread fell below ftol; False means the pass count exceeded
        ' 100000.
        ndim = UBound(parameters) + 1
        'number of points
        mpts = ndim + 1
        alpha = 1.0
        beta = 0.5
        gamma = 2.0

        Dim p(0 To mpts - 1, 0 To ndim - 1) As Double
        Dim y(0 To mpts - 1) As Double
        ftol = 0.000000000001
        Dim pr(0 To ndim - 1) As Double
        Dim prr(0 To ndim - 1) As Double
        Dim pbar(0 To ndim - 1) As Double

        For i = 0 To ndim - 1
            p(0, i) = parameters(i)
        Next i
        For j = 1 To mpts - 1
            For i = 0 To ndim - 1
                Dim tmp As Double
                ' Each other vertex scales every start coordinate by a random factor from 0.8
                ' up to 1.2. A zero coordinate stays zero in all vertices.
                tmp = 0.8 + Rnd() * 0.4
                p(j, i) = p(0, i) * tmp
            Next i
        Next j
        For i = 0 To mpts - 1
            Dim tmparr(0 To ndim - 1) As Double
            For j = 0 To ndim - 1
                tmparr(j) = p(i, j)
            Next j
        Next i

        ' Overrides the value set above, so 1e-10 is the tolerance in force.
        ftol = 0.0000000001
        nfunc = 0
        iter = 100000

        Do
            ilo = 0
            'First we must determine which point is the highest (worst)
            'next-highest, and lowest(best), by looping over the points
            'in the simplex
            If y(0) > y(1) Then
                ihi = 0
                inhi = 1
            Else
                ihi = 1
                inhi = 0
            End If
            For i = 0 To mpts - 1
                If y(i) < y(ilo) Then ilo = i
                If y(i) > y(ihi) Then
                    inhi = ihi
                    ihi = i
                Else
                    If y(i) > y(inhi) Then
                        If i <> ihi Then inhi = i
                    End If
                End If
            Next i
            'Compute the fractional range from highest to
            'lowest and return if satisfactory
            rtol = 2.0 * Math.Abs(y(ihi) - y(ilo)) / _
                   (Math.Abs(y(ihi)) + Math.Abs(y(ilo) + 1.0E-10))
            If rtol < ftol Then 'if returns, put best point and value in slot 1
                For i = 0 To ndim - 1
                    parameters(i) = p(ilo, i)
                Next i
                AMOEBA = True
                Exit Function
            End If
            If nfunc > iter Then
                For i = 0 To ndim - 1
                    parameters(i) = p(ilo, i)
                Next i
                AMOEBA = False
                Exit Function
            End If
            nfunc = nfunc + 1 'Begin a new iteration.First extrapolate by a factor -1
            'through the face of the simplex across from the high
            'point, i.e.reflect the simplex from the high point
            For j = 0 To ndim - 1
                pbar(j) = 0.0
            Next j
            For i = 0 To mpts - 1
                If i <> ihi Then
                    For j = 0 To ndim - 1
                        pbar(j) = pbar(j) + p(i, j)
                    Next j
                End If
            Next i
            For j = 0 To ndim - 1
                pbar(j) = pbar(j) / ndim
                ' With alpha = 1 this is the reflection 2*pbar - p(ihi), where pbar is the
                ' centroid of all vertices except the high one.
                pr(j) = (1.0 + alpha) * pbar(j) - alpha * p(ihi, j)
            Next j
            If ypr <= y(ilo) Then
                ' Gives a result better than the best, point so try an
                ' additional extrapolation by a factor 2
                For j = 0 To ndim - 1
                    ' With gamma = 2 this is 2*pr - pbar, twice as far from the centroid as
                    ' the reflection.
                    prr(j) = gamma * pr(j) + (1.0 - gamma) * pbar(j)
                Next j
                If yprr < y(ilo) Then
                    'The extrapolation worked so keep this point
                    'replacing the highest point, and try again
                    For j = 0 To ndim - 1
                        p(ihi, j) = prr(j)
                    Next j
                    y(ihi) = yprr
                Else
                    'The extrapolation failed so ignore the last two points
                    'replacing the highest one, and try again
                    For j = 0 To ndim - 1
                        p(ihi, j) = pr(j)
                    Next j
                    y(ihi) = ypr
                End If
            Else ' The reflected point is worse than the next-highest point
                If ypr >= y(inhi) Then ' So try again in one dimension
                    If ypr < y(ihi) Then
                        'If the reflected point is better than the highest
                        'then put in the reflected point
                        For j = 0 To ndim - 1
                            p(ihi, j) = pr(j)
                        Next j
                        y(ihi) = ypr
                    End If
                    For j = 0 To ndim - 1
                        ' With beta = 0.5 this is the midpoint between the high vertex and the
                        ' centroid.
                        prr(j) = beta * p(ihi, j) + (1.0 - beta) * pbar(j)
                    Next j
                    If yprr < y(ihi) Then
                        ' So we keep it and try again
                        For j = 0 To ndim - 1
                            p(ihi, j) = prr(j)
                        Next j
                        y(ihi) = yprr
                    Else 'Can't seem to get rid of it, so we
                        'regress to the next to best point
                        For i = 0 To mpts - 1
                            ' Every vertex except the best moves halfway toward the best one.
                            If i <> ilo Then
                                For j = 0 To ndim - 1
                                    ' in all directions
                                    pr(j) = 0.5 * (p(i, j) + p(ilo, j))
                                    p(i, j) = pr(j)
                                Next j
                            End If
                        Next i
                    End If
                Else
                    For j = 0 To ndim - 1
                        p(ihi, j) = pr(j)
                    Next j
                    y(ihi) = ypr
                End If
            End If
        Loop
    End Function

    ''' <summary>
    ''' NUMERICAL RECIPES POLYNOMIAL INTERPOLATION WITH ERROR ESTIMATION ROUTINE
    ''' Given arrays xa() and ya() of length n, and given a value x, this routine returns a
    ''' value y and an error estimate dy. If P(x) is the polynomial of degree N - 1 such that
    ''' P(xa_i)=ya_i, i=1, ... ,n, then the returned value y=P(x).
    ''' </summary>
    ''' <param name="start">Offset of the first data point in xa and ya</param>
    ''' <param name="xa">Array of length N containing the abscissas as given, X values</param>
    ''' <param name="ya">Array of length N containing the ordinates as given, Y values</param>
    ''' <param name="N">Number of data points</param>
    ''' <param name="X">The quadrature point (line center)</param>
    ''' <param name="dY">Estimate of the accumulated error in the interpolation returned Y-value</param>
    ''' <returns>Y</returns>
    Public Function PolynomialInterpolation(ByVal start As Integer, ByVal xa() As Double, ByVal ya() As Double, ByVal n As Integer, ByVal x As Double, ByRef dy As Double) As Double

        ' NumericalRecipes polynomial interpolation with error estimation routine
        '----------------------------------------------------------------------
        ' Given data points xi, i=0, 1, ... N-1 and function ordinates fi=f(xi)
        ' compute the interpolating polynomial using the neville(?) algorithm
        ' ALSO
        ' Approximate function value at x using interpolated P(x) and calculate an error
        ' estimate of this  approximation to the range of error in P(x) as
        ' the difference between the last two approximations
        '----------------------------------------------------------------------
        '1. Find the ns, closest ot x, and c<-d<-ys
        '2. For m = 1 (1) n - 1
        '    For i = 1 (1) n - m
        '       ho<-x_i - x
        '       hp<x1_i + m - x
        '       w<-c_i - 1 - di
        '       den<-ho - hp
        '       if(den equls 0) fail
        '       den<-w / den
        '      d_i <- hp * den
        '       c_i <- ho * den
        '   Next i
        '   If (2 * ns < n - m) then
        '      dy<-c_ns + 1
        '   Else
        '      dy<-d_ns
        '      ns<-ns - 1
        '     end if 
        '    y<-y + dy
        '  next m
        'end
        '-------------------------------------------------------------------
        ' Also, it is a function alternative to simple point quadrature 
        '
        Dim D(0 To n), C(0 To n) As Double 'array
        Dim den, ho, hp, w As Double ' Iterative variables and results
        Dim ns, m, i As Integer ' Loop Integers
        Dim y As Double
        Dim dist, dift As Double

        'initialize
        ns = 1
        ' The n points are xa(start) to xa(start + n - 1). C and D are used at indices 1 to n,
        ' and index 0 is unused.
        dift = Math.Abs(x - xa(start + 1 - 1))
        'for i=1,2, ... ,n
        For i = 1 To n
            dist = Math.Abs(x - xa(start + i - 1))
            If dist < dift Then
                ' Strict < keeps the first of two equally close points.
                ns = i
                dift = dist
            End If
            C(i) = ya(start + i - 1)
            D(i) = ya(start + i - 1)
        Next i
        'x_ns<-x
        y = ya(ns + start - 1) 'y has the result
        ' From here on, C(ns + 1) is the entry just below the current path and D(ns) the one
        ' just above, which is what the branch after each column reads.
        ns = ns - 1

        For m = 1 To n - 1
            For i = 1 To n - m
                ho = xa(start + i - 1) - x 'C limits
                hp = xa(start + i + m - 1) - x 'D limits
                w = C(i + 1) - D(i)
                den = ho - hp
                ' den is xa_i - xa_(i+m), so two equal abscissas among the n points raise
                ' error 9999 instead of dividing by zero.
                If den = 0 Then Err.Raise(9999)
                den = w / den
                'PROPAGATORS
                D(i) = hp * den 'take what's in D and replace it with
                C(i) = ho * den 'the product with ... new D
                ' to present the next value
            Next i
            ' Keeps the path through the tableau centred on the closest point. It goes down
            ' through C while ns is in the upper half of the remaining column, otherwise up
            ' through D. dy ends as the last correction, which serves as the error estimate.
            ' With n = 1 no column is built and dy keeps the value the caller passed in.
            If (2 * ns < n - m) Then
                dy = C(ns + 1)
            Else
                dy = D(ns)
                ns = ns - 1
            End If
            y = y + dy
        Next m
        Return y
    End Function

    ''' <summary>
    ''' NUMERICAL RECIPES POLYNOMIAL INTERPOLATION WITH ERROR ESTIMATION ROUTINE
    ''' Given arrays xa() and ya() of length n, and given a value x, this routine returns a
    ''' value y and an error estimate dy. If P(x) is the polynomial of degree N - 1 such that
    ''' P(xa_i)=ya_i, i=1, ... ,n, then the returned value y=P(x).
    ''' **WHAT MAKES THIS FUNCTION DIFFERENT IS THAT IT IS THE SAME AS 
    ''' POLYNOMIALINTERPOLATION EXCEPT THAT IT SETS THE FIRST POINT OF 
    ''' ITS X VALUE ARRAY TO POSITION "0" WHILE THE ORIGINAL ASSUMES
    ''' THAT ARRAYS IN VISUAL BASIC HAVE THE ZERO POSITION ARRAY 
    ''' ELEMENT USED AS "SAVESTRING". I USE THE FIRST ELEMENT TO HOLD
    ''' THE NUMBEROFPOINTS TO ITERATE. 
    ''' </summary>
    ''' <param name="start">Offset of the first data point in xa and ya</param>
    ''' <param name="xa">Array of length N containing the abscissas as given, X values</param>
    ''' <param name="ya">Array of length N containing the ordinates as given, Y values</param>
    ''' <param name="N">Number of data points</param>
    ''' <param name="X">The quadrature point (line center)</param>
    ''' <param name="dY">Estimate of the accumulated error in the interpolation returned Y-value</param>
    ''' <returns>Y</returns>
    Public Function PolynomialInterpolation1(ByVal start As Integer, ByVal xa() As Double, ByVal ya() As Double, ByVal n As Integer, ByVal x As Double, ByRef dy As Double) As Double

        ' NumericalRecipes polynomial interpolation with error estimation routine
        '----------------------------------------------------------------------
        ' Given data points xi, i=0, 1, ... N-1 and function ordinates fi=f(xi)
        ' compute the interpolating polynomial using the neville(?) algorithm
        ' ALSO
        ' Approximate function value at x using interpolated P(x) and calculate an error
        ' estimate of this  approximation to the range of error in P(x) as
        ' the difference between the last two approximations
        '----------------------------------------------------------------------
        '1. Find the ns, closest ot x, and c<-d<-ys
        '2. For m = 1 (1) n - 1
        '    For i = 1 (1) n - m
        '       ho<-x_i - x
        '       hp<x1_i + m - x
        '       w<-c_i - 1 - di
        '       den<-ho - hp
        '       if(den equls 0) fail
        '       den<-w / den
        '      d_i <- hp * den
        '       c_i <- ho * den
        '   Next i
        '   If (2 * ns < n - m) then
        '      dy<-c_ns + 1
        '   Else
        '      dy<-d_ns
        '      ns<-ns - 1
        '     end if 
        '    y<-y + dy
        '  next m
        'end
        '-------------------------------------------------------------------
        ' Also, it is a function alternative to simple point quadrature 
        '
        Dim D(0 To n), C(0 To n) As Double 'array
        Dim den, ho, hp, w As Double ' Iterative variables and results
        Dim ns, m, i As Integer ' Loop Integers
        Dim y As Double
        Dim dist, dift As Double

        'initialize
        ns = 1
        ' Same steps as PolynomialInterpolation, but the points are xa(start + 1) to xa(start
        ' + n), and element start itself is never read.
        dift = Math.Abs(x - xa(start + 1))
        'for i=1,2, ... ,n
        For i = 1 To n
            dist = Math.Abs(x - xa(start + i))
            If dist < dift Then
                ns = i
                dift = dist
            End If
            C(i) = ya(start + i)
            D(i) = ya(start + i)
        Next i
        'x_ns<-x
        y = ya(ns + start)
        ns = ns - 1

        For m = 1 To n - 1
            For i = 1 To n - m
                ho = xa(start + i) - x 'C limits
                hp = xa(start + i + m) - x 'D limits
                w = C(i + 1) - D(i)
                den = ho - hp
                If den = 0 Then Err.Raise(9999)
                den = w / den
                'PROPAGATORS
                D(i) = hp * den 'take what's in D and replace it with
                C(i) = ho * den 'the product with ... new D
                ' to present the next value
            Next i
            If (2 * ns < n - m) Then
                dy = C(ns + 1)
            Else
                dy = D(ns)
                ns = ns - 1
            End If
            y = y + dy
        Next m
        Return y
    End Function

    ''' <summary>
    ''' Numerical Recipes implementation 
    ''' Improved midpoint method 
    ''' SOURCE: http://www.nr.com/
    ''' </summary>
    ''' <param name="a">Lower bonudary</param>
    ''' <param name="b">Upper boundary</param>
    ''' <param name="FunctionToIntegrate">Function pointer to integrate</param>
    ''' <param name="ParametersIn">Array of coefficient parameters for the function</param>
    ''' <returns>Value of the integral between points a and b</returns>
    Public Function IntegrateFunction(ByVal a As Double, ByVal b As Double, ByVal FunctionToIntegrate As GenericFunction, Optional ByVal ParametersIn() As Double = Nothing) As Double

        Dim EPSILON As Double
        Dim JMaX As Integer
        Dim JMaXP As Integer
        Dim K As Integer 'length of polynomial extrapolation
        Dim parameters() As Double ' parameters to function is E. 
        Dim NumParameters As Integer ' the number of parameters 
        Dim I, J As Integer
        '--------------------------------------------------------------------------
        ' Paramter Estimates
        ' Save as array...
        '--------------------------------------------------------------------------
        If ParametersIn Is Nothing Then NumParameters = 0 Else NumParameters = ParametersIn.GetLength(0)
        ' parameters(0) is reserved for x, so the caller's parameters move up by one index.
        ' With ParametersIn Nothing, the array holds only x.
        ReDim parameters(0 To NumParameters)

        For I = 1 To NumParameters
            ' position 0 holds the x value - the parameters start at position 1
            parameters(I) = ParametersIn(I - 1)
        Next

        EPSILON = 0.0001
        JMaX = 14
        JMaXP = JMaX + 1
        K = 5

        ' Static, so all calls share this value. It is set at J = 1 before it is first read,
        ' so no estimate carries over from one call to the next.
        Static SimpsonIntegration As Double
        Dim DeltaX, X, Sum As Double

        Dim s(0 To JMaXP - 1) As Double 'JMAXP storage vector
        Dim h(0 To JMaXP) As Double ' JMAXP and stepsizes 0 based array

        Dim Average As Double 'second value of the integral over h^2
        ' BEGIN IMPLEMENTATION OF NR ALGORITHM
        ' a and b are solution boundaries, always positive, etc.
        h(0) = 1.0
        ' At most 14 passes, and convergence is tested from J = 5 on. If the test never
        ' passes, the loop ends and error 9999 is raised.
        For J = 1 To JMaX
            Dim Iteration As Integer = J
            X = 0.0
            Average = 0.0
            Sum = 0.0
            ' CUSTOM CODE CHANGED HERE, compare J to see if we are
            ' still caluclating the first value, like it was originally
            ' written.
            If Iteration = 1 Then
                'the zeroth iteration, evaluates midpoint of the function s
                ' set at {0,JMaX-1}
                X = 0.5 * (a + b)
                parameters(0) = X
                Average = FunctionToIntegrate(parameters)
                SimpsonIntegration = (b - a) * Average
            Else
                Dim N As Integer
                N = 1
                ' N = 3^(J-2): 1 for J = 2, 3 for J = 3, and 531441 for J = 14. Iteration J
                ' costs 2*N function calls.
                For i = 1 To Iteration - 2
                    N = N * 3 ' 3^(J-2) (for J>1)
                Next i
                Dim cnum As Integer
                cnum = N ' number of values to be calculated on the current iteration
                DeltaX = (b - a) / (3 * cnum) 'the width of new interior points to be calculated
                Dim half_tw_delta As Double 'half the DeltaX defined for the previous iteration
                half_tw_delta = DeltaX + DeltaX
                ' For J = 2, DeltaX = (b - a)/3 and the new points are a + (b - a)/6 and a +
                ' 5(b - a)/6. Together with the midpoint from J = 1, these are the midpoints
                ' of the three thirds. Stepping alternately by 2*DeltaX and DeltaX skips the
                ' midpoints already evaluated.
                X = a + 0.5 * DeltaX
                Sum = 0.0
                For i = 1 To N ' the value being calculated at the new X point
                    parameters(0) = X
                    Average = FunctionToIntegrate(parameters)
                    Sum = Sum + Average
                    X = X + half_tw_delta
                    parameters(0) = X
                    Average = FunctionToIntegrate(parameters)
                    Sum = Sum + Average
                    X = X + DeltaX
                Next
                ' replace s with its extended refinement, three times, new points
                SimpsonIntegration = (SimpsonIntegration + (b - a) * Sum / cnum) / 3.0
                ' This must only be done for the first I iteration, wherein
                ' the value of S is undefined - not for all J>0.
                ' Originally it was J=1.  (see above)
            End If
            ' THIS CODE IS NOT AFFECTED BY THE CHANGE.			
            If (SimpsonIntegration <= 0.0 Or Double.IsInfinity(SimpsonIntegration) = True) Then
                'Covers condition of convergence - and too small a step size
                'when we get to machine precision.
                ' Ispositive test means we might get stuck at an inflection
                ' point where the refinement is 0 at a certain iteration J
                'but is is much too high or low at iteration J-1
                'This only happens one we know that s is nonzero.
                'another option is to iterate until we get an area
                'greater than the ispositive test value.
                'but this might also cause problems with VERY small nonzero values
                ' either way we skip the test.
                '=====================================================================
                ' If we are getting stuck for unuaually small values, go back to the 
                ' improved Simpson's 1/3 routine which only caluclates new points.
                '=====================================================================
                ' REMOVE this condition if we get stuck on a very small value above
                '
                Err.Raise(9999)
            End If

            'save successive s value
            s(J - 1) = SimpsonIntegration
            ' begin testing for convergence
            If (J >= K) Then
                'we need at least K points before we, will be able to tell
                'if we have reached a 'good' solution
                ' otherwise, single out the last K points of s
                ' that have already been calculated
                Dim FunctionPolys, Residuals As Double
                ' Neville's algorithm: extrapolate the last K values of s
                ' against the step sizes h to h = 0
                Dim start As Integer = J - K
                ' Only the last K = 5 estimates, s(J-5) to s(J-1), and their steps h(J-5) to
                ' h(J-1) enter the extrapolation. h(J-1) was set at the end of the previous
                ' pass, and h(0) before the loop.
                Dim xa() As Double = h
                Dim ya() As Double = s
                Dim npts As Integer = K
                Dim x0 As Double = 0.0
                Dim C(0 To npts - 1), D(0 To npts - 1) As Double
                Dim ns As Integer = 1
                Dim dift As Double = Math.Abs(x0 - xa(start + 1 - 1))
                Dim dist, ho, hp, w, den, yp, dy As Double
                Dim ip, m As Integer
                ' h shrinks on every pass, so the entry nearest 0 is always the last one. yp
                ' therefore starts at the newest estimate, and every correction is taken from
                ' D.
                For ip = 1 To npts
                    dist = Math.Abs(x0 - xa(start + ip - 1))
                    If dist < dift Then
                        ns = ip
                        dift = dist
                    End If
                    C(ip - 1) = ya(start + ip - 1)
                    D(ip - 1) = ya(start + ip - 1)
                Next ip
                yp = ya(ns + start - 1)
                ns = ns - 1
                For m = 1 To npts - 1
                    For ip = 1 To npts - m
                        ho = xa(start + ip - 1) - x0
                        hp = xa(start + ip + m - 1) - x0
                        w = C(ip + 1 - 1) - D(ip - 1)
                        den = ho - hp
                        ' The steps in h are distinct because each is one ninth of the one
                        ' before it.
                        If den = 0 Then Err.Raise(9999)
                        den = w / den
                        D(ip - 1) = hp * den
                        C(ip - 1) = ho * den
                    Next ip
                    If (2 * ns < npts - m) Then
                        dy = C(ns + 1 - 1)
                    Else
                        dy = D(ns - 1)
                        ns = ns - 1
                    End If
                    yp = yp + dy
                Next m
                FunctionPolys = yp
                Residuals = dy
                ' Interpolated polynmial, evaluated at 0, significance and change
                ' since most recent time step
                If (Math.Abs(Residuals) < EPSILON * Math.Abs(FunctionPolys)) Then
                    ' residues = estimate of tolerance error in FunctionPolys
                    ' if residuals is less than by EPSILON*FuncPolys, return
                    ' integrated function result FuncPolys
                    IntegrateFunction = FunctionPolys
                    Exit Function
                End If
            End If
            ' decrease the step to one-ninth of its value in the previous step
            h(J) = (h(J - 1)) / 9.0
        Next
        ' we should never get this far without
        ' a solution!!!
        ' if for some reason the function does not converge
        Err.Raise(9999) '' MAXIMUM EXCEEDED
    End Function


    ''' <summary>
    ''' p holds ndim + 1 rows of ndim coordinates, one vertex per row, all supplied by the
    ''' caller. On True, row 0 holds the best vertex; y is local, so the best value itself is
    ''' not returned. ftol is relative: for values 1.0 and 1.001, RTOL = 2*0.001/2.001, about
    ''' 0.0009995.
    ''' </summary>
    Public Function DownhillSimplex(ByRef p(,) As Double, ByVal ftol As Double, ByVal MaxNFunc As Integer, ByVal FunctionToOptimize As GenericFunction) As Boolean

        Dim j, mpts, ndim, ilo, ihi, inhi, nfunc As Integer
        Dim RTOL, YDUM As Double
        Dim YMIN As Double
        Dim i As Integer

        ndim = p.GetUpperBound(1) + 1
        mpts = ndim + 1

        Dim psum() As Double
        Dim x(0 To ndim - 1), y(0 To mpts - 1) As Double


        For i = 0 To mpts - 1
            For j = 0 To ndim - 1
                x(j) = p(i, j)
            Next j
            y(i) = FunctionToOptimize(x)
        Next

        'Sum the columns of values to get a table with the
        'sums of the points in the simplex
        psum = GET_PSUM(p, ndim, mpts)

        nfunc = 0

100:        ilo = 0
        'First we must determine which point is the highest (worst), next-highest,
        'and lowest(best) by looping over the points in the simplex
        If y(0) > y(1) Then
            inhi = 1
            ihi = 0
        Else
            inhi = 0
            ihi = 1
        End If
        ' The seeding from y(0) and y(1) needs at least two vertices, so ndim must be at least
        ' 1. Because of <=, ties for the lowest go to the last such index.
        For i = 0 To mpts - 1
            If y(i) <= y(ilo) Then ilo = i
            If y(i) > y(ihi) Then
                inhi = ihi
                ihi = i
            ElseIf y(i) > y(inhi) And i <> ihi Then
                inhi = i
            End If
        Next i
        'Compute fractional range from highest to lowest and return if satisfactory
        RTOL = 2.0 * Math.Abs(y(ihi) - y(ilo)) / (Math.Abs(y(ihi)) + Math.Abs(y(ilo) + 0.0000000001))
        If RTOL < ftol Then 'if succeeds, put the best point and value in slot#1
            Call SwapDoubles(y(0), y(ilo))
            For i = 0 To ndim - 1
                Call SwapDoubles(p(0, i), p(ilo, i))
            Next
            Return True
        End If
        'If relative tolerance RTOL is not satisfactory, begin new iteration
        If nfunc > MaxNFunc Then
            Return False
        End If
        ' count number of new function calls - found a better solution
        nfunc = (nfunc + 2)
        YDUM = amotry(p, y, psum, ndim, ihi, -1.0, FunctionToOptimize)
        If YDUM <= y(ilo) Then
            'Gives a result better than the best point, so try an
            'additional extrapolation
            YDUM = amotry(p, y, psum, ndim, ihi, 2.0, FunctionToOptimize)

        ElseIf YDUM >= y(inhi) Then
            'The reflected point is worse than the second highest, so look
            'for an intermediate lower point until success or reach stopping criterion?
            YMIN = y(ihi)
            ' amotry may overwrite y(ihi), so the old high value is saved first for the
            ' contraction test.
            YDUM = amotry(p, y, psum, ndim, ihi, 0.5, FunctionToOptimize)
            If YDUM >= YMIN Then 'contract around lowest
                'Can't get rid of high point.  Contract around low
                For j = 0 To mpts - 1
                    If j <> ilo Then
                        For i = 0 To ndim - 1
                            psum(i) = 0.5 * (p(j, i) + p(ilo, i))
                            p(j, i) = psum(i)
                        Next
                        ' Each contracted vertex is evaluated at once so that y stays in step
                        ' with p. The high and low search on the next pass depends on it.
                        y(j) = FunctionToOptimize(psum)
                    End If
                Next
                nfunc = nfunc + ndim
                ' psum was used as scratch for the contracted vertices above. It must be
                ' rebuilt from p here before the next amotry call reads it as the vertex sum.
                psum = GET_PSUM(p, ndim, mpts)
            End If
        Else
            'Correct for the extra function call
            nfunc = nfunc - 1
        End If
        GoTo 100

    End Function
    ''' <summary>
    ''' Same steps as DownhillSimplex.
    ''' </summary>
    Public Function DownhillSimplex2(ByRef p(,) As Double, ByVal ftol As Double, ByVal MaxNFunc As Integer, ByVal FunctionToOptimize As GenericFunction) As Boolean
        Dim j, mpts, ndim, ilo, ihi, inhi, nfunc As Integer
        Dim RTOL, YDUM As Double
        Dim YMIN As Double
        Dim i As Integer

        ndim = p.GetUpperBound(1) + 1
        mpts = ndim + 1

        Dim psum() As Double
        Dim x(0 To ndim - 1), y(0 To mpts - 1) As Double


        For i = 0 To mpts - 1
            For j = 0 To ndim - 1
                x(j) = p(i, j)
            Next j
            y(i) = FunctionToOptimize(x)
        Next

        'Sum the columns of values to get a table with the
        'sums of the points in the simplex
        psum = GET_PSUM(p, ndim, mpts)

        nfunc = 0

100:        ilo = 0
        'First we must determine which point is the highest (worst), next-highest,
        'and lowest(best) by looping over the points in the simplex
        If y(0) > y(1) Then
            inhi = 1
            ihi = 0
        Else
            inhi = 0
            ihi = 1
        End If
        For i = 0 To mpts - 1
            If y(i) <= y(ilo) Then ilo = i
            If y(i) > y(ihi) Then
                inhi = ihi
                ihi = i
            ElseIf y(i) > y(inhi) And i <> ihi Then
                inhi = i
            End If
        Next i
        'Compute fractional range from highest to lowest and return if satisfactory
        RTOL = 2.0 * Math.Abs(y(ihi) - y(ilo)) / (Math.Abs(y(ihi)) + Math.Abs(y(ilo) + 0.0000000001))
        If RTOL < ftol Then 'if succeeds, put the best point and value in slot#1
            Call SwapDoubles(y(0), y(ilo))
            For i = 0 To ndim - 1
                Call SwapDoubles(p(0, i), p(ilo, i))
            Next
            Return True
        End If
        'If relative tolerance RTOL is not satisfactory, begin new iteration
        If nfunc > MaxNFunc Then
            Return False
        End If
        ' count number of new function calls - found a better solution
        nfunc = (nfunc + 2)
        YDUM = amotry(p, y, psum, ndim, ihi, -1.0, FunctionToOptimize)
        If YDUM <= y(ilo) Then
            'Gives a result better than the best point, so try an
            'additional extrapolation
            YDUM = amotry(p, y, psum, ndim, ihi, 2.0, FunctionToOptimize)

        ElseIf YDUM >= y(inhi) Then
            'The reflected point is worse than the second highest, so look
            'for an intermediate lower point until success or reach stopping criterion?
            YMIN = y(ihi)
            YDUM = amotry(p, y, psum, ndim, ihi, 0.5, FunctionToOptimize)
            If YDUM >= YMIN Then 'contract around lowest
                'Can't get rid of high point.  Contract around low
                For j = 0 To mpts - 1
                    If j <> ilo Then
                        For i = 0 To ndim - 1
                            psum(i) = 0.5 * (p(j, i) + p(ilo, i))
                            p(j, i) = psum(i)
                        Next
                        y(j) = FunctionToOptimize(psum)
                    End If
                Next
                nfunc = nfunc + ndim
                psum = GET_PSUM(p, ndim, mpts)
            End If
        Else
            'Correct for the extra function call
            nfunc = nfunc - 1
        End If
        GoTo 100

    End Function

    Private Function amotry(ByRef p(,) As Double, ByRef y() As Double, ByRef psum() As Double, ByRef ndim As Integer, ByRef ihi As Integer, ByRef fac As Double, ByVal FunctionToOptimize As GenericFunction)

        Dim fac1, fac2, YPR As Double
        Dim i, j As Integer
        ' PR has ndim + 1 entries. The last one is never set and stays 0.0, so the target
        ' function should read only indices 0 to ndim - 1.
        Dim PR(0 To ndim) As Double 'trial values

        '-----------------------------------------------------------------------
        ' Extrapolates by factor fac through the face of the simplex across
        'from high point, tries it, and replaces the high point if the new
        'point is better
        '-----------------------------------------------------------------------
        fac1 = (1.0 - fac) / ndim
        fac2 = fac1 - fac
        For j = 0 To ndim - 1
            ' Because psum still includes the high point, this equals (1 - fac) times the
            ' centroid of the other points plus fac times the high point. With fac = -1 it is
            ' the reflection 2*centroid - high, and with 0.5 it is the midpoint between high
            ' and centroid. With 2, called right after a reflection has replaced the high
            ' point, it doubles that step away from the centroid.
            PR(j) = psum(j) * fac1 - p(ihi, j) * fac2
        Next

        For i = 0 To ndim
            For j = 0 To ndim - 1
                'Prevent the simplex from degenerating - if two parameters identical
                ' there is no way to reflect the vector without changing a parameter
                ' Fix the offending parameter with a small perturbation
                If PR(j) = p(i, j) Then PR(j) = PR(j) * (1.0 + (0.5 - RandomDouble()) * 0.00000001)
            Next
        Next

        YPR = FunctionToOptimize(PR)
        ' The high point is replaced only on strict improvement. The trial value is returned
        ' either way, so the caller can decide whether to expand or contract.
        If YPR < y(ihi) Then
            'If the new point is better than the old one, save the value
            'in its place, adding it to the sum of the simplec sides
            y(ihi) = YPR
            For j = 0 To ndim - 1
                ' Keeps psum equal to the column sums of p without recomputing them. The
                ' update needs the old p(ihi, j), so it must come before the overwrite on the
                ' next line.
                psum(j) = psum(j) + (PR(j) - p(ihi, j))
                p(ihi, j) = PR(j)
            Next
        End If
        Return YPR
    End Function

    ''' <summary>
    ''' Returns the column sums over the first npts rows of p, one per coordinate. amotry works
    ''' from this sum, not from the centroid.
    ''' </summary>
    Public Function GET_PSUM(ByVal p(,) As Double, ByVal ndim As Integer, ByVal npts As Integer) As Double()
        'Finds the sum of points in a multidimensional simplex before collapsing a
        'multidimensional function. Called by DownhillSimplex.
        'Inputs:
        'P - points
        'NDIM - number of dimensions
        'NPTS - number of points
        'Output
        'PSUM - vaector containing the sum of the points in P

        Dim j, i As Integer
        Dim sum As Double

        Dim psum(0 To ndim - 1) As Double

        For j = 0 To ndim - 1
            sum = 0.0
            For i = 0 To npts - 1
                sum = sum + p(i, j)
            Next i
            psum(j) = sum
        Next j
        Return psum
    End Function

    ''' <summary>
    ''' NR implementation of the Golden ratio search routine to optimize
    ''' a unimodal single parameter fucntion.  The optimization criteria need
    ''' to be passed as:
    ''' ExtremeType of MaX (max), MIN (min), and OTHERWISE GIVES AN ERROR)
    ''' </summary>
    ''' <param name="strMinMax">Type of search, maximum or minimum</param>
    ''' <param name="func">Pointer to the function to search</param>
    ''' <param name="ParametersIn">Array of coefficient parameters for the generic function.</param>
    ''' <param name="ax">Lower bounds</param>
    ''' <param name="bx">Approximate interior function point</param>
    ''' <param name="cx">Upper bounds</param>
    ''' <param name="tol">Tolerance value</param>
    ''' <returns>Optimized value of the function </returns>
    Public Function GoldenOptimum(ByVal strMinMax As String, ByVal func As GenericFunction, ByVal ParametersIn() As Double, ByVal ax As Double, ByVal bx As Double, ByVal cx As Double, ByVal tol As Double) As Double
        'Finds the minimum or maximum of a unimodal function using the
        'golden ratio given a bracking triplet.
        ' Inputs:
        'AX - the left bound
        'BX - the ... bound
        'CX - the right bound
        'FUNC - the function to optimize
        'TOL - an acceptable tolerance, should be slightly greater than
        ' the machine precision's relative error EPS, should not be less.
        ' and must be specified.  Typically be 2+sqrt(EPS).
        '
        'Outputs:
        'XMIN - the optimal value of x on the interval [ax, cx]
        '
        'parameters must be in the form of an array for all functions.
        'Must be deciphered and flattened out in the function itself
        '-------------------------------------------------------------------------------------
        'Depending on whether the function uses the "+constant" or "negative constant"
        'forms, in general, maximum or minimum, the optimization is carried out in the
        'function calculation.  By looking for just the inverse of the limits to the problem,
        'the calculations are greatly reduced, so we always want to find a "NICE" way
        'of reducing the calculations to just one extreme value.  The optimization
        'routine should thereby not be concerned with the final , "complecating" details,
        ' just the minimum or the maximum of the function.
        '-------------------------------------------------------------------------------------
        Dim GoldenRatioConstant As Double ' the golden ratio=(SQR(5)-1)/2
        Dim FunctionD, FunctionB As Double

        Dim x0, x1, x2, x3, OptResult, ret_min As Double
        Dim LocalMaxMinCalculation As Integer
        Dim parameters() As Double 'passed to function 
        Dim j As Integer

        ' parameters(0) carries x. ParametersIn must be an array; an empty one is allowed and
        ' leaves only x.
        ReDim parameters(0 To ParametersIn.GetUpperBound(0) + 1)
        For j = 1 To parameters.GetUpperBound(0)
            ' Be sure to make the array start at position 1, not 0
            parameters(j) = ParametersIn(j - 1)
        Next

        '============================================================
        ' CLOSEST LOWER BOUNDS - CLOSEST UPPER BOUNDS - TOP BOUNDS
        '============================================================
        Select Case strMinMax
            ' The match is exact and case-sensitive. Any string other than "MAX" or "MIN"
            ' raises error 9999.
            Case "MAX" : LocalMaxMinCalculation = -1
            Case "MIN" : LocalMaxMinCalculation = 1
            Case Else : Err.Raise(9999)  'This should never occur
        End Select

        GoldenRatioConstant = 0.61803399
        '-------------------------------------------------------------------------------------
        ' Presently, find values of a bracketing triplet  
        'ax = + objective extreme, cx=0, bx= + function range
        'U and V are both interior points between LHS and RHS
        '-------------------------------------------------------------------------------------
        Dim a As Double
        ' a = 1 - 0.61803399 = 0.38196601, the smaller golden fraction.
        a = 1.0 - GoldenRatioConstant

        ' x1 and x2 are the outer bounds, and x3 and x0 are the inner probes, with x3 nearer
        ' x1. The new probe goes into the larger segment around bx, at 0.382 of its length
        ' from bx. Example: ax = 0, bx = 1, cx = 3 gives x3 = 1 and x0 of about 1.764.
        x1 = ax
        x2 = cx
        'Choose a bracketing-triplet with b nearest to its larger segment
        If Math.Abs(cx - bx) > Math.Abs(bx - ax) Then
            x3 = bx
            x0 = bx + a * (cx - bx)
        Else
            x0 = bx
            x3 = bx - a * (bx - ax)
        End If
        ' Set the parameter array and  Calculate
        'C-step 1 is to calculate the golden ratio proportion x=a*delta, where
        'the points and the value at the second point are obtained.
        parameters(0) = x3
        ' Multiplying by -1 turns a maximum into a minimum, so the loop below always
        ' minimises.
        FunctionB = LocalMaxMinCalculation * func(parameters)
        parameters(0) = x0
        FunctionD = LocalMaxMinCalculation * func(parameters)
        'U and V are both new interior points so we use the golden ration prop.
        'On each branch of the algorithm, we already have 1 of the 2 required function Vals.
        Do While Math.Abs(x2 - x1) > tol * (Math.Abs(x3) + Math.Abs(x0)) + 1.0E-10
            If FunctionD < FunctionB Then
                x1 = x3 ' keep the larger segment and drop the smaller
                'Reuse the computed point for the next test
                x3 = x0
                ' Places the new probe 0.382 of the way from x3 toward x2, so only one new
                ' function value is needed per pass.
                x0 = GoldenRatioConstant * x3 + a * x2 ' Also shift the GOLD right
                FunctionB = FunctionD
                parameters(0) = x0
                ' EVAL NEW FUNCTION VALUE
                FunctionD = LocalMaxMinCalculation * func(parameters)
            Else
                'Reuse the computed point for the next test
                x2 = x0
                x0 = x3
                x3 = GoldenRatioConstant * x0 + a * x1
                FunctionD = FunctionB
                parameters(0) = x3
                ' EVAL
                FunctionB = LocalMaxMinCalculation * func(parameters)
            End If
        Loop
        ' Returns the abscissa of the better probe, not the function value.
        If FunctionB < FunctionD Then
            OptResult = FunctionB : ret_min = x3
            Return ret_min ' If we made it this far smaller
        Else
            OptResult = FunctionD : ret_min = x0
            Return ret_min
        End If
    End Function
    Public Delegate Function GenericFunction(ByVal Parameters() As Double) As Double


    ''' <summary>
    ''' a holds N rows and N + 1 columns, 0-based, with the right-hand side in column N. N comes
    ''' from the row count, so a needs at least N + 1 columns. Rows above and below each pivot
    ''' are eliminated, so on return the left block is the identity and column N holds x.
    ''' </summary>
    Public Sub SolveLinearEquations(ByRef a(,) As Double)
        'Inputs:
        'A(1:N, 1:N+1) - represents matrix A and vector b
        'Output:
        'A(1:N, 1:N+1) - ""  ""   ""       ""
        '
        'Use Gaussian elimination with partial pivoting to solve Ax=b

        Dim N As Integer
        N = a.GetUpperBound(0) + 1

        Dim k, maxrow, i, j As Integer
        Dim tmp As Double
        For k = 0 To N - 1
            'Find the maximum row index for column k
            maxrow = k
            ' Choosing the largest-magnitude pivot limits the growth of rounding errors.
            For i = k + 1 To N - 1
                If Math.Abs(a(i, k)) > Math.Abs(a(maxrow, k)) Then
                    maxrow = i
                End If
            Next i

            'Swap rows
            If k <> maxrow Then
                For j = 0 To N
                    tmp = a(k, j)
                    a(k, j) = a(maxrow, j)
                    a(maxrow, j) = tmp
                Next j
            End If
            'Now divide the row k by the pivot element so that it is all ones

            tmp = a(k, k)
            For j = 0 To N
                a(k, j) = a(k, j) * (1 / tmp)
            Next j

            'Set the column of the current row to zero by adding or subtracting
            'the current row
            For i = 0 To N - 1
                If i <> k Then
                    ' The multiplier is saved before the row loop overwrites a(i, k).
                    tmp = a(i, k)
                    For j = 0 To N
                        a(i, j) = a(i, j) - tmp * a(k, j)
                    Next j
                End If
            Next i
        Next k

        'Matrix should be reduced to the identity matrix
        'the last column of A now contains the solution vector
    End Sub

End Module
