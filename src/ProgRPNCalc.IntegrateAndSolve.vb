Partial Public Class ProgRPNCalc
    Inherits RPNCalc

    '-----------------------------------------------------------------------------------
    '   Functions that are specific to this class (ProgRPNCalc)
    '-----------------------------------------------------------------------------------

    'Evaluates integrals using the GAUSSKRONQUAD method
    Private Sub fxGaussKronrodQuadrature()
        Dim i, n, m As Integer
        Dim a, b, r, h, x, w, s, eps As Double
        Dim NodesX() As Double
        Dim WeightsG(), WeightsK() As Double
        Dim Sum As Double = 0

        ' The integrand is Alpha with x in level 1. a and b come from levels 1 and 2, the Newton
        ' tolerance from level 3 and the node count n is the integer part of level 4.
        n = Fix(Stack(T_STACK_REG))
        eps = Stack(Z_STACK_REG)
        a = Stack(X_STACK_REG)
        b = Stack(Y_STACK_REG)

        Try
            ' If kronrod builds a rule for n, it is applied once over [a,b]. Otherwise the
            ' kronrod99 table is applied on m equal panels.
            If kronrod(n, eps, NodesX, WeightsG, WeightsK) Then
                ' This maps [-1,1] onto [a,b] as x = h + r*t. For a=0, b=4: r=2, h=2, and node 0.5
                ' maps to 3.
                r = (b - a) / 2
                h = (b + a) / 2
                For i = 1 To n + 1
                    x = h + r * NodesX(i)
                    Stack(X_STACK_REG) = x
                    Sum += Calc(Alpha) * WeightsG(i)
                Next

                ' Node n+1 is used only in the loop above and is not mirrored, so its weight
                ' counts once.
                For i = 1 To n
                    x = h - r * NodesX(i)
                    Stack(X_STACK_REG) = x
                    Sum += Calc(Alpha) * WeightsG(i)
                Next
                ' The weights are for [-1,1], so the sum is scaled by the half-width.
                Sum *= r
            Else
                ' n counts the mirrored node pairs. The table entry at index n+1 is the center
                ' node.
                n = kronrod99(NodesX, WeightsG) - 1
                s = Math.Abs(b - a)
                ' Panel count depends on the span: one panel under 10, ten under 100, otherwise
                ' 100. For a=0, b=250, each of the 100 panels is 2.5 wide.
                If s < 10 Then
                    m = 1
                ElseIf s < 100 Then
                    m = 10
                Else
                    m = 100
                End If
                ' The panel width keeps the sign of b - a, so the panels run from a to b.
                s = (b - a) / m

                Dim X2 As Double = a
                Dim X3 As Double = X2 + s
                For i = 1 To m
                    r = (X3 - X2) / 2
                    h = (X3 + X2) / 2

                    Stack(X_STACK_REG) = h
                    ' The center node is evaluated once per panel.
                    w = Calc(Alpha) * WeightsG(n + 1)

                    For j As Integer = 1 To n
                        x = h + r * NodesX(j)
                        Stack(X_STACK_REG) = x
                        w += Calc(Alpha) * WeightsG(j)

                        x = h - r * NodesX(j)
                        Stack(X_STACK_REG) = x
                        w += Calc(Alpha) * WeightsG(j)
                    Next

                    ' Each panel is scaled by its own half-width.
                    Sum += r * w
                    X2 = X3
                    X3 += s
                Next
            End If

            BackupStack()
            Enter(Sum)

        Catch
            sErrMessage = "Runtime math error in the GAUSSKRONQUAD command"
        End Try
        bShowStack = True
        Return
    End Sub

    'Evaluates integrals using the GAUSSKRONQUAD2 method
    Private Sub fxGaussKronrodQuadrature2()
        Dim i, n As Integer
        Dim a, b, h, w, x, y, eps As Double
        Dim NodesX(), WeightsG(), WeightsK() As Double
        Dim Sum As Double = 0

        n = Fix(Stack(T_STACK_REG))
        eps = Stack(Z_STACK_REG)
        a = Stack(X_STACK_REG)
        b = Stack(Y_STACK_REG)

        Try
            ' Here a and b are the ends (levels 1 and 2); h is the half-width and x the midpoint.
            h = (b - a) / 2
            x = (b + a) / 2

            If kronrod(n, eps, NodesX, WeightsG, WeightsK) Then
                For i = 1 To n + 1
                    w = x + h * NodesX(i)
                    Stack(X_STACK_REG) = w
                    Sum += Calc(Alpha) * WeightsG(i)
                Next

                For i = 1 To n
                    w = x - h * NodesX(i)
                    Stack(X_STACK_REG) = w
                    Sum += Calc(Alpha) * WeightsG(i)
                Next
            Else
                ' There are no panels here. A larger table is used over the whole interval as the
                ' span grows: 25 entries under 10, 51 under 100, 99 otherwise.
                y = Math.Abs(b - a)
                If y < 10 Then
                    n = kronrod25(NodesX, WeightsG) - 1
                ElseIf y < 100 Then
                    n = kronrod51(NodesX, WeightsG) - 1
                Else
                    n = kronrod99(NodesX, WeightsG) - 1
                End If

                Stack(X_STACK_REG) = x
                ' Assigned, not added, so Sum starts from the center term.
                Sum = Calc(Alpha) * WeightsG(n + 1)
                For i = 1 To n
                    w = x + h * NodesX(i)
                    Stack(X_STACK_REG) = w
                    Sum += Calc(Alpha) * WeightsG(i)
                    w = x - h * NodesX(i)
                    Stack(X_STACK_REG) = w
                    Sum += Calc(Alpha) * WeightsG(i)
                Next
            End If

            ' One scaling by the half-width serves both branches.
            Sum *= h

            BackupStack()
            Enter(Sum)

        Catch
            sErrMessage = "Runtime math error in the GAUSSKRONQUAD2 command"
        End Try
        bShowStack = True
        Return

    End Sub

    'Modified Romberg's integration.
    Private Sub fxIntegrate()
        Dim A, B, H, toler, SumF As Double
        Dim I, J As Integer
        Dim x, y, pw, delX, xlow As Double
        ' MatR holds levels 0 to 30. A further refinement raises an index error, which the Catch
        ' reports as a math error.
        Dim MatR(30, 30) As Double

        BackupStack()
        bShowStack = False
        toler = Stack(Z_STACK_REG)
        B = Stack(X_STACK_REG)
        A = Stack(Y_STACK_REG)
        x = Stack(X_STACK_REG)

        ' Bounds are put in ascending order, so the result is the same whichever bound is entered
        ' first.
        If A > B Then
            H = A
            A = B
            B = H
        End If

        Try
            ' SumF is never reset between levels. Each level adds only points not sampled before,
            ' so the running sum always covers the full grid of spacing 2^-I on (-1,1). Level 0
            ' samples 0, level 1 adds ±0.5, and level 2 adds ±0.25 and ±0.75.
            SumF = 0
            I = -1
            Do
                ' On the first pass the inner loop runs twice, so MatR(0,0) and MatR(1,0) both
                ' exist before any extrapolation or convergence test.
                Do
                    I += 1
                    pw = 2 ^ -I
                    delX = 2 * pw
                    xlow = -1 + pw
                    Do
                        ' Cubic substitution from u to x: u=-1 gives A and u=1 gives B. dx/du =
                        ' 3(B-A)/4*(1-u^2) is zero at both ends, so the integrand is never
                        ' evaluated at A or B. For A=0, B=2, u=0.5 gives x=1.6875.
                        x = (B - A) / 4 * xlow * (3 - xlow ^ 2) + (B + A) / 2
                        Stack(X_STACK_REG) = x
                        y = Calc(Alpha)
                        ' Calc failures also show in the error message, so it is checked after
                        ' every evaluation. The command then returns without pushing a result.
                        If GetErrMessage() <> "" Then
                            Return
                        End If
                        ' (1-u^2) is the derivative factor of the substitution; the constant
                        ' 3(B-A)/4 is applied once below.
                        SumF += y * (1 - xlow ^ 2)
                        xlow += delX
                    Loop While xlow < 1

                    ' This is a trapezoid estimate with step pw. The end terms drop out because
                    ' their weight is zero there.
                    MatR(I, 0) = 3 * (B - A) / 4 * pw * SumF
                Loop While I = 0

                For J = 1 To I
                    ' Richardson extrapolation: each column removes the next even power of the
                    ' step, dividing by 3, 15, 63 for J=1, 2, 3.
                    MatR(I, J) = MatR(I, J - 1) + (MatR(I, J - 1) - MatR(I - 1, J - 1)) / (4 ^ J - 1)
                Next

            Loop While Math.Abs(MatR(I, I) - MatR(I - 1, I - 1)) / Math.Abs(MatR(I, I)) > toler

            Enter(MatR(I, I))

        Catch
            sErrMessage = "Runtime math error in the INTEG command"
        End Try
        bShowStack = True
        Return

    End Sub

