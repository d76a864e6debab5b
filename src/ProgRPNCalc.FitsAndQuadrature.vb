Option Strict On
Imports System.Console

Partial Public Class ProgRPNCalc
    Inherits RPNCalc




    ''' <summary>
    ''' Fits ln y = B0 + a*ln x1 + b*ln x2 to a type-3 block at address Stack(1). The block holds
    ''' the type, then N, then N triples (x1, x2, y). The power-law multiplier is e^B0.
    ''' </summary>
    Private Sub ExecPowerMLR()
        'LEAST SQUARE POWER FIT FOR y=m*x1^m1*x2^m2

        'get address of current array
        Dim TblAddr As Integer
        ' Fix truncates before CInt, so 12.7 addresses 12 rather than rounding to 13.
        TblAddr = CInt(Fix(Stack(X_STACK_REG)))

        Dim DataType As Integer
        DataType = CInt(GetMem(TblAddr))
        If DataType <> 3 Then
            sErrMessage = "Wrong data block type in POWERMLR command"
            Exit Sub
        End If


        Dim N As Integer
        N = CInt(Fix(GetMem(TblAddr + 1)))

        Dim DataAddr As Integer
        ' Record i starts at TblAddr+2+3*(i-1). TblAddr=100, N=2 uses cells 102-104 and 105-107.
        DataAddr = TblAddr + 2

        Dim a, b, y As Double

        Dim SumLnX1, SumLnX1Sq, SumLnX2, SumLnX2Sq, SumLnX1LnX2 As Double
        Dim SumLnY, SumLnYSq, SumLnX1LnY, SumLnX2LnY As Double

        SumLnX1 = 0 : SumLnX1Sq = 0 : SumLnX2 = 0 : SumLnX2Sq = 0 : SumLnX1LnX2 = 0
        SumLnY = 0 : SumLnYSq = 0 : SumLnX1LnY = 0 : SumLnX2LnY = 0


        Dim i As Integer

        Try

            For i = 1 To N
                ' Math.Log gives NaN or -Infinity for nonpositive values without throwing, so such
                ' data reach the results instead of the Catch.
                a = Math.Log(GetMem(DataAddr)) : b = Math.Log(GetMem(DataAddr + 1)) : y = Math.Log(GetMem(DataAddr + 2))

                DataAddr += 3

                SumLnX1 += a
                SumLnX1Sq += a * a
                SumLnX2 += b
                SumLnX2Sq += b * b
                SumLnX1LnX2 += (a * b)
                SumLnY += y
                SumLnYSq += (y * y)
                SumLnX1LnY += (a * y)
                SumLnX2LnY += (b * y)
            Next

            Dim den1, den2, den3 As Double

            den1 = N * SumLnX1Sq - SumLnX1 * SumLnX1
            den2 = N * SumLnX2Sq - SumLnX2 * SumLnX2
            den3 = N * SumLnYSq - SumLnY * SumLnY

            Dim D, DAB, DAC, DBC, Db1, Db2 As Double

            D = N * SumLnX1Sq - (SumLnX1 * SumLnX1)
            DAB = (N * SumLnX1LnX2) - (SumLnX1 * SumLnX2)
            DAC = (N * SumLnX1LnY) - (SumLnX1 * SumLnY)
            DBC = (N * SumLnX2LnY) - (SumLnX2 * SumLnY)
            Db1 = D * DBC
            Db2 = DAC * DAB
            b = (Db1 - Db2) / ((D * ((N * SumLnX2Sq) - (SumLnX2 * SumLnX2))) - Sqr(DAB))
            ' a uses b, so b must be computed first.
            a = ((N * SumLnX1LnY) - (SumLnX1 * SumLnY) - (b * DAB)) / D

            Dim AVERLNY, B0, R2Num, R2Den, R2 As Double
            B0 = (SumLnY - a * SumLnX1 - b * SumLnX2) / N
            AVERLNY = Sqr(SumLnY) / N
            R2Num = B0 * SumLnY + a * SumLnX1LnY + b * SumLnX2LnY - AVERLNY
            R2Den = SumLnYSq - AVERLNY
            R2 = R2Num / R2Den

            ' The backup and the stack writes come after all arithmetic, so an exception earlier
            ' leaves both untouched.
            BackupStack()

            Stack(T_STACK_REG) = R2 ' norm R-squared
            Stack(Z_STACK_REG) = B0 'Y-intercept
            Stack(Y_STACK_REG) = b 'slope of X2
            Stack(X_STACK_REG) = a 'slope of X1

        Catch
            sErrMessage = "Math error in POWERMLR command"

        End Try

    End Sub


    ''' <summary>
    ''' Fits y = c + a*x + b*x^2 to a type-2 block of (x, y) pairs, using the two-variable formulas
    ''' with x and x^2 as the variables.
    ''' </summary>
    Private Sub ExecQuadFit()
        'LEAST SQUARE QUADRATIC FIT WITH X AND Y COLUMNS

        'get address of current array
        Dim TblAddr As Integer
        TblAddr = CInt(Fix(Stack(X_STACK_REG)))

        Dim DataType As Integer
        DataType = CInt(GetMem(TblAddr))
        If DataType <> 2 Then       'check that data are of x and y type
            sErrMessage = "Wrong data block type in QUADFIT command"
            Exit Sub
        End If


        Dim N As Integer
        N = CInt(Fix(GetMem(TblAddr + 1)))

        Dim DataAddr As Integer
        DataAddr = TblAddr + 2

        Dim x, y As Double

        Dim SumX1, SumX1Sq, SumX2, SumX2Sq, SumX1X2 As Double
        Dim SumY, SumYSq, SumX1Y, SumX2Y As Double

        SumX1 = 0 : SumX1Sq = 0 : SumX2 = 0 : SumX2Sq = 0 : SumX1X2 = 0
        SumY = 0 : SumYSq = 0 : SumX1Y = 0 : SumX2Y = 0

        Dim i As Integer

        Dim x1sq As Double

        Try

            For i = 1 To N
                x = GetMem(DataAddr) : x1sq = x * x : y = GetMem(DataAddr + 1)

                DataAddr += 2

                SumX1 += x
                SumX1Sq += x * x
                SumX2 += x1sq
                SumX2Sq += x1sq * x1sq
                SumX1X2 += (x * x1sq)
                SumY += y
                SumYSq += (y * y)
                SumX1Y += (x * y)
                SumX2Y += (x1sq * y)
            Next

            Dim den1, den2, den3 As Double

            den1 = N * SumX1Sq - SumX1 * SumX1
            den2 = N * SumX2Sq - SumX2 * SumX2
            den3 = N * SumYSq - SumY * SumY

            Dim D, DAB, DAC, DBC, Db1, Db2, a, b, c As Double

            D = N * SumX1Sq - (SumX1 * SumX1)
            DAB = (N * SumX1X2) - (SumX1 * SumX2)
            DAC = (N * SumX1Y) - (SumX1 * SumY)
            DBC = (N * SumX2Y) - (SumX2 * SumY)
            Db1 = D * DBC
            Db2 = DAC * DAB
            b = (Db1 - Db2) / ((D * ((N * SumX2Sq) - (SumX2 * SumX2))) - Sqr(DAB))
            a = ((N * SumX1Y) - (SumX1 * SumY) - (b * DAB)) / D

            ' For points (0,1), (1,2), (2,5) with a=0 and b=1: c = (8-0-5)/3 = 1.
            c = (SumY - a * SumX1 - b * SumX2) / N

            Dim AVERY, R2Num, R2Den, R2 As Double
            AVERY = Sqr(SumY) / N
            R2Num = c * SumY + a * SumX1Y + b * SumX2Y - AVERY
            R2Den = SumYSq - AVERY
            R2 = R2Num / R2Den

            BackupStack()

            Stack(T_STACK_REG) = R2
            Stack(Z_STACK_REG) = c
            Stack(Y_STACK_REG) = b
            Stack(X_STACK_REG) = a

        Catch
            sErrMessage = "Math error in QUADFIT command"
        End Try

    End Sub

    ''' <summary>
    ''' Runs Alpha through this class's Calc, so "GSB label" runs a label. The result is pushed only
    ''' when no error message was set, after a backup.
    ''' </summary>
    Private Sub ExecAlphaSub()
        Dim Res As Double
        Res = Calc(Alpha)
        If GetErrMessage() = "" Then            'calculation was successful, update the stack
            BackupStack()
            [Enter](Res)
        End If
    End Sub

    ''' <summary>
    ''' "GSB label" runs the labelled subprogram and returns whatever it leaves in Stack(1). Any
    ''' other text goes to the base Calc.
    ''' </summary>
    Private Function Calc(ByVal S As String) As Double
        'extend the base Calc function with the GSB <label> command in Alpha register

        S = S.ToUpper

        Dim Words As String()
        Words = S.Split(" "c)

        If Words(0) = "GSB" Then
            Dim LblN As Integer
            LblN = FindLbl(Words(1))
            ' Only a positive index is treated as a found label.
            If LblN > 0 Then
                'save program counter before leaving the main program
                Dim SavedPrgmPtr As Integer
                ' ExecProgram moves PrgmPtr and starts afresh, so the caller's line, return
                ' addresses, flags, error handler line and stack display are saved and restored;
                ' the called label prints no stack, and its closing RTN does not stop the caller.
                SavedPrgmPtr = PrgmPtr
                Dim SavedRtnCount As Integer = RtnCount, SavedShowStack As Boolean = bShowStack, SavedErrLine As Integer = ErrHandlingLine
                Dim SavedRtnPtrs = CType(RtnPtrs.Clone(), Integer()), SavedFlags = CType(Flags.Clone(), Boolean())
                bShowStack = False

                ExecProgram(sLbls(LblN))

                'return program counter at the main program
                PrgmPtr = SavedPrgmPtr
                RtnCount = SavedRtnCount : RtnPtrs = SavedRtnPtrs : Flags = SavedFlags : ErrHandlingLine = SavedErrLine
                bShowStack = SavedShowStack : bStop = False

                Return Stack(X_STACK_REG)
            Else
                sErrMessage = "Label " & Words(1) & " in Alpha register was not found by method Calc()"
                Return 0
            End If
        Else
            'just assume a function name without arguments
            Return MyBase.Calc(S)
        End If


    End Function


    ''' <summary>
    ''' Recurrence (i+1)P_{i+1} = (2i+1)x*P_i - i*P_{i-1}. P_2(0.5) = (1.5*0.5-1)/2 = -0.125.
    ''' </summary>
    Private Function LegendrePoly(ByVal X As Double, ByVal Order As Integer) As Double
        Dim y0 As Double = 1
        Dim y1, y2 As Double

        If Order = 0 Then
            Return y0 'pol = 1
        End If

        y1 = X
        If Order = 1 Then
            Return y1 'pol = y1
        End If

        'compute the polynomial recursively
        Dim i As Integer
        For i = 1 To Order - 1
            y2 = ((2 * i + 1) * X * y1 - i * y0) / (i + 1)    'recursion formula
            y0 = y1
            y1 = y2
        Next

        Return y2
    End Function

    Public Function LegendrePolyDeriv(ByVal X As Double, ByVal Order As Integer) As Double
        Dim h As Double
        ' Central-difference step scaled by |X|. X=0.5 gives h=0.0015.
        h = 0.001 * (1 + Math.Abs(X))
        Return (LegendrePoly(X + h, Order) - LegendrePoly(X - h, Order)) / 2 / h
    End Function


    ''' <summary>
    ''' Requires X&gt;0. Fix truncates toward zero, so values below 1 need one extra decrement. For
    ''' 0.1234, log10 is -0.91, Fix gives 0, then -1 gives 0.1.
    ''' </summary>
    Private Function NormalizeFloor(ByVal X As Double) As Double
        'compute the floor of X normalized to the decade of its order :
        '1234 -> 1000 , 0.1234 -> 0.1

        Dim NegSign As Boolean
        NegSign = X < 1.0#
        X = Math.Log(X) / Math.Log(10)

        X = Fix(X)
        If NegSign Then X -= 1
        'just return 10^X
        Return 10 ^ X

    End Function

    ''' <summary>
    ''' Integrates the Alpha expression over [A,B]. Inputs: Stack(1)=A, Stack(2)=B, Stack(3)=order,
    ''' Stack(4)=Newton tolerance. Each x is placed in Stack(1) before evaluation. Legendre roots
    ''' are scanned from 0 upwards, and every positive root also gives its mirror.
    ''' </summary>
    Private Sub fxGaussLegendreQuadrature()
        'implementation of the algorithm taken from 
        'http://www.efunda.com/math/num_integration/findgausslegendre.cfm

        'N0 : prerecursion
        BackupStack()
        bShowStack = False

        ' All inputs are copied to locals before any evaluation, because the integrand overwrites
        ' Stack(1) and may change the rest of the stack.
        Dim epsilon As Double
        epsilon = Stack(T_STACK_REG)
        Dim Order As Integer
        Order = CInt(Fix(Stack(Z_STACK_REG)))
        Dim A, B As Double
        A = Stack(X_STACK_REG)
        B = Stack(Y_STACK_REG)

        Dim dXmax, MaxPtsPerInterval As Double
        ' The roots of P_n lie in (-1, 1), so the scan step is a power of ten near 2/(100*Order),
        ' whatever [A,B] is. Order=5 gives 0.004, which becomes 0.001. Two roots inside one step
        ' cancel the sign change and are missed.
        dXmax = NormalizeFloor(2 / 100 / Order)
        MaxPtsPerInterval = 1000

        Dim X0, X1, Xi, XX, Temp, Integral, Fa, Fx As Double

        'swap A and B if in reverse order
        If A > B Then
            X0 = A
            A = B
            B = X0
        End If

        Try
            Dim NewN, iNewtonIters As Integer
            NewN = Order
            Integral = 0.0        'result

            X1 = 0.0
            ' Odd orders have a root at 0. It has no mirror, so it is counted and weighted once.
            Fa = LegendrePoly(X1, Order)
            If Math.Abs(Fa) < 0.000001 Then    'a is a root
                NewN -= 1
                XX = X1
                ' Gauss-Legendre weight 2/((1-x^2)*P_n'(x)^2). For order 1 at x=0 this is 2.
                Temp = 2 / (1 - XX * XX) / (LegendrePolyDeriv(XX, Order) ^ 2)
                Xi = (B - A) * XX / 2 + (A + B) / 2
                Stack(X_STACK_REG) = Xi
                Fx = Calc(Alpha)
                Integral += (Temp * Fx)
            End If

            Do
                X0 = X1          'N1
                Temp = Fa       'N2
                X1 += dXmax        'N3
                Fa = LegendrePoly(X1, Order)      'N4
                If Temp * Fa < 0.0 Then

                    'N7 : find the root of P(x)
                    XX = (X0 + X1) / 2 'initial guess

                    'start Newton-Raphson root finding iterations to find the root of the orthogonal polynomial from initial guess
                    iNewtonIters = 0
                    Do
                        iNewtonIters += 1
                        Temp = LegendrePoly(XX, Order) / LegendrePolyDeriv(XX, Order)
                        XX -= Temp
                    Loop Until (Math.Abs(Temp) <= epsilon Or iNewtonIters > 1000)
                    'end Newton-Raphson root solver

                    NewN -= 2              'N8: update N
                    Temp = 2 / (1 - XX * XX) / (LegendrePolyDeriv(XX, Order) ^ 2) 'the weight factor

                    'N9: evaluate the function in the interval (-xroot, +xroot)
                    Xi = (B - A) * XX / 2 + (A + B) / 2
                    Stack(X_STACK_REG) = Xi
                    Fx = Calc(Alpha)
                    Integral += (Temp * Fx)

                    Xi = (A - B) * XX / 2 + (A + B) / 2
                    Stack(X_STACK_REG) = Xi
                    Fx = Calc(Alpha)
                    Integral += (Temp * Fx)

                End If 'N10
            Loop Until (NewN = 0 Or X0 > MaxPtsPerInterval) 'N5, N6
            ' NewN reaches 0 only when exactly Order nodes were found. Otherwise the result is 0
            ' and sErrMessage is left unset.
            If NewN = 0 Then 'N11
                ' (B-A)/2 is the scale factor of the mapping to [A,B].
                Stack(X_STACK_REG) = (B - A) / 2 * Integral
            Else
                WriteLine("Error in Gauss-Legendre quadrature calcations.")
                Stack(X_STACK_REG) = 0
            End If

        Catch
            sErrMessage = "Runtime math error in the GAUSSLEGQUAD command"
        End Try

        bShowStack = True

    End Sub




    ''' <summary>
    ''' Recurrence (i+1)L_{i+1} = (2i+1-x)L_i - i*L_{i-1}. L_2(1) = (2*0 - 1)/2 = -0.5.
    ''' </summary>
    Private Function LaguerrePoly(ByVal X As Double, ByVal Order As Integer) As Double
        Dim y0 As Double = 1
        Dim y1, y2 As Double

        If Order = 0 Then
            Return y0 'pol = 1
        End If

        y1 = 1 - X
        If Order = 1 Then
            Return y1 'pol = y1
        End If

        'compute the polynomial recursively
        Dim i As Integer
        For i = 1 To Order - 1
            y2 = ((2 * i + 1 - X) * y1 - i * y0) / (i + 1)    'recursion formula
            y0 = y1
            y1 = y2
        Next

        Return y2
    End Function

    ''' <summary>
    ''' Approximates the integral over [0,inf) of e^-x*f(x), where f is the Alpha expression.
    ''' Inputs: Stack(1)=order, Stack(2)=scan step, Stack(3)=root tolerance. Laguerre roots are all
    ''' positive, so each root is one node.
    ''' </summary>
    Private Sub fxGaussLaguerreQuadrature()
        'implementation of the algorithm taken from 
        'http://www.efunda.com/math/num_integration/findgausslaguerre.cfm

        Dim Fa, Fx, epsilon2, Integral, XX, Temp, Temp2 As Double
        Dim X0, X1 As Double
        Dim NewN, Order As Integer

        Dim epsilon1, [step], maxPointsPerInterval As Double

        maxPointsPerInterval = 1000



        epsilon1 = Stack(Z_STACK_REG)
        [step] = Stack(Y_STACK_REG)

        Order = CInt(Fix(Stack(X_STACK_REG)))

        Try
            Dim iNewtonIters As Integer

            NewN = Order
            Integral = 0.0  'result

            X1 = 0.0
            Fa = LaguerrePoly(X1, Order)

            Do
                X0 = X1   'N1
                Temp = Fa    'N2
                X1 += [step]     'N3
                Fa = LaguerrePoly(X1, Order) 'N4

                If Temp * Fa < 0 Then
                    'N7: find the root of PolyN(x) between x0 and x1
                    'Starting iterations: We have index at X0 and X1
                    'To find the root from this interval
                    XX = (X0 + X1) / 2 'initial guess

                    'start Newton-Raphson root finding iterations to find
                    'the root of the orthogonal polynomial from initial guess
                    iNewtonIters = 0
                    Do


                        iNewtonIters += 1
                        ' Newton uses a central-difference derivative with a step that grows with
                        ' |x|. At XX=1 the step is 0.002.
                        epsilon2 = 0.001 * (1 + Math.Abs(XX))
                        Temp = 2 * epsilon2 * LaguerrePoly(XX, Order) / (LaguerrePoly(XX + epsilon2, Order) - LaguerrePoly(XX - epsilon2, Order))
                        XX -= Temp
                    Loop Until (Math.Abs(Temp) <= epsilon1 Or iNewtonIters > 1000)
                    'end Newton-Raphson root solver

                    NewN -= 1              'N8: update N
                    ' Weight x/((n+1)^2*L_{n+1}(x)^2). For order 1 the root is 1 and L_2(1) =
                    ' -0.5, so the weight is 1/4/0.25 = 1.
                    Temp2 = XX / (Order + 1) ^ 2 / LaguerrePoly(XX, Order + 1) ^ 2 'the weight factor

                    'N9:
                    Stack(X_STACK_REG) = XX
                    Fx = Calc(Alpha)
                    Integral += (Temp2 * Fx)
                End If


            Loop Until (NewN = 0 Or X0 > maxPointsPerInterval) 'N5, N6

            If NewN = 0 Then 'N9
                Stack(X_STACK_REG) = Integral
            Else
                WriteLine("Error in Gauss-Laguerre quadrature calcations.")
                Stack(X_STACK_REG) = 0
            End If

        Catch
            sErrMessage = "Runtime math error in the GAUSSLAGQUAD command"
        End Try

        bShowStack = True

    End Sub


    ''' <summary>
    ''' Returns 1 for N&lt;=1, including negative N. The Double result becomes Infinity above 170!.
    ''' </summary>
    Private Function Factorial(ByVal N As Integer) As Double
        Dim Res As Double = 1
        Do While N > 1
            Res *= N
            N -= 1
        Loop
        Return Res
    End Function


    ''' <summary>
    ''' Recurrence H_{i+1} = 2x*H_i - 2i*H_{i-1}. H_2(1) = 4 - 2 = 2.
    ''' </summary>
    Private Function HermitePoly(ByVal X As Double, ByVal Order As Integer) As Double
        Dim y0 As Double = 1
        Dim y1, y2 As Double

        If Order = 0 Then
            Return y0 'pol = 1
        End If

        y1 = 2 * X
        If Order = 1 Then
            Return y1 'pol = y1
        End If

        'compute the polynomial recursively
        Dim i As Integer
        For i = 1 To Order - 1
            y2 = 2 * X * y1 - 2 * i * y0    'recursion formula
            y0 = y1
            y1 = y2
        Next

        Return y2
    End Function


    ''' <summary>
    ''' Approximates the integral over the real line of e^(-x^2)*f(x). Inputs: Stack(1)=order,
    ''' Stack(2)=scan step, Stack(3)=root tolerance. Roots are symmetric, so each positive root
    ''' gives nodes at +x and -x.
    ''' </summary>
    Private Sub fxGaussHermiteQuadrature()
        'implementation of the algorithm taken from 
        'http://www.efunda.com/math/num_integration/findgausslaguerre.cfm

        Dim Fa, Fx, epsilon2, Integral, XX, Temp As Double
        Dim X0, X1 As Double
        Dim NewN, Order As Integer

        Dim rootTolerance, [step] As Double

        Dim maxPointsPerInterval As Double = 1000
        Dim SqrtPI As Double = Math.Sqrt(Math.PI)

        'get parameters from the stack
        rootTolerance = Stack(Z_STACK_REG)
        [step] = Stack(Y_STACK_REG)
        Order = CInt(Fix(Stack(X_STACK_REG)))

        Try
            Dim iNewtonIters As Integer

            NewN = Order
            Integral = 0.0  'result

            X1 = 0.0
            Fa = HermitePoly(X1, Order)

            'if n is an odd number, x=0 is a solution
            If Math.Abs(Fa) < 0.000001 Then
                NewN -= 1
                XX = X1

                ' Weight 2^(n-1)*n!*sqrt(pi)/(n^2*H_{n-1}(x)^2). For order 1 at x=0 this is
                ' sqrt(pi).
                Temp = (2 ^ (Order - 1)) * Factorial(Order) * SqrtPI / Order ^ 2 / HermitePoly(XX, Order - 1) ^ 2
                Stack(X_STACK_REG) = 0
                Fx = Calc(Alpha)
                Integral += (Temp * Fx)
            End If

            Do
                X0 = X1   'N1
                Temp = Fa    'N2
                X1 += [step]     'N3
                Fa = HermitePoly(X1, Order) 'N4

                If Temp * Fa < 0 Then
                    'N7: find the root of PolyN(x) between x0 and x1
                    'Starting iterations: We have index at X0 and X1
                    'To find the root from this interval
                    XX = (X0 + X1) / 2 'initial guess

                    'start Newton-Raphson root finding iterations to find
                    'the root of the orthogonal polynomial from initial guess
                    iNewtonIters = 0
                    Do


                        iNewtonIters += 1
                        epsilon2 = 0.001 * (1 + Math.Abs(XX))
                        Temp = 2 * epsilon2 * HermitePoly(XX, Order) / (HermitePoly(XX + epsilon2, Order) - HermitePoly(XX - epsilon2, Order))
                        XX -= Temp
                    Loop Until (Math.Abs(Temp) <= rootTolerance Or iNewtonIters > 1000)
                    'end Newton-Raphson root solver

                    NewN -= 2              'N8: update N
                    Temp = (2 ^ (Order - 1)) * Factorial(Order) * SqrtPI / Order ^ 2 / HermitePoly(XX, Order - 1) ^ 2 'the weight factor

                    'N9:
                    'evaluate the function on both sides of a root
                    'the Gauss-Hermite formula contains a 1/H^2(n-1,xi)-like factor
                    'which may apparently lead to division by zero. However, it can be proven
                    'that, when the x-values are the roots of H(n,x), then H(n-1,x) != 0
                    'sufficiently far from x=0 (e.g., |x|>0.5)
                    Stack(X_STACK_REG) = XX
                    Fx = Calc(Alpha)
                    Integral += (Temp * Fx)

                    XX = -XX
                    Stack(X_STACK_REG) = XX
                    Fx = Calc(Alpha)
                    Integral += (Temp * Fx)


                End If


            Loop Until (NewN = 0 Or X0 > maxPointsPerInterval) 'N5, N6

            If NewN = 0 Then 'N9
                Stack(X_STACK_REG) = Integral
            Else
                WriteLine("Error in Gauss-Hermite quadrature calcations.")
                Stack(X_STACK_REG) = 0
            End If

        Catch
            sErrMessage = "Runtime math error in the GAUSSHERQUAD command"
        End Try

        bShowStack = True


    End Sub


    ''' <summary>
    ''' Gauss-Chebyshev nodes cos((2i-1)*pi/(2n)) with weight pi/n. Multiplying by sqrt(1-t^2)
    ''' cancels the Chebyshev weight, so the sum approximates the plain integral of the Alpha
    ''' expression over [A,B]. For n=2 the nodes are +-0.7071 and each factor is sqrt(0.5).
    ''' </summary>
    Private Sub fxGaussChebyshevQuadrature()
        Dim i, Order As Integer

        Order = CInt(Fix(Stack(Z_STACK_REG)))
        ' A, B and Order are read before the loop because Stack(1) is overwritten at every node.
        Dim A As Double = Stack(X_STACK_REG)
        Dim B As Double = Stack(Y_STACK_REG)

        Dim t, tt, xi, BminusA_over2, BplusA_over2, alpha_over2 As Double, sum As Double = 0.0
        Try
            t = Math.PI / Order
            BminusA_over2 = (B - A) / 2
            BplusA_over2 = (B + A) / 2
            alpha_over2 = Math.PI / 2 / Order
            For i = 1 To Order
                tt = Math.Cos((2 * i - 1) * alpha_over2)
                xi = BminusA_over2 * tt + BplusA_over2
                Stack(X_STACK_REG) = xi
                sum += Calc(Alpha) * Math.Sqrt(1 - tt * tt)
            Next
            Stack(X_STACK_REG) = BminusA_over2 * t * sum
        Catch
            sErrMessage = "Runtime math error in the GAUSSCHEBQUAD command"
        End Try

        bShowStack = True


    End Sub

    ''' <summary>
    ''' Newton iteration on the polynomial given by coefficients b(1..m+1), evaluated by a
    ''' three-term backward sum. x is updated in place. Once converged, w is set from coeff2.
    ''' Returns False on exception or after 50 steps without convergence.
    ''' </summary>
    Private Function abwe1(ByVal n As Integer, ByVal m As Integer, ByVal toler As Double, ByVal coeff2 As Double, ByVal even As Boolean, ByRef b() As Double, ByRef x As Double, ByRef w As Double) As Boolean
        Try
            Const maxiter As Integer = 50

            ' compute weight function and abscissa using cubically convergent
            ' newton's method for legendre polynomials and changes of variable
            ' for other jacobi polynomials.

            Dim k As Integer, niter As Integer, i As Integer
            Dim nm1 As Double, sum1 As Double, sum2 As Double, sum3 As Double, sum4 As Double, x2 As Double,
                t1 As Double, t3 As Double, r As Double, y As Double, dy As Double, delta As Double, iflag As Double

            'initialize iteration counter and convergence flag.
            If (x = 0.0) Then
                iflag = 1.0
            Else
                iflag = 0.0
            End If
            niter = 1
            Do
                sum2 = 0.0
                sum3 = b(m + 1)
                x2 = 4.0 * x * x - 2.0
                sum4 = 0.0
                If (even) Then
                    nm1 = m + m + 1
                    sum1 = nm1 * b(m + 1)
                    r = 2.0
                Else
                    nm1 = m + 1
                    sum1 = 0.0
                    r = 1.0
                End If
                For i = 1 To m
                    nm1 = nm1 - r
                    ' accumulate sums required for p(n), p'(n) and p"(n).
                    k = m - i + 1
                    t1 = sum2
                    sum2 = sum3
                    t3 = sum4
                    sum4 = sum1
                    sum3 = x2 * sum2 - t1 + b(k)
                    If (Not even) Then k = k + 1
                    sum1 = x2 * sum4 - t3 + nm1 * b(k)
                Next

                If (even) Then
                    y = x * (sum3 - sum2)
                    dy = sum1 + sum4
                Else
                    y = (sum3 - t1) / 2.0
                    dy = 4.0 * x * sum1
                End If

                'newton iteration .
                delta = y / dy
                x = x - delta
                ' The flag is set one pass after |delta| first drops below toler, so one more step
                ' is usually taken after convergence.
                If (iflag = 1.0) Then
                    Exit Do
                End If
                If (Math.Abs(delta) <= toler) Then iflag = 1.0
                niter = niter + 1
            Loop While niter <= maxiter

            If Not (iflag = 1.0) Then
                Return False
            End If

            ' convergence of polynomial's root achieved,
            'compute weight
            t3 = 1.0
            sum4 = x
            sum1 = x
            nm1 = 0.0
            ' This is the Legendre recurrence, so sum1 ends as P_n(x), which is x for n=1. For
            ' x=0.5, n=2 it is (3*0.25-1)/2 = -0.125.
            For i = 2 To n
                nm1 = nm1 + 1.0
                sum1 = ((2.0 * nm1 + 1.0) * x * sum4 - nm1 * t3) / (nm1 + 1.0)
                t3 = sum4
                sum4 = sum1
            Next
            w = coeff2 / (dy * sum1)
        Catch
            Return False

        End Try
        Return True
    End Function


    ''' <summary>
    ''' Newton iteration on a Gauss-Legendre node. y1 is P_n(x), y2 is P_n'(x) from the paired
    ''' recurrences, and sum1 ends as P_{n-1}(x). w2 is the Gauss weight and w1 the Kronrod weight
    ''' at the same node.
    ''' </summary>
    Private Function abwe2(ByVal n As Integer, ByVal m As Integer, ByVal toler As Double, ByVal coeff2 As Double, ByVal even As Boolean, ByRef b() As Double, ByRef x As Double, ByRef w1 As Double, ByRef w2 As Double) As Boolean
        Const maxiter As Integer = 50
        Dim niter As Integer, i As Integer, j As Integer, sum1 As Double, sum2 As Double, sum3 As Double, sum4 As Double, sumb As Double, t1 As Double, y1 As Double, y2 As Double, delta As Double, iflag As Double, fn As Double
        ' newton's method is used, to compute the abscissa.  it is believed
        ' that adequate initial estimates of the abscissa are given.  a
        'combination of hull-mathon-sack's method and tricomi's method.
        ' (for details consult 'a numerical calculation of integrals involving
        'complex bessel functions', mathematics of computation, vol 29, no 129,
        'jan., 1975, pp. 147-154.
        ' j. r. hull, c. m. mathon, and r. d. sack, 'a computer technique for the
        'numerical evaluation of integrals involving complex bessel functions',
        'this code uses the above-mentioned methods to compute all abscissa
        ' and weights, thus enhanced performance and accuracy over other codes.

        ' compute weight function and abscissa using cubically convergent
        ' newton's method for legendre polynomials and changes of variable
        ' for other jacobi polynomials.

        Try
            If (x = 0.0) Then
                iflag = 1.0
            Else
                iflag = 0.0
            End If
            niter = 1
            Do
                sum1 = 1.0
                sum2 = x
                sum3 = 0.0
                sum4 = 1.0
                If Not (n > 1) Then
                    If Double.Epsilon < Math.Abs(x) Then
                        y1 = (3.0 * x * x - 1.0) / 2.0
                        y2 = 3.0 * x
                    Else
                        ' At the origin, the n=1 node, y2 is P_1'(0) = 1 for the weights below.
                        y1 = 3.0 * x
                        y2 = 1.0
                    End If
                End If

                fn = 0.0
                For j = 2 To n

                    fn = fn + 1.0
                    y1 = ((2.0 * fn + 1.0) * x * sum2 - fn * sum1) / (fn + 1.0)
                    y2 = ((2.0 * fn + 1.0) * (sum2 + x * sum4) - fn * sum3) / (fn + 1.0)
                    sum1 = sum2
                    sum2 = y1
                    sum3 = sum4
                    sum4 = y2

                Next
                delta = y1 / y2
                x = x - delta
                If (iflag = 1.0) Then


                    Exit Do

                End If
                If (Math.Abs(delta) <= toler) Then iflag = 1.0
                niter = niter + 1


            Loop While niter <= maxiter

            If Not (iflag = 1.0) Then
                Return False
            End If

            'compute weight and abscissa and continue.

            fn = n
            ' This is the Gauss weight 2/(n*P_n'(x)*P_{n-1}(x)). For n=2, x=0.57735: P_n'=1.732
            ' and P_1=0.57735, giving 2/(2*1.732*0.57735) = 1.
            w2 = 2.0 / (fn * y2 * sum1)
            sum2 = 0.0
            sumb = b(m + 1)
            t1 = 4.0 * x * x - 2.0
            For i = 1 To m


                j = m - i + 1
                sum1 = sum2
                sum2 = sumb
                sumb = t1 * sum2 - sum1 + b(j)

            Next

            If (even) Then
                w1 = w2 + coeff2 / (y2 * x * (sumb - sum2))

            Else
                w1 = w2 + 2.0 * coeff2 / (y2 * (sumb - sum1))
            End If

        Catch
            Return False
        End Try


        Return True
    End Function


    ''' <summary>
    ''' Builds the nonnegative half of the Kronrod extension of the n-point Gauss-Legendre rule.
    ''' x(1..n+1) are abscissae in decreasing order, w1 are Kronrod weights and w2 are Gauss weights
    ''' (0 at Kronrod-only nodes). Index 0 is unused. On False the arrays may be partly filled.
    ''' </summary>
    Private Function kronrod(ByVal n As Integer, ByVal toler As Double, ByRef x() As Double, ByRef w1() As Double, ByRef w2() As Double) As Boolean
        Dim j As Integer, k As Integer, l As Integer, m As Integer

        Try
            ' m is floor((n+1)/2): n=7 gives 4, n=10 gives 5. even is then True only for even n.
            m = CInt(Fix((n + 1) / 2.0))

            Dim p1 As Double, ai As Double, ak As Double, si As Double, t1 As Double, u As Double, v As Double, z As Double, t3 As Double, t4 As Double, hold As Double

            Dim even As Boolean = (2 * m = n)

            'computes orthogonal polynomials.
            p1 = 2.0
            ai = 0.0
            ' After this loop ai equals n as a Double, and the code below relies on that.
            For j = 1 To n
                ai = ai + 1.0
                p1 = p1 * ai / (ai + 0.5)
            Next

            Dim alpha1(n + 1) As Double
            Dim bjn(n + 1) As Double
            ReDim x(n + 1)
            ReDim w1(n + 1)
            ReDim w2(n + 1)

            ' alpha1(1..m+1) are the expansion coefficients passed as b to abwe1 and abwe2.
            ' alpha1(m) is seeded here and filled downwards, and each entry needs all higher ones
            ' first.
            bjn(1) = (ai + 2.0) / (2.0 * ai + 3.0)
            alpha1(m) = bjn(1) - 1.0

            ak = ai
            For j = 1 To m - 1
                ak = ak + 2.0
                bjn(j + 1) = ((ak - 1.0) * ak - ai * (ai + 1.0)) * (ak + 2.0) * bjn(j) / (ak * ((ak + 3.0) * (ak + 2.0) - ai * (ai + 1.0)))
                alpha1(m - j) = bjn(j + 1)
                For l = 1 To j
                    alpha1(m - j) += bjn(l) * alpha1(m - j + l)
                Next
            Next
            alpha1(m + 1) = 1.0

            ' Start guesses come from angles stepped by rotation: z and v are the sine and cosine
            ' of pi/(2(2n+1)), and t3 and t4 those of twice that angle. For n=1, z=0.5, v=0.866
            ' and each rotation adds pi/3. si shrinks each cosine slightly towards a root.
            z = Math.Sin(Math.PI / 2 / (2.0 * ai + 1.0))
            v = Math.Sqrt(1.0 - z * z)
            t3 = 2.0 * z * v
            t4 = Math.Sqrt(1.0 - t3 * t3)
            si = 1.0 - (1.0 - 1.0 / ai) / (8.0 * ai * ai)
            u = si * v

            ' t1 = 2/(2n+1) * product of 4k/(n+k). For n=1 that is 2/3*4/2 = 4/3. With Integer
            ' operands "/" still divides as Double, so nothing is truncated.
            t1 = 2.0 / (2 * n + 1)
            For k = 1 To n
                t1 *= (4 * k) / (n + k)
            Next

            'find the abscissa, weights and predictor weights.
            For j = 1 To n Step 2
                If Not abwe1(n, m, toler, t1, even, alpha1, u, w1(j)) Then
                    Return False
                End If
                w2(j) = 0.0
                x(j) = u
                hold = v
                v = hold * t4 - z * t3
                z = hold * t3 + z * t4
                ' For odd n the last Gauss node is the origin. A start of exactly 0 makes abwe2
                ' take one Newton step and stop.
                If j = n Then
                    u = 0.0
                Else
                    u = si * v
                End If
                If Not abwe2(n, m, toler, t1, even, alpha1, u, w1(j + 1), w2(j + 1)) Then
                    Return False
                End If
                x(j + 1) = u
                hold = v
                v = hold * t4 - z * t3
                z = hold * t3 + z * t4
                u = si * v
            Next

            ' For even n the origin is a Kronrod-only node and is added last at index n+1.
            If even Then
                u = 0.0
                If Not abwe1(n, m, toler, t1, even, alpha1, u, w1(n + 1)) Then
                    Return False
                End If
                w2(n + 1) = 0.0
                x(n + 1) = u
            End If

        Catch
            Return False
        End Try

        Return True
    End Function


    ''' <summary>
    ''' Nonnegative half of a tabulated rule: nodes decrease to 0 at index n, and index 0 is unused.
    ''' When mirroring to negative x, the node at 0 must be used once.
    ''' </summary>
    Private Function kronrod25(ByRef x() As Double, ByRef w() As Double) As Integer
        Dim n As Integer = 13
        ReDim x(n)
        ReDim w(n)

        x(1) = 0.9969339225296
        x(2) = 0.9815606342467
        x(3) = 0.9505377959431
        x(4) = 0.9041172563705
        x(5) = 0.8435581241612
        x(6) = 0.7699026741943
        x(7) = 0.68405989547006
        x(8) = 0.5873179542866
        x(9) = 0.48133945047816
        x(10) = 0.36783149899818
        x(11) = 0.2485057483205
        x(12) = 0.12523340851147
        x(13) = 0.0

        w(1) = 0.0082577114332
        w(2) = 0.023036084039
        w(3) = 0.0389152304693
        w(4) = 0.05369701760776
        w(5) = 0.06725090705084
        w(6) = 0.0799202753336
        w(7) = 0.09154946829505
        w(8) = 0.10164973227906
        w(9) = 0.11002260497764
        w(10) = 0.1167120535018
        w(11) = 0.1216263035239
        w(12) = 0.1245841645362
        w(13) = 0.1255568939055

        Return n
    End Function


    ''' <summary>
    ''' Same layout as kronrod25: index 0 unused, last node 0, used once when mirroring.
    ''' </summary>
    Private Function kronrod51(ByRef x() As Double, ByRef w() As Double) As Integer
        Dim n As Integer = 26
        ReDim x(n)
        ReDim w(n)

        x(1) = 0.9992621049926098
        x(2) = 0.9955569697904981
        x(3) = 0.9880357945340772
        x(4) = 0.9766639214595175
        x(5) = 0.9616149864258425
        x(6) = 0.9429745712289743
        x(7) = 0.9207471152817016
        x(8) = 0.8949919978782753
        x(9) = 0.8658470652932756
        x(10) = 0.833442628760834
        x(11) = 0.7978737979985001
        x(12) = 0.7592592630373576
        x(13) = 0.7177664068130843
        x(14) = 0.6735663684734684
        x(15) = 0.6268100990103174
        x(16) = 0.577662930241223
        x(17) = 0.5263252843347191
        x(18) = 0.473002731445715
        x(19) = 0.4178853821930377
        x(20) = 0.36117230580938786
        x(21) = 0.30308953893110785
        x(22) = 0.24386688372098844
        x(23) = 0.1837189394210489
        x(24) = 0.1228646926107104
        x(25) = 0.06154448300568508
        x(26) = 0.0

        w(1) = 0.001987383892330316
        w(2) = 0.005561932135356714
        w(3) = 0.009473973386174152
        w(4) = 0.013236229195571676
        w(5) = 0.0168478177091283
        w(6) = 0.020435371145882834
        w(7) = 0.024009945606953215
        w(8) = 0.02747531758785174
        w(9) = 0.030792300167387487
        w(10) = 0.034002130274329335
        w(11) = 0.03711627148341554
        w(12) = 0.04008382550403238
        w(13) = 0.04287284502017005
        w(14) = 0.04550291304992179
        w(15) = 0.04798253713883671
        w(16) = 0.05027767908071567
        w(17) = 0.05236288580640747
        w(18) = 0.05425112988854549
        w(19) = 0.055950811220412316
        w(20) = 0.057437116361567835
        w(21) = 0.058689680022394206
        w(22) = 0.05972034032417406
        w(23) = 0.06053945537604586
        w(24) = 0.061128509717053046
        w(25) = 0.061471189871425316
        w(26) = 0.061580818067832936

        Return n
    End Function


    ''' <summary>
    ''' Same layout as kronrod25: index 0 unused, last node 0, used once when mirroring.
    ''' </summary>
    Private Function kronrod99(ByRef x() As Double, ByRef w() As Double) As Integer
        Dim n As Integer = 50
        ReDim x(n)
        ReDim w(n)

        x(1) = 0.999804199686
        x(2) = 0.998820150607
        x(3) = 0.9968198143
        x(4) = 0.993788661944
        x(5) = 0.989764238414
        x(6) = 0.984757895914
        x(7) = 0.9787573030312
        x(8) = 0.9717622009016
        x(9) = 0.9637900181364
        x(10) = 0.954853658674
        x(11) = 0.9449550592213
        x(12) = 0.9341002947558
        x(13) = 0.9223054754539
        x(14) = 0.9095856558281
        x(15) = 0.8959496245836
        x(16) = 0.881408445573
        x(17) = 0.8659800043151
        x(18) = 0.8496821198442
        x(19) = 0.8325285014875
        x(20) = 0.8145344273599
        x(21) = 0.7957203207625
        x(22) = 0.7761068943454
        x(23) = 0.7557118903695
        x(24) = 0.7345542542374
        x(25) = 0.712657066705
        x(26) = 0.6900438244251
        x(27) = 0.6667357008416
        x(28) = 0.6427548324192
        x(29) = 0.6181268178009
        x(30) = 0.5928776941089
        x(31) = 0.5670315494954
        x(32) = 0.5406132469917
        x(33) = 0.5136506284017
        x(34) = 0.4861719414525
        x(35) = 0.458203691539
        x(36) = 0.42977299334158
        x(37) = 0.4009095739293
        x(38) = 0.37164350126228
        x(39) = 0.34200319599186
        x(40) = 0.31201753211975
        x(41) = 0.281717708241
        x(42) = 0.25113517861258
        x(43) = 0.2202997655098
        x(44) = 0.1892415924618
        x(45) = 0.1579928776644
        x(46) = 0.1265859972697
        x(47) = 0.09505164998612
        x(48) = 0.06342068498269
        x(49) = 0.03172586345907
        x(50) = 0.0

        w(1) = 0.0005274769684
        w(2) = 0.00147796392817
        w(3) = 0.00252187657315
        w(4) = 0.0035329557015
        w(5) = 0.0045141331626
        w(6) = 0.0055014203993
        w(7) = 0.00649987253217
        w(8) = 0.00748691027641
        w(9) = 0.0084551856398
        w(10) = 0.0094175722297
        w(11) = 0.0103787329241
        w(12) = 0.0113278438579
        w(13) = 0.0122591748799
        w(14) = 0.013179206821
        w(15) = 0.0140911110473
        w(16) = 0.0149880989347
        w(17) = 0.0158657236989
        w(18) = 0.0167278985538
        w(19) = 0.01757687264125
        w(20) = 0.018407753852
        w(21) = 0.0192169329826
        w(22) = 0.02000706438595
        w(23) = 0.0207798535199
        w(24) = 0.0215314818078
        w(25) = 0.02225891393014
        w(26) = 0.0229641216312
        w(27) = 0.0236484943738
        w(28) = 0.0243089029298
        w(29) = 0.0249427312116
        w(30) = 0.02555156763
        w(31) = 0.026136629573
        w(32) = 0.0266952731072
        w(33) = 0.0272252058088
        w(34) = 0.02772780755086
        w(35) = 0.02820422057002
        w(36) = 0.0286521667109
        w(37) = 0.0290696140122
        w(38) = 0.0294578454056
        w(39) = 0.0298179973237
        w(40) = 0.0301480810668
        w(41) = 0.0304462797397
        w(42) = 0.03071385585774
        w(43) = 0.0309519926156
        w(44) = 0.0311589374966
        w(45) = 0.03133305259123
        w(46) = 0.031475635826999
        w(47) = 0.0315879594587
        w(48) = 0.03166846605661
        w(49) = 0.031715664504
        w(50) = 0.03173093139852

        Return n
    End Function

End Class