#Region "Root-finding methods"
    'General Newton's method for roots
    Private Sub fxSolve()
        Dim X, Y, Z, toler, H, numIterations, maxIterations As Double

        BackupStack()
        bShowStack = False

        X = Stack(X_STACK_REG)
        toler = Stack(Z_STACK_REG)

        ' The iteration cap is the absolute integer part of level 2. The loop can run
        ' maxIterations+1 times before it stops.
        maxIterations = Math.Abs(Fix(Stack(Y_STACK_REG)))
        numIterations = 0

        Try
            Do
                numIterations += 1
                ' The step scales with |X|, so the difference stays meaningful for both large and
                ' small X.
                H = 0.001 * (1 + Math.Abs(X))
                Stack(X_STACK_REG) = X
                Y = Calc(Alpha)
                Stack(X_STACK_REG) = X + H
                Z = Calc(Alpha)
                ' Newton step with a forward-difference slope, Y divided by (Z-Y)/H. For f=x^2-4
                ' at X=3: H=0.004, the step is about 0.833, and the next X is about 2.167.
                H = H * Y / (Z - Y)
                X -= H
            Loop Until Math.Abs(H) < toler Or numIterations > maxIterations

            If numIterations > maxIterations Then Console.WriteLine("Warning! Solution diverged when using SOLVE command")

            ' Output: level 1 holds the root, level 2 the iterations used, level 3 F at the root,
            ' level 4 the last step.
            BackupStack()
            Stack(X_STACK_REG) = X
            Y = Calc(Alpha)
            ' Level 1 is written again after Calc, so the root is returned whatever the program
            ' leaves there.
            Stack(X_STACK_REG) = X
            Stack(Y_STACK_REG) = numIterations
            Stack(Z_STACK_REG) = Y
            Stack(T_STACK_REG) = H

        Catch
            sErrMessage = "Runtime math error in the SOLVE command"
        End Try

        bShowStack = True
        Return
    End Sub

    'Halley's method
    Private Sub fxSolveHalley()
        Dim X, Y, Z, W, toler, H, K, V, numIterations, maxIterations As Double

        BackupStack()
        bShowStack = False

        X = Stack(X_STACK_REG)
        toler = Stack(Z_STACK_REG)

        maxIterations = Math.Abs(Fix(Stack(Y_STACK_REG)))
        numIterations = 0

        Try
            Do
                numIterations += 1
                H = 0.001 * (1 + Math.Abs(X))
                Stack(X_STACK_REG) = X
                W = Calc(Alpha)

                Stack(X_STACK_REG) = X + H
                Y = Calc(Alpha)
                Stack(X_STACK_REG) = X - H
                Z = Calc(Alpha)

                ' Central differences around X, using the same step rule.
                V = (Y - Z) / 2 / H 'first derivative
                K = (Y - 2 * W + Z) / H / H 'second derivative
                ' Halley step: 2ff'/(2f'^2 - ff'').
                H = 2 * W * V / (2 * V ^ 2 - W * K)
                X -= H
            Loop Until Math.Abs(H) < toler Or numIterations > maxIterations

            If numIterations > maxIterations Then Console.WriteLine("Warning! Solution diverged when using SOLVEHAL command")

            ' Same output layout as SOLVE.
            BackupStack()
            Stack(X_STACK_REG) = X
            W = Calc(Alpha)
            Stack(X_STACK_REG) = X
            Stack(Y_STACK_REG) = numIterations
            Stack(Z_STACK_REG) = W
            Stack(T_STACK_REG) = H
        Catch
            sErrMessage = "Runtime math error in the SOLVEHAL command"
        End Try

        bShowStack = True
        Return

    End Sub

    'Ostrowski's method
    Private Sub fxSolveOstrowski()
        Dim X0, X1, X, Fx, Fph, Hc, Cc, H, toler, numIterations, maxIterations As Double

        BackupStack()
        bShowStack = False

        X0 = Stack(X_STACK_REG)
        X = X0
        toler = Stack(Z_STACK_REG)
        maxIterations = Math.Abs(Fix(Stack(Y_STACK_REG)))
        numIterations = 0

        Try
            Do
                ' X keeps the start of this iteration, so Hc measures the full change made by both
                ' sub-steps.
                X = X0
                numIterations += 1

                H = 0.001 * (1 + Math.Abs(X0))

                'We first find the current value of the function at X0
                Stack(X_STACK_REG) = X0
                Fx = Calc(Alpha)

                'Now compute the function at X0 + small increment (fph)
                Stack(X_STACK_REG) = X0 + H
                Fph = Calc(Alpha)

                ' A secant predictor with a forward-difference slope, then a correction that uses
                ' F at the predictor.
                X1 = X0 - H * Fx / (Fph - Fx) '2-point secant
                Stack(X_STACK_REG) = X1
                Cc = Calc(Alpha) 'store current f(x).
                ' With Cc = 0, X1 is a root and the correction would be 0/0.
                X0 = If(Cc = 0, X1, X1 - Cc * (X0 - X1) / (Fx - 2 * Cc))
                Hc = X0 - X

            Loop Until Math.Abs(Hc) < toler Or numIterations > maxIterations

            If numIterations > maxIterations Then Console.WriteLine("Warning! Solution diverged when using SOLVEOST command")

            ' Same output layout as SOLVE; level 4 holds the last change Hc.
            BackupStack()
            Stack(X_STACK_REG) = X0
            Fx = Calc(Alpha)
            Stack(X_STACK_REG) = X0
            Stack(Y_STACK_REG) = numIterations
            Stack(Z_STACK_REG) = Fx
            Stack(T_STACK_REG) = Hc
        Catch
            sErrMessage = "Runtime math error in the SOLVEOST command"
        End Try

        bShowStack = True
        Return
    End Sub

    'Find roots by the bisection method.
    Private Sub fxSolveBisection()
        Dim ALow, Ahigh, AMid, Tol, FA, FB, Fx As Double

        BackupStack()
        bShowStack = False

        ALow = Stack(Y_STACK_REG)
        Ahigh = Stack(X_STACK_REG)
        If ALow > Ahigh Then
            AMid = ALow
            ALow = Ahigh
            Ahigh = AMid
        End If

        Tol = Stack(Z_STACK_REG)
        Stack(X_STACK_REG) = ALow : FA = Calc(Alpha)
        Stack(X_STACK_REG) = Ahigh : FB = Calc(Alpha)
        ' A bracket needs opposite signs, or a zero, at its ends. Otherwise HIGHEST_VAL is put in
        ' level 1 and nothing else is computed.
        If FA * FB > 0 Then
            Stack(X_STACK_REG) = HIGHEST_VAL
            Console.WriteLine("Values at A and B have same the function sign using SOLVEBIS command")
            bShowStack = True
            Return
        End If

        Try
            ' Each pass halves the bracket; width 1 with Tol 1e-6 takes 20 passes.
            Do
                AMid = (ALow + Ahigh) / 2
                Stack(X_STACK_REG) = AMid : Fx = Calc(Alpha)
                ' The half whose ends still differ in sign is kept. An exact zero at the midpoint
                ' or at the lower end ends the search there.
                If Fx * FA > 0 Then
                    ALow = AMid
                    FA = Fx
                ElseIf Fx * FA < 0 Then
                    FB = Fx
                    Ahigh = AMid
                Else
                    If FA = 0 Then Ahigh = ALow
                    Exit Do
                End If
            Loop Until Math.Abs(Ahigh - ALow) <= Tol

            BackupStack()
            ' The result is the midpoint of the final bracket, with F there in level 2.
            AMid = (ALow + Ahigh) / 2
            Stack(X_STACK_REG) = AMid : Fx = Calc(Alpha)
            Stack(X_STACK_REG) = AMid
            Stack(Y_STACK_REG) = Fx

        Catch
            sErrMessage = "Runtime math error in the SOLVEBIS command"
        End Try

        bShowStack = True
        Return
    End Sub

    'Evaluates the slope of a function. The current value Fx must
    'be supplied as well as the program must be executed at X and not at a(1 + Del(a))
    Private Function MySlope(ByVal X As Double, ByVal Fx As Double) As Double
        ' Forward difference. It leaves level 1 at X+H, so callers that need X there must set it
        ' again.
        Dim H, Fph As Double
        'Compute the function at X + small increment (fph)

        'Whe only have to compute the second value...fx is already given
        H = 0.001 * (1 + Math.Abs(X))
        Stack(X_STACK_REG) = X + H
        Fph = Calc(Alpha)

        'Return the derivative now...
        Return (Fph - Fx) / H

    End Function

    'Computes the second derivative of the function at X using a central
    'derivative formula (i.e. H is subtracted and added to X to get the
    'first derivative first. Then, the second derivative is determined
    Private Function MySecDeriv(ByVal X As Double) As Double
        ' Central second difference; it leaves level 1 at X-H. For f=x^3 at X=1, H=0.002 and the
        ' result is 6.
        Dim Y, Z, W, H As Double

        'We first find the current value of the function at X(1)
        H = 0.001 * (1 + Math.Abs(X))
        Stack(X_STACK_REG) = X
        Y = Calc(Alpha)
        Stack(X_STACK_REG) = X + H
        Z = Calc(Alpha)
        Stack(X_STACK_REG) = X - H
        W = Calc(Alpha)

        Return (Z - 2 * Y + W) / H / H

    End Function

    'Computes the root of the function at X
    Private Function NewtonRoot(ByVal X As Double, ByVal Toler As Double) As Double
        ' There is no iteration limit: it returns only once a step is below Toler.
        Dim Fx, Fxs, H As Double

        Do
            H = 0.001 * (1 + Math.Abs(X))
            Stack(X_STACK_REG) = X  'theta is in index 1; at current estimate of the derivative
            Fx = Calc(Alpha) 'compute the value of the function

            Stack(X_STACK_REG) = X + H
            Fxs = Calc(Alpha)
            H = H * Fx / (Fxs - Fx)
            X -= H
        Loop Until Math.Abs(H) < Toler

        Return X

    End Function


    'Computes the root of the function between the two end points using
    'Newton's methods. If the root is outside the interval, then 
    'a bisection is performed and the root found.
    Private Function NewtonRootEx(ByVal A As Double, ByVal B As Double, ByVal Toler As Double) As Double
        Dim X, H, Fa, Fx As Double

        X = (A + B) / 2

        Do
            H = 0.001 * (1 + Math.Abs(X))
            Stack(X_STACK_REG) = X
            Fx = Calc(Alpha)
            Stack(X_STACK_REG) = X + H
            H = H * Fx / (Calc(Alpha) - Fx)
            X -= H

            ' A Newton step outside [A,B] is replaced by one bisection. H then becomes the bracket
            ' width, so the loop ends only once the bracket is within Toler.
            If X < A Or X > B Then
                X = (A + B) / 2 'use bisection
                Stack(X_STACK_REG) = A : Fa = Calc(Alpha)
                Stack(X_STACK_REG) = X : Fx = Calc(Alpha)
                If Fa * Fx > 0 Then
                    A = X
                Else
                    B = X
                End If

                H = B - A 'decrease the interval
            End If

        Loop Until Math.Abs(H) <= Toler

        Return X

    End Function

    'Find a min/max using Newton's method. 
    Private Function NewtonMinMax(ByVal X As Double, ByVal Toler As Double) As Double
        Dim Fx, Tplus, Tminus, H, F1, F2 As Double

        Do
            H = 0.001 * (1 + Math.Abs(X))
            Stack(X_STACK_REG) = X  'theta is in index 1; at current estimate of the derivative
            Fx = Calc(Alpha) 'compute the value of the function
            Stack(X_STACK_REG) = X + H
            Tplus = Calc(Alpha)
            Stack(X_STACK_REG) = X - H
            Tminus = Calc(Alpha)

            F1 = (Tplus - Tminus) / 2 / H
            F2 = (Tplus - 2 * Fx + Tminus) / H / H
            ' Newton on the derivative: first over second central difference. Whether it reaches a
            ' minimum or a maximum depends on the start point, and there is no iteration limit.
            H = F1 / F2
            X -= H
        Loop Until Math.Abs(H) < Toler
        Return X

    End Function

    'Find a min/max using Newton's method bracketed within the
    'two end points.
    Private Function NewtonMinMaxEx(ByVal A As Double, ByVal B As Double, ByVal Toler As Double) As Double
        Dim Fx, Fa, Tplus, Tminus, H, F1, F2 As Double

        Dim X As Double = (A + B) / 2

        Do
            H = 0.001 * (1 + Math.Abs(X))
            Stack(X_STACK_REG) = X  'theta is in index 1; at current estimate of the derivative
            Fx = Calc(Alpha) 'compute the value of the function
            Stack(X_STACK_REG) = X + H
            Tplus = Calc(Alpha)
            Stack(X_STACK_REG) = X - H
            Tminus = Calc(Alpha)

            F1 = (Tplus - Tminus) / 2 / H   'first derivative
            F2 = (Tplus - 2 * Fx + Tminus) / H / H  'second derivative
            H = F1 / F2
            X -= H

            'if the solution is outside bounds, then bisect. If the slope
            'still has same sign, then move the lower end; otherwise move the upper end.
            If X < A Or X > B Then
                X = (A + B) / 2
                Stack(X_STACK_REG) = X : Fx = Calc(Alpha) 'store current f(x).
                Stack(X_STACK_REG) = A : Fa = Calc(Alpha)
                ' The half kept is the one whose end slopes differ in sign, so the stationary
                ' point stays bracketed.
                If MySlope(A, Fa) * MySlope(X, Fx) > 0 Then
                    A = X
                Else
                    B = X
                End If

                H = B - A 'decrease the interval
            End If

        Loop Until Math.Abs(H) < Toler
        Return X
    End Function

    'Uses the Newton's method to find maximums and minimums of the function
    'and the Newton's root method to find roots of the function.
    'SDblStack(2) is the start value of scan variable X.
    Private Sub fxScan()

        Dim j, FirstData, RootData, counter, Sign1, SignD1, Sign2, SignD2, cRoots As Integer

        Dim Xstart, Xend, Xstep, toler, epsilon, Xcurr, FxCurr, FxSlope, Xnext, Fxnext, Xsolution, Fsolution, FxDerivative As Double

        Dim FlgAction As Boolean

        Xend = Stack(X_STACK_REG)
        Xstart = Stack(Y_STACK_REG)
        Xstep = Stack(Z_STACK_REG)
        toler = Stack(T_STACK_REG)
        ' epsilon and the memory base come from LastStack, because levels 1 to 4 already hold the
        ' range, step and tolerance.
        epsilon = LastStack(X_STACK_REG)
        FirstData = LastStack(Y_STACK_REG)
        ' Results go to memory. M(FirstData) holds the count, and each result takes three cells
        ' from FirstData+1: x, F(x) and a type code (0 root, -1 minimum, 1 maximum). With
        ' FirstData=10, the second result fills M(14) to M(16).
        RootData = FirstData + 1

        cRoots = 0

        'Compute F(x) at Xstart and its derivative
        Xcurr = Xstart
        Stack(X_STACK_REG) = Xstart : FxCurr = Calc(Alpha) 'compute current f(x) and its slope
        FxDerivative = MySlope(Xcurr, FxCurr)
        Sign1 = Math.Sign(FxCurr) : SignD1 = Math.Sign(FxDerivative)
        counter = 0 : j = 0

        ' The scan ends once Xcurr reaches Xend, so Xstep must be positive for it to finish.
        Do
            Try
                counter += 1
                FlgAction = False

                'Tabulate the function and its slope each iteration
                Xnext = Xstart + counter * Xstep
                Stack(X_STACK_REG) = Xnext : Fxnext = Calc(Alpha)
                FxSlope = MySlope(Xnext, Fxnext)
                Sign2 = Math.Sign(Fxnext) : SignD2 = Math.Sign(FxSlope)

                ' Math.Sign gives 0 for an exact zero, so neither the sign-change test nor the
                ' extremum test below would catch it.
                If Math.Abs(Fxnext) = 0 Then
                    'If the solution lies exactly on X(1) the first, second and final values of X(1) are given instantly
                    FxDerivative = MySecDeriv(Xnext)
                    Dim s As String = "root"

                    ' If the slope changes sign across the step, the root is also an extremum. The
                    ' second derivative decides which, and one within epsilon of zero is reported
                    ' as a saddle point.
                    If SignD1 * SignD2 < 0 Then
                        If Math.Abs(FxDerivative) > epsilon Then
                            If FxDerivative > 0 Then
                                s = "root & minimum"
                            Else
                                s = "root & maximum"
                            End If
                        Else
                            s = "root & saddle point"
                        End If
                    End If

                    Console.WriteLine("M({0}) has a {1} at {2}", RootData, s, Output(Xnext, ""))
                    Console.WriteLine("M({0}) has F(x) = 0", RootData + 1)
                    Console.WriteLine("----------------------------------------")

                    ' The type cell is 0 for an exact root even when it is labelled a minimum or
                    ' maximum.
                    SetMem(RootData, Xnext) : SetMem(RootData + 1, 0) : SetMem(RootData + 2, 0) : RootData += 3
                    cRoots += 1
                    SetMem(FirstData, cRoots)
                    FlgAction = True
                ElseIf Sign2 * Sign1 < 0 Then
                    'does the function of X changes sign (i.e. root); use Newton's root method to speed up
                    Xsolution = NewtonRoot((Xcurr + Xnext) / 2, toler)
                    SetMem(RootData, Xsolution)
                    Stack(X_STACK_REG) = Xsolution : Fsolution = Calc(Alpha)
                    SetMem(RootData + 1, Fsolution)
                    SetMem(RootData + 2, 0) 'root is always a neutral root
                    Console.WriteLine("Result # {0}", cRoots + 1)
                    Console.WriteLine("M({0}) has root at {1}", RootData, Output(Xsolution, ""))
                    Console.WriteLine("M({0}) has F(x) = {1}", RootData + 1, Output(Fsolution, ""))
                    Console.WriteLine("----------------------------------------")
                    RootData += 3
                    cRoots += 1
                    SetMem(FirstData, cRoots)
                    FlgAction = True
                ElseIf Sign1 * Sign2 > 0 And SignD1 * SignD2 < 0 Then
                    'Does the slope function change sign (i.e. local extrema); use Newton's min/max method to speed up
                    Xsolution = NewtonMinMax((Xcurr + Xnext) / 2, toler)
                    FxDerivative = MySecDeriv(Xsolution)
                    Stack(X_STACK_REG) = Xsolution : Fsolution = Calc(Alpha)
                    SetMem(RootData, Xsolution)
                    SetMem(RootData + 1, Fsolution)
                    FlgAction = True
                    Dim s As String
                    If Math.Abs(Fsolution) < epsilon Then
                        s = "Root & "
                    Else
                        s = ""
                    End If

                    If FxDerivative > 0 Then
                        s &= "Minimum"
                        Console.WriteLine("Result # {0}", cRoots + 1)
                        Console.WriteLine("M({0}) has {1} at {2}", RootData, s, Output(Xsolution, ""))
                        Console.WriteLine("M({0}) has F(x) = {1}", RootData + 1, Output(Fsolution, ""))
                        Console.WriteLine("----------------------------------------")
                        SetMem(RootData + 2, -1) 'save it as a minimum
                        RootData += 3
                        cRoots += 1
                        SetMem(FirstData, cRoots)
                    Else
                        s &= "Maximum"
                        Console.WriteLine("Result # {0}", cRoots + 1)
                        Console.WriteLine("M({0}) has {1} at {2}", RootData, s, Output(Xsolution, ""))
                        Console.WriteLine("M({0}) has F(x) = {1}", RootData + 1, Output(Fsolution, ""))
                        Console.WriteLine("----------------------------------------")
                        SetMem(RootData + 2, 1) 'save it as a maximum
                        RootData += 3
                        cRoots += 1
                        SetMem(FirstData, cRoots)
                    End If

                End If

                ' After any result the counter moves one step further, so the interval just after
                ' Xnext is not examined and the same crossing is not reported twice.
                If FlgAction Then
                    counter += 1
                    Xcurr = Xstart + counter * Xstep
                    Stack(X_STACK_REG) = Xcurr : FxCurr = Calc(Alpha)
                    FxDerivative = MySlope(Xcurr, FxCurr)
                    Sign1 = Math.Sign(FxCurr) : SignD1 = Math.Sign(FxDerivative)
                Else
                    Xcurr = Xnext 'if not in these cases, then the current value of X(1) becomes the past value
                    FxCurr = Fxnext
                    FxDerivative = FxSlope
                    Sign1 = Sign2
                    SignD1 = SignD2
                End If
            Catch
                ' Up to five failed steps are skipped. The sixth ends the scan and pushes the
                ' count found so far.
                j += 1
                If j > 5 Then
                    Console.WriteLine("Reached maximum limit or runtime errors!")
                    Enter(cRoots)
                    Return
                End If

                counter += 1 'skip while and go to next data
                Xcurr = Xstart + counter * Xstep
                Stack(X_STACK_REG) = Xcurr : FxCurr = Calc(Alpha)
                FxDerivative = MySlope(Xcurr, FxCurr)
                Sign1 = Math.Sign(FxCurr) : SignD1 = Math.Sign(FxDerivative)
            End Try

        Loop Until Xcurr >= Xend

        ' Only the count is pushed; the points themselves are in memory.
        Enter(cRoots)
        Return

    End Sub
#End Region

    'Called to execute a command that starts with RSTO
    Protected Sub fxRSTOcom(ByVal tok As String, ByVal sComName As String)
        Dim sVar As String
        Dim iIndex, vLen As Integer
        Dim VarName As String
        Dim Hold As Double

        ' The command name is the prefix. With no operand the array is Alpha and the index comes
        ' from level 2, because level 1 holds the value to store.
        sVar = tok.Substring(sComName.Length)
        sVar = sVar.Trim()
        If sVar.Length = 0 Then
            sVar = Alpha
            iIndex = Fix(Stack(Y_STACK_REG))
        Else
            ' With one operand, a number is an index into Alpha and anything else is a name
            ' indexed by level 2. Two operands are a name, then a numeric index: "RSTO X 5" stores
            ' level 1 into X(5).
            Dim pieces() As String = tok.Split(New Char() {" "c})
            vLen = pieces.Length - 1
            If vLen = 1 Then
                If IsNumeric(pieces(1)) Then
                    sVar = Alpha
                    iIndex = ParseInt(pieces(1))
                Else
                    sVar = pieces(1)
                    iIndex = Fix(Stack(Y_STACK_REG))
                End If
            Else
                If IsNumeric(pieces(2)) Then
                    sVar = pieces(1)
                    iIndex = ParseInt(pieces(2))
                Else
                    sErrMessage = "Error in command " + sComName
                    Return
                End If
            End If
        End If

        If sVar.Length > 0 Then
            Hold = Stack(X_STACK_REG)
            vLen = sComName.Length
            ' The last character of the command name selects the operation; any other character
            ' means a plain store.
            VarName = sComName.Substring((vLen - 1), 1)
            Select Case VarName
                Case "+"
                    objVarArrs.StorePlus(sVar, iIndex, Hold)
                Case "-"
                    objVarArrs.StoreMinus(sVar, iIndex, Hold)
                Case "*"
                    objVarArrs.StoreMult(sVar, iIndex, Hold)
                Case "/"
                    ' Division by zero is refused and the element is left unchanged.
                    If Hold <> 0 Then
                        objVarArrs.StoreDiv(sVar, iIndex, Hold)
                    Else
                        sErrMessage = "Divide-by-zero error in RSTO/"
                    End If
                Case Else
                    objVarArrs.Store(sVar, iIndex, Hold)
            End Select
        Else
            sErrMessage = "Missing variable name for " + sComName + " command"
        End If

        Return
    End Sub

    'Called to execute a command that starts with RSTOI
    Protected Sub fxRSTOUpdateIndex(ByVal tok As String, ByVal sComName As String)
        Dim sVar, VarName As String
        Dim vLen As Integer

        sVar = tok.Substring(4)
        sVar = sVar.Trim()

        If sVar.Length = 0 Then sVar = Alpha

        ' Level 1 is stored into the named array, or Alpha, at its current index. The last
        ' character of the command name moves that index up, down, or leaves it.
        vLen = sComName.Length
        Dim d As Double = Stack(X_STACK_REG)
        VarName = sComName.Substring((vLen - 1), 1)
        Select Case VarName
            Case "+"
                objVarArrs.StoreIncIndex(sVar, d)
            Case "-"
                objVarArrs.StoreDecIndex(sVar, d)
            Case Else
                objVarArrs.StoreKeepIndex(sVar, d)
        End Select
        Return
    End Sub

    Protected Sub fxRRCLcom(ByVal tok As String, ByVal sComName As String)
        Dim sVar, VarName As String
        Dim iIndex, vLen As Integer

        sVar = tok.Substring(sComName.Length)
        sVar = sVar.Trim()
        ' Recall takes its index from level 1, since no value is being stored.
        If sVar.Length = 0 Then
            sVar = Alpha
            iIndex = Fix(Stack(X_STACK_REG))
        Else
            Dim pieces() As String = tok.Split(New Char() {" "c})
            vLen = pieces.Length - 1
            If vLen = 1 Then
                If IsNumeric(pieces(1)) Then
                    sVar = Alpha
                    iIndex = ParseInt(pieces(1))
                Else
                    sVar = pieces(1)
                    iIndex = Fix(Stack(X_STACK_REG))
                End If
            Else
                If IsNumeric(pieces(2)) Then
                    sVar = pieces(1)
                    iIndex = ParseInt(pieces(2))
                Else
                    sErrMessage = "Error in command " + sComName
                    Return
                End If
            End If
        End If

        If sVar.Length > 0 Then
            Dim Hold As Double
            Hold = objVarArrs.Recall(sVar, iIndex)
            vLen = sComName.Length
            VarName = sComName.Substring((vLen - 1), 1)
            ' The arithmetic forms combine with level 1 in place, and only the plain form pushes.
            ' When the index came from level 1, the arithmetic forms combine with that index.
            Select Case VarName
                Case "+"
                    Stack(X_STACK_REG) += Hold
                Case "-"
                    Stack(X_STACK_REG) -= Hold
                Case "*"
                    Stack(X_STACK_REG) *= Hold
                Case "/"
                    If Hold <> 0 Then
                        Stack(X_STACK_REG) /= Hold
                    Else
                        sErrMessage = "Divide-by-zero error in RRCL/"
                    End If
                Case Else
                    Enter(Hold)
            End Select
        Else
            sErrMessage = "Missing variable name for " + sComName + " command"
        End If

        Return
    End Sub

    Protected Sub fxRRCLUpdateIndex(ByVal tok As String, ByVal sComName As String)
        Dim sVar, VarName As String

        Dim vLen As Integer
        sVar = tok.Substring(4)
        sVar = sVar.Trim()
        If sVar.Length = 0 Then sVar = Alpha

        Dim Hold As Double

        vLen = sComName.Length
        VarName = sComName.Substring((vLen - 1), 1)
        Select Case VarName
            Case "+"
                Hold = objVarArrs.RecallIncIndex(sVar)
            Case "-"
                Hold = objVarArrs.RecallDecIndex(sVar)
            Case Else
                Hold = objVarArrs.RecallKeepIndex(sVar)
        End Select
        ' Level 1 is overwritten rather than pushed.
        Stack(X_STACK_REG) = Hold

        Return
    End Sub
#Region "Save and retrieve statistical registers"
    'Subroutine to save statistical registers and regression results if any.
    'All variables are saved in order and can be restored in that order with 
    'the GETSTAT command.
    Protected Sub SaveStatRegisters(ByVal sFilename As String)

        Dim myWriter As System.IO.StreamWriter
        Try
            ' File layout, one value per line: count, ΣX, ΣX², ΣY, ΣY², ΣXY, then 1 or 0 for the
            ' regression flag. GETSTAT and MERGESTAT read this same order.
            myWriter = New System.IO.StreamWriter(sFilename)
            myWriter.WriteLine(StatCount)
            myWriter.WriteLine(SumX)
            myWriter.WriteLine(SumX2)
            myWriter.WriteLine(SumY)
            myWriter.WriteLine(SumY2)
            myWriter.WriteLine(SumXY)
            ' Only the flag is written, not any regression coefficients.
            myWriter.WriteLine(If(bHaveRegressionResults, "1", "0"))
            myWriter.Close()
        Catch
            sErrMessage = "Cannot create file " + sFilename + " In SAVESTAT command"

        End Try

        Return

    End Sub

    'Subroutine to get statistical registers and regression results from a
    'file with one value per line, in order.
    Protected Sub GetStatRegisters(ByVal sFilename As String)
        Dim objReader As System.IO.StreamReader
        Dim Filine As String
        If My.Computer.FileSystem.FileExists(sFilename) Then
            objReader = New System.IO.StreamReader(sFilename)

            ' Registers are replaced one at a time, so a failure partway leaves earlier ones
            ' loaded and later ones unchanged. A missing last line makes StartsWith fail and is
            ' reported the same way.
            Try
                'get the variables in order
                Filine = objReader.ReadLine()
                StatCount = ParseInt(Filine)

                Filine = objReader.ReadLine()
                SumX = ParseDbl(Filine)

                Filine = objReader.ReadLine()
                SumX2 = ParseDbl(Filine)

                Filine = objReader.ReadLine()
                SumY = ParseDbl(Filine)

                Filine = objReader.ReadLine()
                SumY2 = ParseDbl(Filine)

                Filine = objReader.ReadLine()
                SumXY = ParseDbl(Filine)

                Filine = objReader.ReadLine()
                ' Any line starting with "1" counts as true.
                bHaveRegressionResults = Filine.StartsWith("1")

                objReader.Close()

            Catch
                objReader.Close()
                sErrMessage = "Error reading numbers from file " + sFilename + " In GETSTAT command"
            End Try
        Else
            sErrMessage = "Cannot open file " + sFilename + " In GETSTAT command"
        End If

        Return
    End Sub

    'Subroutine to get statistical registers from a file with one value
    'per line, in order, and merge them with the current values.
    Protected Sub MergeStatRegisters(ByVal sFilename As String)
        Dim objReader As System.IO.StreamReader
        Dim Filine As String

        If My.Computer.FileSystem.FileExists(sFilename) Then
            objReader = New System.IO.StreamReader(sFilename)

            Try
                'get the variables in order
                Filine = objReader.ReadLine()
                ' The registers are plain sums, so adding those of two files gives the registers
                ' of the combined data.
                StatCount += ParseInt(Filine)

                Filine = objReader.ReadLine()
                SumX += ParseDbl(Filine)

                Filine = objReader.ReadLine()
                SumX2 += ParseDbl(Filine)

                Filine = objReader.ReadLine()
                SumY += ParseDbl(Filine)

                Filine = objReader.ReadLine()
                SumY2 += ParseDbl(Filine)

                Filine = objReader.ReadLine()
                SumXY += ParseDbl(Filine)

                ' The merged sums match no earlier fit, so regression results are marked absent.
                ' The flag line in the file is not read.
                bHaveRegressionResults = False

                objReader.Close()

            Catch
                objReader.Close()
                sErrMessage = "Error reading numbers from file " + sFilename + " In MERGESTAT command"
            End Try
        Else
            sErrMessage = "Cannot open file " + sFilename + " In MERGESTAT command"

        End If

        Return
    End Sub
#End Region

    'Execute a program by selecting the label's number within
    'the array.
    Public Sub ExecProgramByLabelNumber()
        Dim LblNum As Integer

        ' The prompt repeats until the entry lies within 0 to LblsCount. Input that does not parse
        ' becomes -1 and is asked for again.
        Do
            ShowLabels()
            Console.WriteLine("------------------------------------------")
            Console.Write("Select label by number: ")
            Dim sln As String = Console.ReadLine()
            If sln Is Nothing Then Return
            Try
                ' The value is parsed as a Double and converted to Integer, which rounds halves to
                ' even: 2.5 selects 2.
                LblNum = CDbl(sln)
            Catch
                LblNum = -1
            End Try
        Loop Until LblNum >= 0 And LblNum <= LblsCount

        ExecProgram(sLbls(LblNum))

    End Sub
End Class
