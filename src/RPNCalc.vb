''' <summary>
''' Evaluates space-separated reverse Polish expressions against a four-register stack (X, Y, Z and
''' T kept in Stack(1) to Stack(4)) and 10000 numbered memory registers. It also keeps a snapshot of
''' the stack for LASTX-style recall and running sums for two-variable statistics. Calc normalizes
''' the text, splits it into tokens and hands each to ParseToken, whose long If chain maps a token
''' to a stack operation, a register command, or one of the numeric routines for special functions,
''' distributions, regression and confidence intervals. Many operations call BackupStack before
''' changing the stack, read their arguments from X, Y, Z or T, and write the result back into X,
''' dropping consumed registers with Pop2 or Pop3. Errors do not throw out of a token; they are
''' recorded in sErrMessage, which Calc checks after every token to stop and return 0.
''' </summary>
Public Class RPNCalc
    Private Const COPYRIGHT As String = "Copyright 2015, 2016 (c) Nortatia Clement Synebex"
    Private Const VERSION As String = "1.1.0"
    Private Const DATE_CREATED As String = "November 13, 2015"
    Private Const DATE_UPDATED As String = "March 10, 2016"

    ''' <summary>
    ''' The largest finite Double; the power-sum routines and Zeta return it when a sum overflows,
    ''' diverges or has no finite value.
    ''' </summary>
    Protected Const HIGHEST_VAL As Double = 1.7976931348623157E+308
    ''' <summary>
    ''' One tenth of HIGHEST_VAL. Special functions and the confidence-interval routines return it,
    ''' or load it into X, Y and Z, when the input is out of range or no regression is stored, so
    ''' such results stand out without being infinite.
    ''' </summary>
    Protected Const HIGH_VAL As Double = HIGHEST_VAL / 10
    ''' <summary>
    ''' Output prints this value in place of NaN.
    ''' </summary>
    Protected Const BIG_VAL As Double = 1.0E+99
    ''' <summary>
    ''' Multiplier that turns the fractional part of a packed number into a four-digit register
    ''' index: 12.0345 splits into 12 and 0.0345 * 10000 = 345.
    ''' </summary>
    Protected Const SCALE As Long = 10000
    ''' <summary>
    ''' HMS multiplies the seconds digits of H.MMSS by this to get tenths of a second, which it then
    ''' divides by 36000.
    ''' </summary>
    Protected Const SCALE41 As Long = 1000
    ''' <summary>
    ''' Stack registers are numbered from 1, so element 0 of Stack and LastStack is never read; Y, Z
    ''' and T follow as 2, 3 and 4.
    ''' </summary>
    Protected Const X_STACK_REG As Integer = 1
    Protected Const Y_STACK_REG As Integer = X_STACK_REG + 1
    Protected Const Z_STACK_REG As Integer = Y_STACK_REG + 1
    Protected Const T_STACK_REG As Integer = Z_STACK_REG + 1

    ''' <summary>
    ''' Equal to T's index, so the stack arrays run 0 to 4 and every loop over them runs 1 to
    ''' STACK_SIZE.
    ''' </summary>
    Private Const STACK_SIZE As Integer = T_STACK_REG
    ''' <summary>
    ''' Highest memory index; Mem holds MAX_MEM + 1 = 10000 registers counted from 0, which is the
    ''' count GETMAXMEM pushes.
    ''' </summary>
    Protected Const MAX_MEM As Integer = 9999

    Protected Stack() As Double
    ''' <summary>
    ''' Copy of the stack taken by BackupStack before many operations change it; LASTX to LASTT push
    ''' its entries back.
    ''' </summary>
    Protected LastStack() As Double
    Private Mem(MAX_MEM) As Double
    ''' <summary>
    ''' Set by several catch blocks, but Calc stops only on a non-empty sErrMessage; ClearErrMessage
    ''' resets both.
    ''' </summary>
    Protected bErr As Boolean
    ''' <summary>
    ''' Any non-empty text here makes Calc print it and abandon the rest of the expression after the
    ''' current token.
    ''' </summary>
    Protected sErrMessage As String
    ''' <summary>
    ''' Running sums fed by SIGMA+, SIGMA- and SIGMA++ and read by MEAN, SDEV, COV, LRXY and the CI
    ''' commands; CLEARSIGMA and the constructor zero them.
    ''' </summary>
    Protected StatCount As Double, SumX As Double, SumX2 As Double, SumY As Double, SumY2 As Double, SumXY As Double
    ''' <summary>
    ''' MeanX and SdevX are filled by LRXY and reused by the interval routines, so they describe the
    ''' data as of the last regression.
    ''' </summary>
    Protected MeanX As Double, MeanY As Double, SdevX As Double, SdevY As Double
    Protected Slope As Double, Intercept As Double, R2 As Double
    ''' <summary>
    ''' Sums of squares and the residual standard error S from the last LRXY; Residual_df is the
    ''' point count minus 2.
    ''' </summary>
    Protected Reg_SS As Double, Total_SS As Double, Residual_SS As Double, S As Double
    Protected Residual_df As Integer
    ''' <summary>
    ''' True only after LRXY succeeds. Every routine that changes the sums clears it, so YHAT, XHAT
    ''' and the regression intervals need a fresh LRXY after new data.
    ''' </summary>
    Protected bHaveRegressionResults As Boolean

    ''' <summary>
    ''' Comma-delimited catalogue of command words, wrapped in commas so IsAnRpnExprToken can match
    ''' whole entries.
    ''' </summary>
    Protected sCat As String
    ''' <summary>
    ''' Format string used by Output; empty means plain CStr.
    ''' </summary>
    Protected DisplayFormat As String

    ''' <summary>
    ''' Log-gamma of the current shape parameter, written at the start of each incomplete-gamma
    ''' helper and read later in the same call.
    ''' </summary>
    Private Gln As Double

    Public Sub New()
        ' ReDim gives indices 0 to STACK_SIZE; only 1 to 4 are used.
        ReDim Stack(STACK_SIZE)
        ReDim LastStack(STACK_SIZE)

        For I = 1 To STACK_SIZE
            Stack(I) = 0
        Next
        ' This loop starts at 1, so register 0 keeps the zero a new Double array already holds.
        For I = 1 To MAX_MEM
            Mem(I) = 0
        Next

        ' Zeroes the statistical sums and clears the regression flag.
        fxClearSigma()
        bErr = False
        sErrMessage = ""
        DisplayFormat = ""

        ' Every command word ParseToken understands, plus aliases; some operators appear twice,
        ' which does not change a lookup.
        sCat = "+,-,*,/,^,"
        sCat += "SCALE,SCALE41,CLX,CHS,STO,STO+,STO-,STO*,STO/,"
        sCat += "STOIND,STOIND+,STOIND-,STOIND*,STOIND/,"
        sCat += "STOSTINDX,STOSTINDY,STOSTINDZ,STOSTINDT,"
        sCat += "STOSTINDX+,STOSTINDX-,STOSTINDX*,STOSTINDX/,"
        sCat += "STOSTINDY+,STOSTINDY-,STOSTINDY*,STOSTINDY/,"
        sCat += "STOSTINDZ+,STOSTINDZ-,STOSTINDZ*,STOSTINDZ/,"
        sCat += "STOSTINDT+,STOSTINDT-,STOSTINDT*,STOSTINDT/,"

        sCat += "STOSTX,STOSTY,STOSTZ,STOSTT,"
        sCat += "STOSTX+,STOSTX-,STOSTX*,STOSTX/,"
        sCat += "STOSTY+,STOSTY-,STOSTY*,STOSTY/,"
        sCat += "STOSTZ+,STOSTZ-,STOSTZ*,STOSTZ/,"
        sCat += "STOSTT+,STOSTT-,STOSTT*,STOSTT/,"

        sCat += "RCLSTINDX,RCLSTINDY,RCLSTINDZ,RCLSTINDT,"

        sCat += "RCLSTX,RCLSTY,RCLSTZ,RCLSTT,"

        sCat += "RCL,RCL+,RCL-,RCL*,RCL/,"
        sCat += "RCLIND,RCLIND+,RCLIND-,RCLIND*,RCLIND/,"

        sCat += "LASTX,LASTY,LASTZ,LASTT,ENTER,PI,+,-,*,/,MOD,Y^X,X<>Y,X<>Z,X<>T,Y<>Z,Y<>T,Z<>T,"
        sCat += "RDN,RUP,CLST,CLSTK,CLRSTK,CLREG,CLREGX,ABS,LN,LOG,EXP,10^,1/X,X^2,SQRT,"
        sCat += "SIN,COS,TAN,SIND,COSD,TAND,ASIN,ACOS,ATAN,ASIND,ACOSD,ATAND,"
        sCat += "SINH,COSH,TANH,ASINH,ACOSH,ATANH,LNGAMMA,LNFACT,EULER,SUMPWR,SUMNEGPWR,SUMPWRTOL,SUMNEGPWRTOL,SIGN,"
        sCat += "INT,FRAC,FRC,FACT,IFACT,RAND,RANDNORM,PERM,COMB,MEANSDEV,"
        sCat += "CLEARSIGMA,SIGMA+,S+,SIGMA-,S-,S++,SIGMA++,MEAN,SDEV,LRXY,"
        sCat += "GAMMA,BETA,MEMCOPY,MEMSWAP,BESSELJ0,BESSELJ1,BESSELJN,BESSELY0,BESSELY1,BESSELYN,IGAMMA,IIGAMMA,"
        sCat += "CHEBYSHEV,HERMITE,LEGENDRE,LAGUERRE,NEXTPRIME,LASTPRIME,PREVPRIME,FIB,ZETA,ZETA2,"
        sCat += "R->P,P->R,D->R,R->D,->HMS,HMS->,HMS+,HMS-,"
        sCat += "ERF,ERFC,IERF,IERFC,EXPOINTEG,SI,CI,YHAT,XHAT,COPYRIGHT,VERSION,GETMAXMEM,"
        sCat += "SUMN,SUMX,SUMX2,SUMY,SUMY2,SUMXY,INVQ,INVT,INVF,INVCHI,"
        sCat += "Q_CDF,T_CDF,CHI_CDF,F_CDF,INVQ_CDF,INVT_CDF,INVCHI_CDF,INVF_CDF,Q_ICDF,T_ICDF,CHI_ICDF,F_ICDF,"
        sCat += "Q_PDF,T_PDF,CHI_PDF,F_PDF,Q_STD,COV,GETNOW,CLREGY,CLREGZ,CLREGT,X<>,Y<>,Z<>,T<>,"
        sCat += "CISLOPE,CIINTERCEPT,CIYHAT,CIYHATFIT,CIR2,CIRSQR,CIR,CIMEANX,CIMEANY,CISDEVX,CISDEVY,"
        sCat += "-STK-,VIEWSTK,SHOWSTK,DSP,FIX,SCI,CLRDSP,"
        sCat += "GETDATE,GETTIME,GETYEAR,GETMONTH,GETDAY,GETHR,GETMIN,GETSEC,"
        sCat += "MFILL,MFILLRND,MFILLINTRND,MFILLNORMRND,MFILLSEQ,COPYSTACK"

        ' Upper-casing and the outer commas let a lookup for ",SIN," hit SIN without also matching
        ' ASIN or SINH.
        sCat = "," + sCat.ToUpper.Trim + ","
    End Sub

    Public Function GetCopyright() As String
        Return COPYRIGHT
    End Function

    Public Function GetVersion() As String
        Return VERSION
    End Function

    Public Function GetDateCreated() As String
        Return DATE_CREATED
    End Function

    Public Function GetLastUpdated() As String
        Return DATE_UPDATED
    End Function

    Public Function GetDateUpdated() As String
        Return DATE_UPDATED
    End Function

    ''' <summary>
    ''' Writes X into a register range decoded from Range as start.eeeess: the integer part is the
    ''' first index, the next four decimals the last, and the two after that the step (at least 1).
    ''' Range 10.002003 gives 10, then 0.002003 * 10000 = 20.03 so 20, then 0.03 * 100 = 3, filling
    ''' registers 10, 13, 16 and 19. A Range of zero or less fills all of 0 to MAX_MEM, and Decimal
    ''' keeps these digits exact.
    ''' </summary>
    Protected Sub fxMFill(ByVal X As Double, ByVal Range As Decimal)
        Dim I1 As Integer = 0, I2 As Integer = MAX_MEM, IStep As Integer = 1

        If (Range > 0) Then
            I1 = CInt(Fix(Range))
            Range = (Range - I1) * SCALE
            I2 = CInt(Fix(Range))
            Range = (Range - I2) * 100
            IStep = CInt(Math.Max(1, Fix(Range)))
        End If

        ' When the decoded end is below the start, the loop body never runs.
        For I = I1 To I2 Step IStep
            Mem(I) = X
        Next

    End Sub

    ''' <summary>
    ''' Same range decoding as fxMFill; each register gets its own uniform draw in [Low, High) from
    ''' Rnd.
    ''' </summary>
    Protected Sub fxMFillRand(ByVal Low As Double, ByVal High As Double, ByVal Range As Decimal)
        Dim I1 As Integer = 0, I2 As Integer = MAX_MEM, IStep As Integer = 1

        If (Range > 0) Then
            I1 = CInt(Fix(Range))
            Range = (Range - I1) * SCALE
            I2 = CInt(Fix(Range))
            Range = (Range - I2) * 100
            IStep = CInt(Math.Max(1, Fix(Range)))
        End If

        For I = I1 To I2 Step IStep
            Mem(I) = Low + (High - Low) * Rnd()
        Next

    End Sub

    ''' <summary>
    ''' Fix truncates the scaled draw, so values run from Low to High - 1: Low 1 and High 7 give
    ''' whole numbers 1 to 6. Range is decoded as in fxMFill.
    ''' </summary>
    Protected Sub fxMFillRandInt(ByVal Low As Integer, ByVal High As Integer, ByVal Range As Decimal)
        Dim I1 As Integer = 0, I2 As Integer = MAX_MEM, IStep As Integer = 1

        If (Range > 0) Then
            I1 = CInt(Fix(Range))
            Range = (Range - I1) * SCALE
            I2 = CInt(Fix(Range))
            Range = (Range - I2) * 100
            IStep = CInt(Math.Max(1, Fix(Range)))
        End If

        For I = I1 To I2 Step IStep
            Mem(I) = Low + Fix((High - Low) * Rnd())
        Next

    End Sub

    ''' <summary>
    ''' Each register in the decoded range gets an independent RandomNormal draw with the given mean
    ''' and standard deviation.
    ''' </summary>
    Protected Sub fxMFillNormRand(ByVal Mean As Double, ByVal Sdev As Double, ByVal Range As Decimal)
        Dim I1 As Integer = 0, I2 As Integer = MAX_MEM, IStep As Integer = 1

        If (Range > 0) Then
            I1 = CInt(Fix(Range))
            Range = (Range - I1) * SCALE
            I2 = CInt(Fix(Range))
            Range = (Range - I2) * 100
            IStep = CInt(Math.Max(1, Fix(Range)))
        End If

        For I = I1 To I2 Step IStep
            Mem(I) = RandomNormal(Mean, Sdev)
        Next

    End Sub

    ''' <summary>
    ''' Writes an arithmetic sequence over the decoded range. The step only chooses which registers
    ''' are written, and each written register advances the value by IncVal. Range 0.000402 gives
    ''' registers 0, 2 and 4, holding InitVal, InitVal + IncVal and InitVal + 2 * IncVal.
    ''' </summary>
    Protected Sub fxMFillSeq(ByVal InitVal As Double, ByVal IncVal As Double, ByVal Range As Decimal)
        Dim I1 As Integer = 0, I2 As Integer = MAX_MEM, IStep As Integer = 1

        If (Range > 0) Then
            I1 = CInt(Fix(Range))
            Range = (Range - I1) * SCALE
            I2 = CInt(Fix(Range))
            Range = (Range - I2) * 100
            IStep = CInt(Math.Max(1, Fix(Range)))
        End If

        For I = I1 To I2 Step IStep
            Mem(I) = InitVal
            InitVal = InitVal + IncVal
        Next

    End Sub

    ''' <summary>
    ''' The first letter picks a .NET numeric format: E, F, D, P, X or G. Digits are capped at 15,
    ''' so "F20" becomes "F15". An empty s, any other letter, or text after the letter that is not
    ''' a number leaves the format unchanged.
    ''' </summary>
    Public Sub SetFormat(ByVal s As String)
        Dim Fmt As String
        Dim n As Long
        s = s.Trim
        If (s.Length = 0) Then Exit Sub
        Fmt = s.Substring(0, 1).ToUpper
        If ("EFDPDXG".IndexOf(Fmt) < 0) Then Exit Sub
        If (s.Length > 1) Then
            ' A suffix such as "F2A" fails IsNumeric, and the whole call is ignored.
            If Not IsNumeric(s.Substring(1)) Then Exit Sub
            n = CLng(s.Substring(1))
            If (n > 15) Then n = 15
            ' The count is rebuilt from the parsed number, so "F020" is stored as "F15" and "F05"
            ' as "F5"; the letter keeps the case it was given.
            s = s.Substring(0, 1) + CStr(n)
        End If
        ' A lone letter such as "G" is stored as given, with no digit count.
        DisplayFormat = s
    End Sub

    Public Function GetFormat() As String
        Return DisplayFormat
    End Function

    ''' <summary>
    ''' Hexadecimal output is marked with a lower-case x; every other format has no prefix.
    ''' </summary>
    Public Function GetDisplayFormatPrefix(Optional ByVal sFormat As String = "") As String
        Dim Fmt As String = ""
        If (sFormat.Length = 0) Then sFormat = DisplayFormat
        If (sFormat.Length > 0) Then
            If (sFormat.Substring(0, 1).ToUpper = "X") Then Return "x"
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Formats X for display, trying the requested or stored format and falling back step by step
    ''' to CStr. NaN prints as BIG_VAL. Formats other than X and D apply to the Double directly; X
    ''' and D need an integer, so X is first converted to Long, and 255 with "X4" prints "x00FF".
    ''' </summary>
    Public Function Output(ByVal X As Double, Optional ByVal sFormat As String = "") As Object
        If (Double.IsNaN(X)) Then X = BIG_VAL
        If (sFormat.Length = 0) Then sFormat = DisplayFormat
        If (sFormat.Length > 0) Then
            Dim Fmt = sFormat.Substring(0, 1).ToUpper
            Try
                If (Fmt <> "X" AndAlso Fmt <> "D") Then Return X.ToString(sFormat)
                ' CLng rounds to the nearest integer, with ties going to even. It throws for
                ' values beyond the Long range, which lands in the outer catch and prints CStr(X).
                Dim iX As Long = CLng(X)
                Try
                    ' If the digit count is rejected, the call retries with the bare letter, then
                    ' with plain digits.
                    Return GetDisplayFormatPrefix(Fmt) + iX.ToString(sFormat)
                Catch
                    Try
                        Return GetDisplayFormatPrefix(Fmt) + iX.ToString(sFormat.Substring(0, 1))
                    Catch
                        Return CStr(iX)
                    End Try
                End Try
            Catch
                Return CStr(X)
            End Try
        End If
        Return CStr(X)
    End Function

    ''' <summary>
    ''' Accepts whatever Double.TryParse accepts, and the parsed value comes back through the
    ''' Integer V. A failed parse records a message and yields 0, so the calling command acts on
    ''' index 0 before Calc stops on that message.
    ''' </summary>
    Protected Function ParseInt(ByVal s As String) As Integer
        Dim V As Integer
        If (Double.TryParse(s, V)) Then Return V
        sErrMessage = "Error in converting '" + s + "' into an integer. Conversion is set to 0"
        Return 0
    End Function

    ''' <summary>
    ''' Same pattern for reals, but a failed parse yields 1.
    ''' </summary>
    Protected Function ParseDbl(ByVal s As String) As Double
        Dim V As Double
        If (Double.TryParse(s, V)) Then Return V
        sErrMessage = "Error in converting '" + s + "' into an a real value. Conversion is set to 1"
        Return 1
    End Function

    ''' <summary>
    ''' Packs today's date as year + month/100 + day/10000, so the digits read YYYY.MMDD.
    ''' </summary>
    Protected Function GetDate() As Double
        Dim year As Integer, month As Integer, day As Integer

        Dim n As DateTime = Now
        year = n.Year : month = n.Month : day = n.Day

        Dim rslt As Double = year + month / 100.0 + day / 10000.0
        Return rslt
    End Function

    ''' <summary>
    ''' Packs the clock time as H.MMSS: 14:05:09 gives 14 + 0.05 + 0.0009 = 14.0509, the same layout
    ''' HMS-&gt; reads.
    ''' </summary>
    Protected Function GetTime() As Double
        Dim hr As Integer, min As Integer, sec As Integer

        Dim n As DateTime = Now
        hr = n.Hour : min = n.Minute : sec = n.Second

        Dim rslt As Double = hr + min / 100.0 + sec / 10000.0
        Return rslt
    End Function

    ''' <summary>
    ''' True for any numeric token or any whole catalogue entry, compared in upper case.
    ''' </summary>
    Protected Function IsAnRpnExprToken(ByVal tok As String) As Boolean

        If (IsNumeric(tok.Substring(0, tok.Length))) Then Return True

        If (sCat.IndexOf("," + tok.ToUpper + ",") >= 0) Then
            Return True
        Else
            ' A rejected token clears any pending message rather than setting one.
            sErrMessage = ""
            Return False
        End If

    End Function

    Public Function GetMaxMem() As Integer
        Return MAX_MEM
    End Function

    ''' <summary>
    ''' Snapshots all four registers so LASTX to LASTT can recall the operands of the last
    ''' operation. Arithmetic and the domain-checked functions call it only after their checks pass,
    ''' so a refused command leaves the previous snapshot in place.
    ''' </summary>
    Protected Sub BackupStack()
        For I = 1 To STACK_SIZE
            LastStack(I) = Stack(I)
        Next
    End Sub

    Public Function IsIndexValid(ByVal I As Integer) As Boolean
        Return (I >= 0) AndAlso (I <= MAX_MEM)
    End Function

    Public Function Sqr(ByVal X As Double) As Double
        Return X * X
    End Function

    ''' <summary>
    ''' Lifts the stack and puts X in the freed slot, losing the old T. With X 1, Y 2, Z 3 and T 4,
    ''' pushing 9 leaves X 9, Y 1, Z 2, T 3.
    ''' </summary>
    Protected Sub Push(ByVal X As Double)
        For I = STACK_SIZE To 2 Step -1
            Stack(I) = Stack(I - 1)
        Next
        Stack(X_STACK_REG) = X
    End Sub

    ''' <summary>
    ''' Drops the stack after a two-argument operation: Y takes Z and Z takes T, while T keeps its
    ''' value, so that value ends up in both Z and T. The caller writes the result into X.
    ''' </summary>
    Private Sub Pop2()
        Stack(Y_STACK_REG) = Stack(Z_STACK_REG)
        Stack(Z_STACK_REG) = Stack(T_STACK_REG)
    End Sub

    ''' <summary>
    ''' Used after three-argument commands: T is copied into both Y and Z and also stays in T; the
    ''' caller then writes X.
    ''' </summary>
    Private Sub Pop3()
        Stack(Y_STACK_REG) = Stack(T_STACK_REG)
        Stack(Z_STACK_REG) = Stack(T_STACK_REG)
    End Sub

    Public Sub Enter(ByVal X As Double)
        Push(X)
    End Sub

    ''' <summary>
    ''' ENTER without a number copies X into Y and keeps X, so "3 ENTER" leaves 3 in both registers;
    ''' the next number pushed then lifts once more.
    ''' </summary>
    Public Sub Enter()
        For I = STACK_SIZE To 2 Step -1
            Stack(I) = Stack(I - 1)
        Next
    End Sub

    ''' <summary>
    ''' Indices are the register numbers 1 to 4 used by the X&lt;&gt;Y family.
    ''' </summary>
    Private Sub SwapStackRegs(ByVal I As Byte, ByVal J As Byte)
        Dim temp As Double
        temp = Stack(I)
        Stack(I) = Stack(J)
        Stack(J) = temp
    End Sub

    ''' <summary>
    ''' Handles tokens such as "X&lt;&gt;25": the text after the three-character prefix is the
    ''' register index, so X and Mem(25) exchange values. A suffix that fails to parse makes
    ''' ParseInt record a message and return 0, so register 0 is exchanged before Calc stops.
    ''' </summary>
    Private Sub SwapWithMem(ByVal tok As String, ByVal StackRegIndex As Integer)
        Try
            Dim sIndex As String = tok.Substring(3).Trim
            Dim l As Integer = ParseInt(sIndex)
            If ((l >= 0) AndAlso (l <= MAX_MEM)) Then
                Dim X As Double
                X = Stack(StackRegIndex)
                Stack(StackRegIndex) = Mem(l)
                Mem(l) = X
            Else
                sErrMessage = "Invalid index in swap with memory registers command"
            End If
        Catch
            sErrMessage = "Error in swap with memory registers command"
        End Try
    End Sub


    ''' <summary>
    ''' X goes to T and everything else drops by one: X 1, Y 2, Z 3, T 4 becomes X 2, Y 3, Z 4, T 1.
    ''' </summary>
    Private Sub RollDown()
        Dim temp As Double
        temp = Stack(X_STACK_REG)
        For I = X_STACK_REG To T_STACK_REG - 1
            Stack(I) = Stack(I + 1)
        Next
        Stack(T_STACK_REG) = temp
    End Sub

    ''' <summary>
    ''' Inverse of RollDown: X 1, Y 2, Z 3, T 4 becomes X 4, Y 1, Z 2, T 3.
    ''' </summary>
    Private Sub RollUp()
        Dim temp As Double
        temp = Stack(T_STACK_REG)
        For I = T_STACK_REG To X_STACK_REG + 1 Step -1
            Stack(I) = Stack(I - 1)
        Next
        Stack(X_STACK_REG) = temp
    End Sub


    ' perform linear search and return match position (0 to memory size -1 )
    '  or return -1 if no match:
    ' parameters:
    ' FindX - the value to locate
    ' First - the first index to search ( if negative, searching backward starting at -First)
    ' Tolerance - acceptable error between SearchMode value and the matching memory register
    '             content. Set Tolerance to 0 for an exact match.
    ' SearchMode - if positive: linear search for FindX immediate next after value greater than a
    '              memory register value.
    '              if negative: linear search for FindX immediate next after value smaller than a
    '              memory register value.
    '              if 0 (default): linear search for FindX with Tolorance as the acceptance error.
    Protected Function Search(ByVal FindX As Double, Optional ByVal First As Integer = 0, Optional ByVal Tolerance As Double = 0, Optional ByVal SearchMode As Integer = 0) As Integer
        ' Returns the first index that passes the mode's test in scan order. With Mem(0..2) = 3,
        ' 7, 9, FindX 5 and First 0, mode 1 returns 1 (7 > 5), mode -1 returns 0 (3 < 5), and mode
        ' 0 with Tolerance 2 returns 0 (|3 - 5| <= 2).
        Dim I As Integer

        ' Only the sign of SearchMode matters, so 5 behaves like 1.
        SearchMode = Math.Sign(SearchMode)

        Select Case SearchMode
            Case -1
                If (First >= 0) Then
                    For I = First To MAX_MEM
                        If (Mem(I) < FindX) Then Return I
                    Next
                Else
                    ' A negative First scans downward from -First, clamped to MAX_MEM; First 0
                    ' always scans upward, since -0 is 0.
                    First = -First
                    If (First > MAX_MEM) Then First = MAX_MEM
                    For I = First To 0 Step -1
                        If (Mem(I) < FindX) Then Return I
                    Next
                End If
            Case 1
                If (First >= 0) Then
                    For I = First To MAX_MEM
                        If (Mem(I) > FindX) Then Return I
                    Next
                Else
                    First = -First
                    If (First > MAX_MEM) Then First = MAX_MEM
                    For I = First To 0 Step -1
                        If (Mem(I) > FindX) Then Return I
                    Next
                End If
            Case Else
                If (First >= 0) Then
                    For I = First To MAX_MEM
                        If (Math.Abs(Mem(I) - FindX) <= Tolerance) Then Return I
                    Next
                Else
                    First = -First
                    If (First > MAX_MEM) Then First = MAX_MEM
                    For I = First To 0 Step -1
                        If (Math.Abs(Mem(I) - FindX) <= Tolerance) Then Return I
                    Next
                End If
        End Select
        Return -1
    End Function

    ' perform mixed linear search and return match position (0 to memory size -1 )
    '  or return -1 if no match:
    ' parameters:
    ' FindX - the value to locate
    ' Tolerance - acceptable error between SearchMode value and the matching memory register
    '             content. Set Tolerance to 0 for an exact match.
    ' SearchMode - if positive: linear search for FindX immediate next after value greater than a
    '              memory register value.
    '              if negative: linear search for FindX immediate next after value smaller than a
    '              memory register value.
    '              if 0 (default): linear search for FindX with Tolorance as the acceptance error.
    '
    ' matches alternate up and down the specified memory range:
    ' up, down, up, down, etc.
    Public Function MiddleFirstSearch(ByVal FindX As Double, Optional ByVal Tolerance As Double = 0, Optional ByVal SearchMode As Integer = 0) As Integer
        ' Scans outward from register 4999 (4999 first, then 4998, 5000, 4997, 5001 and so on) and
        ' returns the first register that passes the mode's test. Registers near the middle are
        ' therefore reached in few steps, in either direction.
        Dim iStart As Integer = 4999, iUp As Integer = iStart, iDown As Integer = iStart
        SearchMode = Math.Sign(SearchMode)

        Select Case SearchMode
            Case -1
                If (Mem(iStart) < FindX) Then Return iStart

                ' Runs until the downward scan has reached 0 and the upward one MAX_MEM; the lower
                ' side runs out one step earlier, so the last passes move only upward.
                While Not ((iDown <= 0) And (iUp >= MAX_MEM))
                    If (iDown > 0) Then
                        iDown -= 1
                        If (Mem(iDown) < FindX) Then Return iDown
                    End If
                    If (iUp < MAX_MEM) Then
                        iUp += 1
                        If (Mem(iUp) < FindX) Then Return iUp
                    End If
                End While
            Case 1
                If (Mem(iStart) > FindX) Then Return iStart

                While Not ((iDown <= 0) And (iUp >= MAX_MEM))
                    If (iDown > 0) Then
                        iDown -= 1
                        If (Mem(iDown) > FindX) Then Return iDown
                    End If
                    If (iUp < MAX_MEM) Then
                        iUp += 1
                        If (Mem(iUp) > FindX) Then Return iUp
                    End If
                End While
            Case Else
                If (Math.Abs(Mem(iStart) - FindX) <= Tolerance) Then Return iStart

                While Not ((iDown <= 0) And (iUp >= MAX_MEM))
                    If (iDown > 0) Then
                        iDown -= 1
                        If (Math.Abs(Mem(iDown) - FindX) <= Tolerance) Then Return iDown
                    End If
                    If (iUp < MAX_MEM) Then
                        iUp += 1
                        If (Math.Abs(Mem(iUp) - FindX) <= Tolerance) Then Return iUp
                    End If
                End While
        End Select

        Return -1
    End Function

    ' perform CIRCULAR linear search and return match position (0 to memory size -1 ) or return -1 if no match:
    ' parameters:
    ' FindX - the value to locate
    ' First - the first index to search ( if negative, searching backward starting at -First)
    ' Tolerance - acceptable error between SearchMode value and the matching memory register
    '             content. Set Tolerance to 0 for an exact match.
    ' SearchMode - if positive: circular linear search for FindX immediate next after value greater 
    '              than a memory register value.
    '              if negative: circular linear search for FindX immediate next after value smaller 
    '              than a memory register value.
    '              if 0 (default): circular linear search for FindX with Tolorance as the acceptance error.
    Protected Function CircularSearch(ByVal FindX As Double, Optional ByVal First As Integer = 0, Optional ByVal Tolerance As Double = 0, Optional ByVal SearchMode As Integer = 0) As Integer
        ' Like Search, but the scan wraps around so each register is tested once. First 9990 tests
        ' 9990 to 9999 and then 0 to 9989; First -10 tests 10 down to 0 and then 9999 down to 11.
        Dim I As Integer

        SearchMode = Math.Sign(SearchMode)

        Select Case SearchMode
            Case -1
                If (First >= 0) Then
                    For I = First To MAX_MEM
                        If (Mem(I) < FindX) Then Return I
                    Next
                    For I = 0 To First - 1
                        If (Mem(I) < FindX) Then Return I
                    Next
                Else
                    First = -First
                    For I = First To 0 Step -1
                        If (Mem(I) < FindX) Then Return I
                    Next
                    For I = MAX_MEM To First + 1 Step -1
                        If (Mem(I) < FindX) Then Return I
                    Next
                End If
            Case 1
                If (First >= 0) Then
                    For I = First To MAX_MEM
                        If (Mem(I) > FindX) Then Return I
                    Next
                    For I = 0 To First - 1
                        If (Mem(I) > FindX) Then Return I
                    Next
                Else
                    First = -First
                    For I = First To 0 Step -1
                        If (Mem(I) > FindX) Then Return I
                    Next
                    For I = MAX_MEM To First + 1 Step -1
                        If (Mem(I) > FindX) Then Return I
                    Next

                End If
            Case Else
                If (First >= 0) Then
                    For I = First To MAX_MEM
                        If (Math.Abs(Mem(I) - FindX) <= Tolerance) Then Return I
                    Next
                    For I = 0 To First - 1
                        If (Math.Abs(Mem(I) - FindX) <= Tolerance) Then Return I
                    Next
                Else
                    First = -First
                    For I = First To 0 Step -1
                        If (Math.Abs(Mem(I) - FindX) <= Tolerance) Then Return I
                    Next
                    For I = MAX_MEM To First + 1 Step -1
                        If (Math.Abs(Mem(I) - FindX) <= Tolerance) Then Return I
                    Next
                End If
        End Select
        Return -1
    End Function

    ' perform linear search first and then shift a memory register and swap contents with a memory register;
    '  return match position (0 to memory size -1 ) or return -1 if no match:
    ' parameters:
    ' FindX - the value to locate
    ' NewPosition - return new position here
    ' Shift - offset index; if negative, moving toward index 0;
    '         if positive, moving toward index MAX_MEM (9999)
    ' First - the first index to search ( if negative, searching backward starting at -First)
    ' Tolerance - acceptable error between SearchMode value and the matching memory register
    '             content. Set Tolerance to 0 for an exact match.
    Protected Function HeuristicSearch(ByVal FindX As Double, ByRef NewPosition As Integer, Optional ByVal Shift As Integer = 1, Optional ByVal First As Integer = 0, Optional ByVal Tolerance As Double = 0) As Integer
        Dim I As Integer, J As Integer, dTemp As Double

        NewPosition = -1

        If (First >= 0) Then
            For I = First To MAX_MEM
                If (Math.Abs(Mem(I) - FindX) <= Tolerance) Then
                    J = I + Shift
                    NewPosition = I
                    If (Shift < 0) Then
                        If (J >= 0) Then
                            dTemp = Mem(I)
                            Mem(I) = Mem(J)
                            Mem(J) = dTemp
                        End If
                        NewPosition = J
                    ElseIf (Shift > 0) Then
                        If (J <= MAX_MEM) Then
                            dTemp = Mem(I)
                            Mem(I) = Mem(J)
                            Mem(J) = dTemp
                        End If
                        NewPosition = J

                    End If
                    Return I
                End If
            Next
        Else
            First = -First
            If (First > MAX_MEM) Then First = MAX_MEM
            For I = First To 0 Step -1
                If (Math.Abs(Mem(I) - FindX) <= Tolerance) Then
                    J = I + Shift
                    NewPosition = I
                    If (Shift < 0) Then
                        If (J >= 0) Then
                            dTemp = Mem(I)
                            Mem(I) = Mem(J)
                            Mem(J) = dTemp
                        End If
                        NewPosition = J
                    ElseIf (Shift > 0) Then
                        If (J <= MAX_MEM) Then
                            dTemp = Mem(I)
                            Mem(I) = Mem(J)
                            Mem(J) = dTemp
                        End If
                        NewPosition = J

                    End If

                    Return I
                End If
            Next
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Reads the record layout from the stack: T is the first register, Z the number of records, Y
    ''' the fields per record and X the 1-based field to sort on. Record k occupies Y consecutive
    ''' registers starting at T + (k - 1) * Y, so T 100, Z 3 and Y 2 give records (100, 101), (102,
    ''' 103) and (104, 105).
    ''' </summary>
    Protected Sub fxSortMemAscending()
        Dim StartIndex As Integer, Count As Integer, RowCount As Integer, ColumnIndex As Integer, SortColumnIndex As Integer
        Dim I As Integer, J As Integer, I1 As Integer, I2 As Integer, bSorted As Boolean, ValTemp As Double
        Dim ArraySample(,) As Double

        StartIndex = CInt(Fix(Stack(T_STACK_REG)))
        Count = CInt(Fix(Stack(Z_STACK_REG)))
        RowCount = CInt(Fix(Stack(Y_STACK_REG)))
        SortColumnIndex = CInt(Fix(Stack(X_STACK_REG)))

        ' Indices 1 to Count and 1 to RowCount are used; row and column 0 stay empty.
        ReDim ArraySample(Count, RowCount)

        Try
            I = StartIndex
            If (I < 0 Or I > MAX_MEM) Then I = 0

            ' Drops whole records from the end until the last register used, StartIndex - 1 +
            ' Count * RowCount, is within MAX_MEM.
            J = StartIndex - 1 + Count * RowCount
            While (J > GetMaxMem)
                Count -= 1
                J = StartIndex - 1 + Count * RowCount
            End While


            ' transfer 1D memory array into a 2D arrayed referred by [1..n,1..m] subscripts
            I1 = I
            For ColumnIndex = 1 To Count
                For RowIndex = 1 To RowCount
                    ArraySample(ColumnIndex, RowIndex) = Mem(I1)
                    I1 = I1 + 1
                Next
            Next

            ' begin sorting rows in 2D array (ascending order)
            I2 = Count
            ' Gap sort: the gap shrinks by a factor of 5/11 each round, and at each gap, passes
            ' repeat until one makes no swap. Count 20 gives gaps 9, 4 and 1, and the gap-1 passes
            ' finish as a bubble sort, so the final order is fully sorted. Equal keys are never
            ' swapped.
            While I2 > 1
                I2 = CInt(Fix(5 * I2 / 11))
                If I2 < 1 Then I2 = 1
                Do
                    bSorted = True
                    For I1 = 1 To Count - I2
                        J = I1 + I2
                        ' Whole records move together, so all fields stay with their key.
                        If (ArraySample(I1, SortColumnIndex) > ArraySample(J, SortColumnIndex)) Then
                            For RowIndex = 1 To RowCount ' exchange rows
                                ValTemp = ArraySample(I1, RowIndex)
                                ArraySample(I1, RowIndex) = ArraySample(J, RowIndex)
                                ArraySample(J, RowIndex) = ValTemp
                            Next
                            bSorted = False
                        End If
                    Next
                Loop Until bSorted
            End While

            ' transfer sorted 2D array to the 1D memory array
            I1 = I
            For ColumnIndex = 1 To Count
                For RowIndex = 1 To RowCount
                    Mem(I1) = ArraySample(ColumnIndex, RowIndex)
                    I1 = I1 + 1
                Next
            Next


        Catch
            sErrMessage = "Error in SORTA"
        End Try

    End Sub

    ''' <summary>
    ''' Same layout, trimming and gap sort as fxSortMemAscending, with the comparison reversed so
    ''' larger keys come first.
    ''' </summary>
    Protected Sub fxSortMemDescending()
        Dim StartIndex As Integer, Count As Integer, RowCount As Integer, ColumnIndex As Integer, SortColumnIndex As Integer
        Dim I As Integer, J As Integer, I1 As Integer, I2 As Integer, bSorted As Boolean, ValTemp As Double
        Dim ArraySample(,) As Double

        StartIndex = CInt(Fix(Stack(T_STACK_REG)))
        Count = CInt(Fix(Stack(Z_STACK_REG)))
        RowCount = CInt(Fix(Stack(Y_STACK_REG)))
        SortColumnIndex = CInt(Fix(Stack(X_STACK_REG)))

        ReDim ArraySample(Count, RowCount)

        Try
            I = StartIndex
            If (I < 0 Or I > MAX_MEM) Then I = 0

            J = StartIndex - 1 + Count * RowCount
            While (J > GetMaxMem)
                Count -= 1
                J = StartIndex - 1 + Count * RowCount
            End While


            ' transfer 1D memory array into a 2D arrayed referred by [1..n,1..m] subscripts
            I1 = I
            For ColumnIndex = 1 To Count
                For RowIndex = 1 To RowCount
                    ArraySample(ColumnIndex, RowIndex) = Mem(I1)
                    I1 = I1 + 1
                Next
            Next

            ' begin sorting rows in 2D array (descending order)
            I2 = Count
            While I2 > 1
                I2 = CInt(Fix(5 * I2 / 11))
                If I2 < 1 Then I2 = 1
                Do
                    bSorted = True
                    For I1 = 1 To Count - I2
                        J = I1 + I2
                        If (ArraySample(I1, SortColumnIndex) < ArraySample(J, SortColumnIndex)) Then
                            For RowIndex = 1 To RowCount ' exchange rows
                                ValTemp = ArraySample(I1, RowIndex)
                                ArraySample(I1, RowIndex) = ArraySample(J, RowIndex)
                                ArraySample(J, RowIndex) = ValTemp
                            Next
                            bSorted = False
                        End If
                    Next
                Loop Until bSorted
            End While

            ' transfer sorted 2D array to the 1D memory array
            I1 = I
            For ColumnIndex = 1 To Count
                For RowIndex = 1 To RowCount
                    Mem(I1) = ArraySample(ColumnIndex, RowIndex)
                    I1 = I1 + 1
                Next
            Next


        Catch
            sErrMessage = "Error in SORTD"
        End Try

    End Sub

    Public Function GetX() As Double
        Return Stack(X_STACK_REG)
    End Function

    Public Function GetY() As Double
        Return Stack(Y_STACK_REG)
    End Function

    Public Function GetZ() As Double
        Return Stack(Z_STACK_REG)
    End Function

    Public Function GetT() As Double
        Return Stack(T_STACK_REG)
    End Function


    ''' <summary>
    ''' Prints T down to X, each through Output with the current display format.
    ''' </summary>
    Public Sub ShowStack()
        Console.WriteLine("T: " & Output(Stack(T_STACK_REG)))
        Console.WriteLine("Z: " & Output(Stack(Z_STACK_REG)))
        Console.WriteLine("Y: " & Output(Stack(Y_STACK_REG)))
        Console.WriteLine("X: " & Output(Stack(X_STACK_REG)))
    End Sub

    ''' <summary>
    ''' Overwrites X with no stack lift and no LastStack snapshot.
    ''' </summary>
    Public Sub PutX(ByVal X As Double)
        Stack(X_STACK_REG) = X
    End Sub


    ''' <summary>
    ''' An index outside 0 to MAX_MEM throws inside the Try; the message is recorded, 0 is returned,
    ''' and Calc stops after the current token.
    ''' </summary>
    Public Function GetMem(ByVal I As Integer) As Double
        Try
            Return Mem(I)
        Catch
            sErrMessage = "Index out AddressOf range Integer QGetMem"
            Return 0.0
        End Try

    End Function


    ''' <summary>
    ''' Out-of-range writes are dropped with a message, as in GetMem.
    ''' </summary>
    Public Sub SetMem(ByVal I As Integer, ByVal X As Double)
        Try
            Mem(I) = X
        Catch
            sErrMessage = "Index out AddressOf range Integer QSetMem"
        End Try
    End Sub


    ''' <summary>
    ''' Copies Y registers from a source start to a destination start, both packed in X as
    ''' source.dddd. X 5.0100 with Y 3 copies Mem(5), Mem(6) and Mem(7) into Mem(100), Mem(101) and
    ''' Mem(102).
    ''' </summary>
    Public Sub MemCopy()
        Dim I As Integer, J1 As Integer, J2 As Integer, N As Integer, K As Integer
        ' Decimal keeps the fraction's digits exact (1.0005 gives 5, not 4.9999...).
        Dim rng As Decimal
        K = 0
        rng = Stack(X_STACK_REG)
        J1 = CInt(Fix(rng))
        rng = rng - J1
        rng = SCALE * rng
        J2 = CInt(Fix(rng))
        N = CInt(Fix(Stack(Y_STACK_REG)))
        Try
            ' Copies upward one register at a time; an index outside the memory ends the loop
            ' through the empty Catch without a message.
            For I = J1 To J1 + N - 1
                Mem(J2) = Mem(I)
                J2 = J2 + 1
                K = K + 1
            Next
        Catch
        End Try
        ' Pushes the number of registers copied, which is less than Y when the loop was cut short.
        Enter(K)
    End Sub

    ''' <summary>
    ''' Exchanges Y pairs of registers between two blocks packed in X as in MemCopy, then pushes the
    ''' number of pairs swapped. X 0.0050 with Y 2 exchanges Mem(0) with Mem(50) and Mem(1) with
    ''' Mem(51).
    ''' </summary>
    Public Sub MemSwap()
        Dim I As Integer, J1 As Integer, J2 As Integer, N As Integer, K As Integer
        Dim rng As Decimal, Tmp As Double
        K = 0
        rng = Stack(X_STACK_REG)
        J1 = CInt(Fix(rng))
        rng = rng - J1
        rng = SCALE * rng
        J2 = CInt(Fix(rng))
        N = CInt(Fix(Stack(Y_STACK_REG)))
        Try
            For I = 1 To N
                Tmp = Mem(J1)
                Mem(J1) = Mem(J2)
                Mem(J2) = Tmp
                J1 = J1 + 1
                J2 = J2 + 1
                K = K + 1
            Next
        Catch
        End Try
        Enter(K)
    End Sub

    Protected Function GetErrMessage() As String
        Return sErrMessage
    End Function

    ''' <summary>
    ''' Calc calls this before the first token of each expression.
    ''' </summary>
    Protected Sub ClearErrMessage()
        sErrMessage = ""
        bErr = False
    End Sub

    ''' <summary>
    ''' Zeroes the four registers; LastStack and memory are untouched.
    ''' </summary>
    Public Sub ClrStk()
        For I = 1 To STACK_SIZE
            Stack(I) = 0
        Next
    End Sub

    ''' <summary>
    ''' Zeroes a register range packed as in fxMFill; the default 0 clears all of memory.
    ''' </summary>
    Private Sub ClearMem(Optional ByVal Range As Decimal = 0)
        Dim I1 As Integer = 0, I2 As Integer = MAX_MEM, IStep As Integer = 1

        If (Range > 0) Then
            I1 = CInt(Fix(Range))
            Range = (Range - I1) * SCALE
            I2 = CInt(Fix(Range))
            Range = (Range - I2) * 100
            IStep = CInt(Math.Max(1, Fix(Range)))
        End If

        For I = I1 To I2 Step IStep
            Mem(I) = 0
        Next
    End Sub

    ''' <summary>
    ''' Y + X replaces Y and X, and the stack drops. The result is checked first: an infinite or NaN
    ''' sum leaves the stack and LastStack as they were and records a message. Y 6, X 2, Z 3, T 4
    ''' gives X 8, Y 3, Z 4, T 4, and LASTX then recalls 2.
    ''' </summary>
    Private Sub Add()
        Dim X As Double, Y As Double, Z As Double

        X = Stack(X_STACK_REG)
        Y = Stack(Y_STACK_REG)
        Try
            Z = Y + X
            If Not (Double.IsInfinity(Z) Or Double.IsNaN(Z)) Then
                BackupStack()
                Pop2()
                Stack(X_STACK_REG) = Z
            Else
                If (Double.IsInfinity(Z)) Then
                    sErrMessage = "Overflow in adding " & CStr(Y) & " to " & CStr(X)
                Else
                    sErrMessage = "Error in adding " & CStr(Y) & " to " & CStr(X)
                End If
            End If
        Catch
            sErrMessage = "Overflow/Error in adding " & CStr(Y) & " to " & CStr(X)
        End Try
    End Sub

    ''' <summary>
    ''' Computes Y - X with the same check and drop as Add: Y 6 and X 2 give 4.
    ''' </summary>
    Private Sub Subtract()
        Dim X As Double, Y As Double, Z As Double
        X = Stack(X_STACK_REG)
        Y = Stack(Y_STACK_REG)
        Try
            Z = Y - X
            If Not (Double.IsInfinity(Z) Or Double.IsNaN(Z)) Then
                BackupStack()
                Pop2()
                Stack(X_STACK_REG) = Z
            Else
                If (Double.IsInfinity(Z)) Then
                    sErrMessage = "Overflow in subtracting " & CStr(X) & " freom " & CStr(Y)
                Else
                    sErrMessage = "Error in subtracting " & CStr(X) & " freom " & CStr(Y)
                End If
            End If
        Catch
            sErrMessage = "Overflow/Error in subtracting " & CStr(X) & " from " & CStr(Y)
        End Try
    End Sub

    ''' <summary>
    ''' Y * X, checked and dropped as in Add.
    ''' </summary>
    Private Sub Multiply()
        Dim X As Double, Y As Double, Z As Double
        X = Stack(X_STACK_REG)
        Y = Stack(Y_STACK_REG)
        Try
            Z = Y * X
            If Not (Double.IsInfinity(Z) Or Double.IsNaN(Z)) Then
                BackupStack()
                Pop2()
                Stack(X_STACK_REG) = Z
            Else
                If (Double.IsInfinity(Z)) Then
                    sErrMessage = "Overflow in multiplying " & CStr(Y) & " by " & CStr(X)
                Else
                    sErrMessage = "Error in multiplying " & CStr(Y) & " by " & CStr(X)
                End If
            End If
        Catch
            sErrMessage = "Overflow/Error in multiplying " & CStr(Y) & " by " & CStr(X)
        End Try
    End Sub

    ''' <summary>
    ''' Y / X. Dividing by zero gives an infinity or NaN in Double arithmetic rather than an
    ''' exception, so the check records a message and leaves the stack unchanged.
    ''' </summary>
    Private Sub Divide()
        Dim X As Double, Y As Double, Z As Double
        X = Stack(X_STACK_REG)
        Y = Stack(Y_STACK_REG)
        Try
            Z = Y / X
            If Not (Double.IsInfinity(Z) Or Double.IsNaN(Z)) Then
                BackupStack()
                Pop2()
                Stack(X_STACK_REG) = Z
            Else
                If (Double.IsInfinity(Z)) Then
                    sErrMessage = "Overflow in dividing " & CStr(Y) & " by " & CStr(X)
                Else
                    sErrMessage = "Error in dividing " & CStr(Y) & " by " & CStr(X)
                End If
            End If
        Catch
            sErrMessage = "Overflow in dividing " & CStr(Y) & " by " & CStr(X)
        End Try
    End Sub

    ''' <summary>
    ''' Y raised to the power X: 2 ^ 10 gives 1024. A negative base with a fractional power yields
    ''' NaN and is rejected by the check.
    ''' </summary>
    Private Sub Exponentiate()
        Dim X As Double, Y As Double, Z As Double
        X = Stack(X_STACK_REG)
        Y = Stack(Y_STACK_REG)
        Try
            Z = Y ^ X
            If Not (Double.IsInfinity(Z) Or Double.IsNaN(Z)) Then
                BackupStack()
                Pop2()
                Stack(X_STACK_REG) = Z
            Else
                If (Double.IsInfinity(Z)) Then
                    sErrMessage = "Overflow in raising " & CStr(Y) & " to the power " & CStr(X)
                Else
                    sErrMessage = "Error in raising " & CStr(Y) & " to the power " & CStr(X)
                End If
            End If
        Catch
            sErrMessage = "Overflow in raising " & CStr(Y) & " to the power " & CStr(X)
        End Try
    End Sub

    ''' <summary>
    ''' The index is the token text after STO, as joined by Calc ("STO 12" becomes "STO12"); X is
    ''' stored without changing the stack.
    ''' </summary>
    Private Sub Sto(ByVal s As String)
        Dim I As Integer
        I = ParseInt(s)
        If (I >= 0) And (I <= MAX_MEM) Then
            Mem(I) = Stack(X_STACK_REG)
        Else
            sErrMessage = "Index out of range in STO command"
        End If
    End Sub

    Private Sub StoPlus(ByVal s As String)
        Dim I As Integer
        I = ParseInt(s)
        If (I >= 0) And (I <= MAX_MEM) Then
            Mem(I) += Stack(X_STACK_REG)
        Else
            sErrMessage = "Index out of range in STOPLUS command"
        End If
    End Sub

    Private Sub StoMinus(ByVal s As String)
        Dim I As Integer
        I = ParseInt(s)
        If (I >= 0) And (I <= MAX_MEM) Then
            Mem(I) -= Stack(X_STACK_REG)
        Else
            sErrMessage = "Index out of range in STOMINUS command"
        End If
    End Sub

    Private Sub StoMult(ByVal s As String)
        Dim I As Integer
        I = ParseInt(s)
        If (I >= 0) And (I <= MAX_MEM) Then
            Mem(I) *= Stack(X_STACK_REG)
        Else
            sErrMessage = "Index out of range in STOMULT command"
        End If
    End Sub

    ''' <summary>
    ''' A zero X is refused with the same message as a bad index.
    ''' </summary>
    Private Sub StoDiv(ByVal s As String)
        Dim I As Integer
        I = ParseInt(s)
        If (I >= 0) And (I <= MAX_MEM) And (Stack(X_STACK_REG) <> 0.0) Then
            Mem(I) /= Stack(X_STACK_REG)
        Else
            sErrMessage = "Index out of range in STODIV command or Divide by zero error"
        End If
    End Sub

    ''' <summary>
    ''' Indirect store: Mem(I) holds the target index, rounded by CInt after Abs, so Mem(3) = 12.6
    ''' sends X to Mem(13).
    ''' </summary>
    Private Sub StoInd(ByVal s As String)
        Dim I As Integer, J As Integer
        I = ParseInt(s)
        If (I >= 0) And (I <= MAX_MEM) Then
            J = CInt(Math.Abs(Mem(I)))
            If (J >= 0) And (J <= MAX_MEM) Then
                Mem(J) = Stack(X_STACK_REG)
            Else
                sErrMessage = "Indirect index out of range in STOIND command"
            End If
        Else
            sErrMessage = "Index out of range in STOIND command"
        End If
    End Sub

    Private Sub StoIndPlus(ByVal s As String)
        Dim I As Integer, J As Integer
        I = ParseInt(s)
        If (I >= 0) And (I <= MAX_MEM) Then
            J = CInt(Math.Abs(Mem(I)))
            If (J >= 0) And (J <= MAX_MEM) Then
                Mem(J) += Stack(X_STACK_REG)
            Else
                sErrMessage = "Indirect index out of range in STOINDPLUS command"
            End If
        Else
            sErrMessage = "Index out of range in STOINDPLUS command"
        End If
    End Sub

    Private Sub StoIndMinus(ByVal s As String)
        Dim I As Integer, J As Integer
        I = ParseInt(s)
        If (I >= 0) And (I <= MAX_MEM) Then
            J = CInt(Math.Abs(Mem(I)))
            If (J >= 0) And (J <= MAX_MEM) Then
                Mem(J) -= Stack(X_STACK_REG)
            Else
                sErrMessage = "Indirect index out of range in STOINDMINUS command"
            End If
        Else
            sErrMessage = "Index out of range in STOINDMINUS command"
        End If
    End Sub

    Private Sub StoIndMult(ByVal s As String)
        Dim I As Integer, J As Integer
        I = ParseInt(s)
        If (I >= 0) And (I <= MAX_MEM) Then
            J = CInt(Math.Abs(Mem(I)))
            If (J >= 0) And (J <= MAX_MEM) Then
                Mem(J) *= Stack(X_STACK_REG)
            Else
                sErrMessage = "Indirect index out of range in STOINDMULT command"
            End If
        Else
            sErrMessage = "Index out of range in STOINDPLUS command"
        End If
    End Sub

    ''' <summary>
    ''' A zero divisor and a bad target index share one message.
    ''' </summary>
    Private Sub StoIndDiv(ByVal s As String)
        Dim I As Integer, J As Integer
        I = ParseInt(s)
        If (I >= 0) And (I <= MAX_MEM) Then
            J = CInt(Math.Abs(Mem(I)))
            If (J >= 0) And (J <= MAX_MEM) And (Stack(X_STACK_REG) <> 0.0) Then
                Mem(J) /= Stack(X_STACK_REG)
            Else
                sErrMessage = "Indirect index out of range in STOINDDIV command"
            End If
        Else
            sErrMessage = "Index out of range in STOINDDIV command"
        End If
    End Sub

    ''' <summary>
    ''' Pushes Mem(I) with a stack lift; Abs folds negative parsed indices to positive.
    ''' </summary>
    Private Sub Rcl(ByVal s As String)
        Dim I As Integer
        I = Math.Abs(ParseInt(s))
        If (I >= 0) And (I <= MAX_MEM) Then
            Enter(Mem(I))
        Else
            sErrMessage = "Index out of range in RCL command"
        End If
    End Sub

    ''' <summary>
    ''' Adds Mem(I) to X in place, with no lift and no snapshot.
    ''' </summary>
    Private Sub RclPlus(ByVal s As String)
        Dim I As Integer
        I = Math.Abs(ParseInt(s))
        If (I >= 0) And (I <= MAX_MEM) Then
            Stack(X_STACK_REG) += Mem(I)
        Else
            sErrMessage = "Index out of range in RCLPLUS command"
        End If
    End Sub

    Private Sub RclMinus(ByVal s As String)
        Dim I As Integer
        I = Math.Abs(ParseInt(s))
        If (I >= 0) And (I <= MAX_MEM) Then
            Stack(X_STACK_REG) -= Mem(I)
        Else
            sErrMessage = "Index out of range in RCLMINUS command"
        End If
    End Sub

    Private Sub RclMult(ByVal s As String)
        Dim I As Integer
        I = Math.Abs(ParseInt(s))
        If (I >= 0) And (I <= MAX_MEM) Then
            Stack(X_STACK_REG) *= Mem(I)
        Else
            sErrMessage = "Index out of range in RCLMULT command"
        End If
    End Sub

    ''' <summary>
    ''' Refuses a zero register with its own message; X is unchanged on either error.
    ''' </summary>
    Private Sub RclDiv(ByVal s As String)
        Dim I As Integer
        I = Math.Abs(ParseInt(s))
        If (I >= 0) And (I <= MAX_MEM) Then
            If (Mem(I) <> 0.0) Then
                Stack(X_STACK_REG) /= Mem(I)
            Else
                sErrMessage = "Division by zero in RCLDIV command"
            End If
        Else
            sErrMessage = "Index out of range in RCLDIV command"
        End If
    End Sub

    ''' <summary>
    ''' Indirect recall: Mem(I) holds the index of the register to push, rounded as in StoInd.
    ''' </summary>
    Private Sub RclInd(ByVal s As String)
        Dim I As Integer, J As Integer
        I = Math.Abs(ParseInt(s))
        If (I >= 0) And (I <= MAX_MEM) Then
            J = CInt(Math.Abs(Mem(I)))
            If (J >= 0) And (J <= MAX_MEM) Then
                Enter(Mem(J))
            Else
                sErrMessage = "Indirect index out of range in RCLIND command"
            End If
        Else
            sErrMessage = "Index out of range in RCLIND command"
        End If
    End Sub

    Private Sub RclIndPlus(ByVal s As String)
        Dim I As Integer, J As Integer
        I = Math.Abs(ParseInt(s))
        If (I >= 0) And (I <= MAX_MEM) Then
            J = CInt(Math.Abs(Mem(I)))
            If (J >= 0) And (J <= MAX_MEM) Then
                Stack(X_STACK_REG) += Mem(J)
            Else
                sErrMessage = "Indirect index out of range in RCLINDPLUS command"
            End If
        Else
            sErrMessage = "Index out of range in RCLINDPLUS command"
        End If
    End Sub

    Private Sub RclIndMinus(ByVal s As String)
        Dim I As Integer, J As Integer
        I = Math.Abs(ParseInt(s))
        If (I >= 0) And (I <= MAX_MEM) Then
            J = CInt(Math.Abs(Mem(I)))
            If (J >= 0) And (J <= MAX_MEM) Then
                Stack(X_STACK_REG) -= Mem(J)
            Else
                sErrMessage = "Indirect index out of range in RCLINDMINUS command"
            End If
        Else
            sErrMessage = "Index out of range in RCLINDMINUS command"
        End If
    End Sub

    Private Sub RclIndMult(ByVal s As String)
        Dim I As Integer, J As Integer
        I = Math.Abs(ParseInt(s))
        If (I >= 0) And (I <= MAX_MEM) Then
            J = CInt(Math.Abs(Mem(I)))
            If (J >= 0) And (J <= MAX_MEM) Then
                Stack(X_STACK_REG) *= Mem(J)
            Else
                sErrMessage = "Indirect index out of range in RCLINDMULT command"
            End If
        Else
            sErrMessage = "Index out of range in RCLINDMULT command"
        End If
    End Sub

    Private Sub RclIndDiv(ByVal s As String)
        Dim I As Integer, J As Integer
        I = Math.Abs(ParseInt(s))
        If (I >= 0) And (I <= MAX_MEM) Then
            J = CInt(Math.Abs(Mem(I)))
            If (J >= 0) And (J <= MAX_MEM) Then
                If (Mem(J) <> 0.0) Then
                    Stack(X_STACK_REG) /= Mem(J)
                Else
                    sErrMessage = "Division by zero in RCLINDDIVcommand"
                End If

            Else
                sErrMessage = "Indirect index out of range in RCLINDDIVcommand"
            End If
        Else
            sErrMessage = "Index out of range in RCLINDDIV command"
        End If
    End Sub

    ''' <summary>
    ''' Zero and negative arguments are refused: X stays as it was and a message stops Calc.
    ''' </summary>
    Private Sub fxLn()
        If Stack(X_STACK_REG) > 0 Then
            BackupStack()
            Stack(X_STACK_REG) = Math.Log(Stack(X_STACK_REG))
        Else
            sErrMessage = "Negative argument for ln(" & CStr(Stack(X_STACK_REG)) & ")"
        End If
    End Sub

    Private Sub fxLog()
        If Stack(X_STACK_REG) > 0 Then
            BackupStack()
            Stack(X_STACK_REG) = Math.Log10(Stack(X_STACK_REG))
        Else
            sErrMessage = "Negative argument for log(" & CStr(Stack(X_STACK_REG)) & ")"
        End If
    End Sub

    ''' <summary>
    ''' No domain check, so a large X gives positive infinity in X.
    ''' </summary>
    Private Sub fxExp()
        BackupStack()
        Stack(X_STACK_REG) = Math.Exp(Stack(X_STACK_REG))
    End Sub

    Private Sub fx10()
        BackupStack()
        Stack(X_STACK_REG) = 10 ^ Stack(X_STACK_REG)
    End Sub

    ''' <summary>
    ''' Zero is refused; any other X is replaced by its reciprocal.
    ''' </summary>
    Private Sub fxReciprocal()
        If Stack(X_STACK_REG) <> 0 Then
            BackupStack()
            Stack(X_STACK_REG) = 1.0 / Stack(X_STACK_REG)
        Else
            sErrMessage = "Zero argument for 1/x"
        End If
    End Sub

    Private Sub fxSqrt()
        If Stack(X_STACK_REG) >= 0 Then
            BackupStack()
            Stack(X_STACK_REG) = Math.Sqrt(Stack(X_STACK_REG))
        Else
            sErrMessage = "Negative argument for sqrt(" & CStr(Stack(X_STACK_REG)) & ")"
        End If
    End Sub

    Private Sub fxX2()
        BackupStack()
        Stack(X_STACK_REG) = Sqr(Stack(X_STACK_REG))
    End Sub

    ''' <summary>
    ''' The argument is in radians.
    ''' </summary>
    Private Sub fxSin()
        BackupStack()
        Stack(X_STACK_REG) = Math.Sin(Stack(X_STACK_REG))
    End Sub

    Private Sub fxCos()
        BackupStack()
        Stack(X_STACK_REG) = Math.Cos(Stack(X_STACK_REG))
    End Sub

    Private Sub fxTan()
        BackupStack()
        Stack(X_STACK_REG) = Math.Tan(Stack(X_STACK_REG))
    End Sub

    ''' <summary>
    ''' Degrees: the argument is scaled by pi / 180, so 30 gives 0.5 up to rounding.
    ''' </summary>
    Private Sub fxSind()
        BackupStack()
        Stack(X_STACK_REG) = Math.Sin(Stack(X_STACK_REG) * Math.PI / 180.0)
    End Sub

    Private Sub fxCosd()
        BackupStack()
        Stack(X_STACK_REG) = Math.Cos(Stack(X_STACK_REG) * Math.PI / 180.0)
    End Sub

    Private Sub fxTand()
        BackupStack()
        Stack(X_STACK_REG) = Math.Tan(Stack(X_STACK_REG) * Math.PI / 180.0)
    End Sub

    Private Sub fxSinh()
        BackupStack()
        Stack(X_STACK_REG) = Math.Sinh(Stack(X_STACK_REG))
    End Sub

    Private Sub fxCosh()
        BackupStack()
        Stack(X_STACK_REG) = Math.Cosh(Stack(X_STACK_REG))
    End Sub

    Private Sub fxTanh()
        BackupStack()
        Stack(X_STACK_REG) = Math.Tanh(Stack(X_STACK_REG))
    End Sub

    ''' <summary>
    ''' Arguments outside -1 to 1 are refused without touching X.
    ''' </summary>
    Private Sub fxArcSin()
        If (Math.Abs(Stack(X_STACK_REG)) <= 1) Then
            BackupStack()
            Stack(X_STACK_REG) = Math.Asin(Stack(X_STACK_REG))
        Else
            sErrMessage = "Invalid argument for arc sin(" & CStr(Stack(X_STACK_REG)) & ")"
        End If
    End Sub

    Private Sub fxArcCos()
        If (Math.Abs(Stack(X_STACK_REG)) <= 1) Then
            BackupStack()
            Stack(X_STACK_REG) = Math.Acos(Stack(X_STACK_REG))
        Else
            sErrMessage = "Invalid argument for arc cos(" & CStr(Stack(X_STACK_REG)) & ")"
        End If
    End Sub

    Private Sub fxArcTan()
        BackupStack()
        Stack(X_STACK_REG) = Math.Atan(Stack(X_STACK_REG))
    End Sub

    ''' <summary>
    ''' The result is converted to degrees, so 0.5 gives 30.
    ''' </summary>
    Private Sub fxArcSind()
        If (Math.Abs(Stack(X_STACK_REG)) <= 1) Then
            BackupStack()
            Stack(X_STACK_REG) = Math.Asin(Stack(X_STACK_REG)) * 180.0 / Math.PI
        Else
            sErrMessage = "Invalid argument for arc sind(" & CStr(Stack(X_STACK_REG)) & ")"
        End If
    End Sub

    Private Sub fxArcCosd()
        If (Math.Abs(Stack(X_STACK_REG)) <= 1) Then
            BackupStack()
            Stack(X_STACK_REG) = Math.Acos(Stack(X_STACK_REG)) * 180.0 / Math.PI
        Else
            sErrMessage = "Invalid argument for arc cosd(" & CStr(Stack(X_STACK_REG)) & ")"
        End If
    End Sub

    Private Sub fxArcTand()
        BackupStack()
        Stack(X_STACK_REG) = Math.Atan(Stack(X_STACK_REG)) * 180.0 / Math.PI
    End Sub


    ''' <summary>
    ''' Fix truncates toward zero: -2.7 becomes -2, and FRAC of -2.7 is -0.7.
    ''' </summary>
    Private Sub fxInt()
        BackupStack()
        Stack(X_STACK_REG) = Fix(Stack(X_STACK_REG))
    End Sub

    Private Sub fxFrac()
        BackupStack()
        Stack(X_STACK_REG) = Stack(X_STACK_REG) - Fix(Stack(X_STACK_REG))
    End Sub

    ''' <summary>
    ''' Product N * (N - 1) * ... * 2 in Double. An N of 0, 1 or less gives 1, and from 171 on the
    ''' product overflows to infinity.
    ''' </summary>
    Private Function Factorial(ByVal N As Integer) As Double
        Dim X As Double = 1.0
        While (N > 1)
            X = X * N
            N -= 1
        End While
        Return X
    End Function


    ''' <summary>
    ''' Product of the integers from Y to X; Y stays on the stack and X is replaced.
    ''' </summary>
    Private Sub fxIncFact()
        BackupStack()
        Stack(X_STACK_REG) = IncFactorial(CInt(Fix(Stack(Y_STACK_REG))), CInt(Fix(Stack(X_STACK_REG))))
    End Sub

    ''' <summary>
    ''' Inclusive product between the two bounds, in either order: 3 and 5 give 3 * 4 * 5 = 60.
    ''' </summary>
    Private Function IncFactorial(ByVal First As Integer, ByVal Last As Integer) As Double
        Dim X As Double = 1.0, I As Integer
        If (First > Last) Then
            I = First
            First = Last
            Last = I
        End If
        For I = First To Last
            X = X * I
        Next
        Return X
    End Function

    Private Sub fxFact()
        BackupStack()
        Stack(X_STACK_REG) = Factorial(CInt(Fix(Stack(X_STACK_REG))))
    End Sub

    ''' <summary>
    ''' M! / (M - N)!; when M &lt; N the result is positive infinity.
    ''' </summary>
    Private Function Permutation(ByVal M As Integer, ByVal N As Integer) As Double
        Try
            If (M >= N) Then
                Permutation = Factorial(M) / Factorial(M - N)
            Else
                Permutation = Double.PositiveInfinity
            End If
        Catch
            bErr = True
            sErrMessage = "Math error in the Permutation function(" & CStr(M) & "," & CStr(N) & ")"
            Permutation = 0
        End Try
    End Function

    ''' <summary>
    ''' M comes from X and N from Y: X 5 and Y 2 give 5! / 3! = 20, which replaces X after Y is
    ''' dropped.
    ''' </summary>
    Private Sub fxPermutation()
        BackupStack()
        Dim temp As Double = Permutation(CInt(Fix(Stack(X_STACK_REG))), CInt(Fix(Stack(Y_STACK_REG))))
        Pop2()
        Stack(X_STACK_REG) = temp
    End Sub

    ''' <summary>
    ''' M! / ((M - N)! N!), and positive infinity when M &lt; N.
    ''' </summary>
    Private Function Combination(ByVal M As Integer, ByVal N As Integer) As Double
        Try
            If (M >= N) Then
                Combination = Factorial(M) / Factorial(M - N) / Factorial(N)
            Else
                Combination = Double.PositiveInfinity
            End If
        Catch
            bErr = True
            sErrMessage = "Math error in the Combination function(" & CStr(M) & "," & CStr(N) & ")"
            Combination = 0.0
        End Try
    End Function

    ''' <summary>
    ''' Same stack layout as PERM: X 5 and Y 2 give 10.
    ''' </summary>
    Private Sub fxCombination()
        BackupStack()
        Dim temp As Double = Combination(CInt(Fix(Stack(X_STACK_REG))), CInt(Fix(Stack(Y_STACK_REG))))
        Pop2()
        Stack(X_STACK_REG) = temp
    End Sub

    ''' <summary>
    ''' Reduces X to at most 1 by stepping down and multiplying the stepped values into Y, then
    ''' divides Y by a 26-term power series R in the reduced X. For 3.5 the loop visits 2.5, 1.5 and
    ''' 0.5, so Y = 2.5 * 1.5 * 0.5 = 1.875 and the series is evaluated at 0.5.
    ''' </summary>
    Private Function Gamma(ByVal X As Double)
        ' Returns the Gamma function of X according to NAG Library Specifications.
        ' NAG Utility function
        ' Document updated 13 July 2011

        Static g(26) As Double
        Static i As Integer
        Dim Y As Double, R As Double
        Dim j As Integer
        Dim Sum As Double, z As Double


        ' The Static table is filled on the first call, and 123 marks it as filled for later
        ' calls.
        If i <> 123 Then
            i = 123
            g(1) = 1.0
            g(2) = 0.577215664901533
            g(3) = -0.655878071520254
            g(4) = -0.0420026350340952
            g(5) = 0.166538611382292
            g(6) = -0.0421977345555443
            g(7) = -0.009621971527877
            g(8) = 0.007218943246663
            g(9) = -0.0011651675918591
            g(10) = -0.0002152416741149
            g(11) = 0.0001280502823882
            g(12) = -2.01348547807E-05
            g(13) = -1.25049348311E-06
            g(14) = 1.13302723202E-06
            g(15) = -2.0563384173E-07
            g(16) = 6.116095E-09
            g(17) = 5.00200753E-09
            g(18) = -1.1812746E-09
            g(19) = 1.0434271E-10
            g(20) = 7.78234E-12
            g(21) = -3.6968E-12
            g(22) = 5.1E-13
            g(23) = -2.06E-14
            g(24) = -5.4E-15
            g(25) = 1.4E-15
            g(26) = 1.0E-16
        End If
        Y = 1
        While X > 1.0
            X = X - 1.0
            Y = X * Y
        End While
        R = 0.0
        z = X
        For j = 1 To 26
            Sum = g(j) * z
            R = R + Sum
            z = z * X
        Next j
        Gamma = (Y / R)
    End Function

    Private Sub fxGamma()
        BackupStack()
        Stack(X_STACK_REG) = Gamma(Stack(X_STACK_REG))
    End Sub

    ''' <summary>
    ''' Returns -1 for a negative X or a non-positive a, and 0 at X = 0. Otherwise, a of 100 or more
    ''' uses the quadrature IncGammaApprox, X below a + 1 uses the series GammSer, and larger X
    ''' takes 1 minus the continued fraction GammCf.
    ''' </summary>
    Private Function IncGamma(ByVal X As Double, ByVal a As Double) As Double
        If (X < 0.0 Or a <= 0.0) Then
            IncGamma = -1.0
        ElseIf (X = 0) Then
            IncGamma = 0.0
        ElseIf (Fix(a) >= 100) Then
            IncGamma = IncGammaApprox(a, X, True)
        ElseIf (X < a + 1.0) Then
            IncGamma = GammSer(a, X)
        Else
            IncGamma = 1.0 - GammCf(a, X)
        End If
    End Function

    ''' <summary>
    ''' X supplies the variable and Y the parameter a; Y stays on the stack.
    ''' </summary>
    Private Sub fxIncGamma()
        BackupStack()
        Stack(X_STACK_REG) = IncGamma(Stack(X_STACK_REG), Stack(Y_STACK_REG))
    End Sub

    ''' <summary>
    ''' Series: each term multiplies the last by x / (a + k). Summation stops when a term falls
    ''' below 1e-10 of the sum, and the sum is scaled by exp(-x + a ln x - Gln).
    ''' </summary>
    Private Function GammSer(ByVal a As Double, ByVal x As Double) As Double
        Dim sum As Double, del As Double, ap As Double

        Gln = LnGamma(a)
        ap = a
        del = 1 / a
        sum = del
        While (True)
            ap = ap + 1
            del *= x / ap
            sum = sum + del
            If (Math.Abs(del) < Math.Abs(sum) * 1.0E-10) Then
                GammSer = sum * Math.Exp(-x + a * Math.Log(x) - (Gln))
                Exit Function
            End If
        End While
    End Function

    ''' <summary>
    ''' Continued fraction evaluated forward with running ratios c and d. It stops when a factor del
    ''' is within 1e-10 of 1, and the product h is scaled by the same exp(-x + a ln x - Gln) factor
    ''' as GammSer.
    ''' </summary>
    Private Function GammCf(ByVal a As Double, ByVal x As Double) As Double
        Dim i0 As Integer
        Dim an As Double, b As Double, c As Double, d As Double, del As Double, h As Double

        ' A tiny positive number stands in for a zero denominator of the continued fraction.
        Const FPMIN As Double = 1.0E-30
        Gln = LnGamma(a)
        b = x + 1.0 - a
        c = 1.0 / FPMIN
        d = 1.0 / b
        h = d

        For i0 = 1 To Int32.MaxValue

            an = -i0 * (i0 - a)
            b = b + 2.0
            d = an * d + b
            If (Math.Abs(d) < FPMIN) Then d = FPMIN
            c = b + an / c
            If (Math.Abs(c) < FPMIN) Then c = FPMIN
            d = 1 / d
            del = d * c
            h = h * del
            If (Math.Abs(del - 1.0) <= 1.0E-10) Then Exit For
        Next
        GammCf = Math.Exp(-x + a * Math.Log(x) - (Gln)) * h
    End Function

    ''' <summary>
    ''' For large a, integrates from x to a limit mu using 18 fixed node and weight pairs. mu lies
    ''' beyond both x and a - 1 by several multiples of sqrt(a - 1), and is clamped at 0 on the low
    ''' side. psig chooses which form of the result is returned.
    ''' </summary>
    Private Function IncGammaApprox(ByVal a As Double, ByVal x As Double, ByVal psig As Boolean) As Double
        Dim j As Integer, am1 As Double, lna As Double, sq As Double, mu As Double, sum As Double, ans As Double, temp As Double

        Dim xu() As Double = New Double() {0.0021695375159141994, 0.011413521097787704, 0.027972308950302116, 0.05172701560049242, 0.08250222548434094, 0.12007019910960293, 0.1641528330075247, 0.21442376986779355, 0.27051082840644336, 0.33199876341447887, 0.39843234186401943, 0.46931971407375483, 0.5441360555665797, 0.6223274528803108, 0.7033150046559717, 0.7864991076831345, 0.8712638961906152, 0.9569818015262914}
        Dim t() As Double = New Double() {0.005565719664244557, 0.01291594728406542, 0.020181515297735382, 0.027298621498568734, 0.03421381077029954, 0.04087575092364326, 0.04723508349026558, 0.05324471397775969, 0.0588601442453248, 0.06403979735501548, 0.06874532383573641, 0.07294188500565309, 0.07659841064587064, 0.07968782891207167, 0.0821872667043397, 0.08407821897966195, 0.08534668573933872, 0.08598327567039482}

        Gln = LnGamma(a)
        am1 = a - 1
        lna = Math.Log(am1)
        sq = Math.Sqrt(am1)

        If (x > am1) Then
            mu = Math.Max(am1 + 11.5 * sq, x + 6 * sq)
        Else
            mu = Math.Max(0, Math.Min(am1 - 7.5 * sq, x - 5 * sq))
        End If

        sum = 0
        For j = 0 To 17
            temp = x + (mu - x) * xu(j)
            sum = sum + t(j) * Math.Exp(-(temp - am1) + am1 * (Math.Log(temp) - lna))
        Next

        ans = sum * (mu - x) * Math.Exp(am1 * (lna - 1) - (Gln))
        If (psig) Then
            IncGammaApprox = If(ans > 0, 1 - ans, -ans)
        Else
            IncGammaApprox = If(ans >= 0, ans, 1.0 + ans)
        End If
    End Function

    ''' <summary>
    ''' Starts from an approximation (a normal-based guess for a &gt; 1, a power or log form
    ''' otherwise) and refines x with up to 13 Newton steps that include a second-order correction.
    ''' A p of 1 or more returns max(100, a + 100 sqrt(a)), a p of 0 or less returns 0, and an a of
    ''' 0 or less returns -1.
    ''' </summary>
    Private Function InvIncGamma(ByVal p As Double, ByVal a As Double) As Double
        Dim j As Integer, x As Double, err As Double, t As Double, u As Double, pp As Double, lna As Double, a1 As Double
        Dim afac As Double
        Const EPS As Double = 0.0000000001


        a1 = a - 1.0
        Gln = LnGamma(a)
        If (a <= 0.0) Then
            InvIncGamma = -1.0
            Exit Function
        End If
        If (p >= 1.0) Then
            InvIncGamma = Math.Max(100.0, a + 100.0 * Math.Sqrt(a))
            Exit Function
        End If
        If (p <= 0.0) Then
            InvIncGamma = 0.0
            Exit Function
        End If
        If (a > 1.0) Then
            lna = Math.Log(a1)
            afac = Math.Exp(a1 * (lna - 1.0) - (Gln))
            pp = If(p < 0.5, p, 1.0 - p)
            t = Math.Sqrt(-2.0 * Math.Log(pp))
            x = (2.30753 + t * 0.27061) / (1.0 + t * (0.99229 + t * 0.04481)) - t
            If (p < 0.5) Then x = -x
            x = Math.Max(0.001, a * Math.Pow(1.0 - 1.0 / (9.0 * a) - x / (3.0 * Math.Sqrt(a)), 3))
        Else
            t = 1.0 - a * (0.253 + a * 0.12)
            If (p < t) Then
                x = Math.Pow(p / t, 1.0 / a)
            Else
                x = 1.0 - Math.Log(1.0 - (p - t) / (1.0 - t))
            End If
        End If
        For j = 0 To 12
            If (x <= 0.0) Then
                InvIncGamma = 0.0
                Exit Function
            End If
            err = IncGamma(x, a) - p
            If (a > 1.0) Then
                t = afac * Math.Exp(-(x - a1) + a1 * (Math.Log(x) - lna))
            Else
                t = Math.Exp(-x + a1 * Math.Log(x) - (Gln))
            End If
            u = err / t
            t = u / (1.0 - 0.5 * Math.Min(1.0, u * ((a - 1.0) / x - 1)))
            x = x - t
            ' A step that would make x non-positive is replaced by half the previous x.
            If (x <= 0.0) Then x = 0.5 * (x + t)
            If (Math.Abs(t) < EPS * x) Then Exit For
        Next
        InvIncGamma = x
    End Function

    ''' <summary>
    ''' p comes from X and a from Y.
    ''' </summary>
    Private Sub fxInvIncGamma()
        BackupStack()
        Stack(X_STACK_REG) = InvIncGamma(Stack(X_STACK_REG), Stack(Y_STACK_REG))
    End Sub

    ''' <summary>
    ''' Gamma(X) Gamma(Y) / Gamma(X + Y); Beta(2, 3) = 1 * 2 / 24 = 1/12.
    ''' </summary>
    Private Function Beta(ByVal X As Double, ByVal Y As Double)
        Try
            Beta = Gamma(X) * Gamma(Y) / Gamma(X + Y)
        Catch
            bErr = True
            sErrMessage = "Error in calculating Beta(" & CStr(X) & "," & CStr(Y) & ")"
            Beta = 0
        End Try
    End Function

    ''' <summary>
    ''' Arguments come from X and Y; Y is dropped and the result replaces X.
    ''' </summary>
    Private Sub fxBeta()
        BackupStack()
        Dim temp As Double = Beta(Stack(X_STACK_REG), Stack(Y_STACK_REG))
        Pop2()
        Stack(X_STACK_REG) = temp
    End Sub

    ''' <summary>
    ''' ln(X + sqrt(X^2 + 1)), so 0 gives 0.
    ''' </summary>
    Private Function ASinh(ByVal X As Double) As Double
        Return Math.Log(X + Math.Sqrt(X * X + 1.0))
    End Function

    ''' <summary>
    ''' Below 1 the square root is of a negative number; Math.Sqrt returns NaN, which ends up in X.
    ''' </summary>
    Private Function ACosh(ByVal X As Double) As Double
        Return Math.Log(X + Math.Sqrt(X * X - 1.0))
    End Function

    ''' <summary>
    ''' Half of ln((1 + X) / (1 - X)): 0.5 gives ln 3 / 2, about 0.5493. The return type is untyped.
    ''' </summary>
    Private Function ATanh(ByVal X As Double)
        Return Math.Log((1 + X) / (1 - X)) / 2.0
    End Function

    Private Sub fxASinh()
        BackupStack()
        Try
            Stack(X_STACK_REG) = ASinh(Stack(X_STACK_REG))
        Catch
            bErr = True
            sErrMessage = "Error in calculating ASinh(" & CStr(Stack(X_STACK_REG)) & ")"
        End Try
    End Sub

    Private Sub fxACosh()
        BackupStack()
        Try
            Stack(X_STACK_REG) = ACosh(Stack(X_STACK_REG))
        Catch
            bErr = True
            sErrMessage = "Error in calculating ACosh(" & CStr(Stack(X_STACK_REG)) & ")"
        End Try
    End Sub


    Private Sub fxATanh()
        BackupStack()
        Try
            Stack(X_STACK_REG) = ATanh(Stack(X_STACK_REG))
        Catch
            bErr = True
            sErrMessage = "Error in calculating ATanh(" & CStr(Stack(X_STACK_REG)) & ")"
        End Try
    End Sub

    ''' <summary>
    ''' Box-Muller: two uniform draws give two normal values through the sine and cosine forms, and
    ''' a third draw picks one of them.
    ''' </summary>
    Private Function RandomNormal(ByVal fMean As Double, ByVal fSdev As Double) As Double
        Dim U1 As Double, U2 As Double, R1 As Double, R2 As Double, U As Double

        U1 = Rnd()
        U2 = Rnd()
        U = Math.PI

        R1 = fMean + fSdev * Math.Sqrt(-2 * Math.Log(U1)) * Math.Sin(2 * U * U2)
        R2 = fMean + fSdev * Math.Sqrt(-2 * Math.Log(U1)) * Math.Cos(2 * U * U2)
        If (Rnd() > 0.5) Then Return R1
        Return R2
    End Function

    ''' <summary>
    ''' Mean from X and standard deviation from Y; Y is dropped.
    ''' </summary>
    Private Sub fxRandNorm()
        BackupStack()
        Dim temp As Double = RandomNormal(Stack(X_STACK_REG), Stack(Y_STACK_REG))
        Pop2()
        Stack(X_STACK_REG) = temp
    End Sub


    ''' <summary>
    ''' For |X| below 8, uses a ratio of two polynomials in X^2. Beyond that, an amplitude and phase
    ''' form in z = 8 / |X| multiplies shifted cosine and sine terms.
    ''' </summary>
    Private Function BesselJ0(ByVal X As Double) As Double
        ' Returns the Bessel function of the first kind, J0(x), for any real X.
        ' NAG Utility function
        ' Document updated 13 July 2011
        Dim ax As Double, y As Double, z As Double, xx As Double, ans As Double, ans1 As Double, ans2 As Double

        Try
            ax = Math.Abs(X)
            If (ax < 8.0) Then
                y = X * X
                ans1 = 77392.33017 + y * (-184.9052456)
                ans1 = -11214424.18 + y * ans1
                ans1 = 651619640.7 + y * ans1
                ans1 = -13362590354.0 + y * ans1
                ans1 = 57568490574.0 + y * ans1
                ans2 = 267.8532712 + y * 1.0
                ans2 = 59272.64853 + y * ans2
                ans2 = 9494680.718 + y * ans2
                ans2 = 1029532985.0 + y * ans2
                ans2 = 57568490411.0 + y * ans2
                ans = ans1 / ans2
            Else
                z = 8.0 / ax
                y = z * z
                xx = ax - 0.785398164
                ans1 = -2.073370639E-06 + y * 2.093887211E-07
                ans1 = 2.734510407E-05 + y * ans1
                ans1 = 1.0 + y * (-0.001098628627 + y * ans1)
                ans2 = 7.621095161E-07 - y * 9.34935152E-08
                ans2 = -6.911147651E-06 + y * ans2
                ans2 = 0.0001430488765 + y * ans2
                ans2 = -0.01562499995 + y * ans2
                ans = Math.Sqrt(0.636619772 / ax) * (Math.Cos(xx) * ans1 - z * Math.Sin(xx) * ans2)
            End If
            BesselJ0 = ans
        Catch
            bErr = True
            sErrMessage = "Error in BesselJ0 function"
            BesselJ0 = HIGH_VAL
        End Try
    End Function

    Private Sub fxBesselJ0()
        BackupStack()
        Stack(X_STACK_REG) = BesselJ0(Stack(X_STACK_REG))
    End Sub

    ''' <summary>
    ''' Same structure as BesselJ0. The small-argument branch carries the odd sign through the
    ''' factor X, and the large-argument branch restores it for negative X.
    ''' </summary>
    Public Function BesselJ1(ByVal X As Double) As Double
        ' Returns the Bessel function of the first kind, J1(x), for any real x.
        ' NAG Utility function
        ' Document updated 13 July 2011
        Try
            Dim ax As Double, y As Double, z As Double, xx As Double, ans As Double, ans1 As Double, ans2 As Double
            ax = Math.Abs(X)
            If (ax < 8) Then
                y = X * X
                ans1 = 15704.4826 + y * (-30.16036606)
                ans1 = -2972611.439 + y * ans1
                ans1 = 242396853.1 + y * ans1
                ans1 = -7895059235.0 + y * ans1
                ans1 = X * (72362614232.0 + y * ans1)
                ans2 = 376.9991397 + y * 1.0
                ans2 = 99447.43394 + y * ans2
                ans2 = 18583304.74 + y * ans2
                ans2 = 2300535178.0 + y * ans2
                ans2 = 144725228442.0 + y * ans2
                ans = (ans1 / ans2)
            Else
                z = 8.0 / ax
                y = z * z
                xx = ax - 2.356194491
                ans1 = 2.457520174E-06 + y * (-2.40337019E-07)
                ans1 = -3.516396496E-05 + y * ans1
                ans1 = 1.0 + y * (0.00183105 + y * ans1)
                ans2 = -8.8228987E-07 + y * 1.05787412E-07
                ans2 = 8.449199096E-06 + y * ans2
                ans2 = -0.0002002690873 + y * ans2
                ans2 = 0.04687499995 + y * ans2
                ans = Math.Sqrt(0.636619772 / ax) * (Math.Cos(xx) * ans1 - z * Math.Sin(xx) * ans2)
                If (X < 0) Then ans = -ans
            End If
            BesselJ1 = ans
        Catch
            bErr = True
            sErrMessage = "Error in BesselJ1 function"
            BesselJ1 = HIGH_VAL
        End Try
    End Function

    Private Sub fxBesselJ1()
        BackupStack()
        Stack(X_STACK_REG) = BesselJ1(Stack(X_STACK_REG))
    End Sub

    ''' <summary>
    ''' Orders 0 and 1 use the dedicated routines. Higher orders sum the power series term by term:
    ''' bj holds j!, bjp holds (X/2)^(N + 2j), f holds Gamma(N + j + 1), and Sign alternates. The
    ''' sum stops once a term drops below 1e-10, or after 1001 terms.
    ''' </summary>
    Public Function BesselJn(ByVal N As Double, ByVal X As Double) As Double
        ' Returns the Bessel function of the first kind, Jn(x), for any Real X and for a nonnegative integer N
        ' NAG Utility function and implementation of BESLJN
        ' Document updated 13 July 2011

        If (N = 0) Then
            BesselJn = BesselJ0(X)
        ElseIf (N = 1) Then
            BesselJn = BesselJ1(X)
        Else
            Try
                Dim j As Integer, Sign As Integer
                Dim ans As Double, bj As Double, bjp As Double, bjm As Double, tox As Double, f As Double

                ans = 0
                Sign = 1
                tox = X / 2.0
                bjp = Math.Pow(tox, N)
                tox *= tox
                bj = 1.0
                f = Gamma(N + 1)
                For j = 0 To 1000
                    bjm = Sign / bj * bjp / f
                    ans += bjm
                    Sign = -Sign
                    bj = bj * (j + 1)
                    bjp *= tox
                    f = f * (j + 1 + N)
                    If (Math.Abs(bjm) < 0.0000000001) Then Exit For
                Next

                BesselJn = ans
            Catch
                bErr = True
                sErrMessage = "Error in BesselJn function"
                BesselJn = HIGH_VAL
            End Try

        End If

    End Function

    ''' <summary>
    ''' Order from Y, argument from X; Y is dropped.
    ''' </summary>
    Private Sub fxBesselJn()
        BackupStack()
        Dim temp As Double = BesselJn(Stack(Y_STACK_REG), Stack(X_STACK_REG))
        Pop2()
        Stack(X_STACK_REG) = temp
    End Sub

    ''' <summary>
    ''' Below 8, the polynomial ratio is combined with a J0(X) ln X term. From 8 on, the same
    ''' amplitude and phase form as J0 is used, with the sine and cosine roles swapped.
    ''' </summary>
    Public Function BesselY0(ByVal X As Double) As Double
        ' Returns the Bessel function of the second kind, Y0(x), for positive X.
        ' NAG Utility function
        ' Document updated 13 July 2011
        ' (Numerical Recipes implementation)
        Try
            Dim z As Double, xx As Double, y As Double, ans As Double, ans1 As Double, ans2 As Double

            If (X < 8) Then
                y = X * X
                ans1 = -86327.92757 + y * 228.4622733
                ans1 = 10879881.29 + y * ans1
                ans1 = -512359803.6 + y * ans1
                ans1 = 7062834065.0 + y * ans1
                ans1 = -2957821389.0 + y * ans1
                ans2 = 226.1030244 + y * 1.0
                ans2 = 47447.2647 + y * ans2
                ans2 = 7189466.438 + y * ans2
                ans2 = 745249964.8 + y * ans2
                ans2 = 40076544269.0 + y * ans2
                ans = (ans1 / ans2) + 0.636619772 * BesselJ0(X) * Math.Log(X)
            Else
                z = 8.0 / X
                y = z * z
                xx = X - 0.785398164
                ans1 = -2.073370639E-06 + y * 2.093887211E-07
                ans1 = 2.734510407E-05 + y * ans1
                ans1 = 1.0 + y * (-0.001098628627 + y * ans1)
                ans2 = 7.621095161E-07 + y * (-9.34945152E-08)
                ans2 = -6.911147651E-06 + y * ans2
                ans2 = 0.0001430488765 + y * ans2
                ans2 = -0.01562499995 + y * ans2
                ans = Math.Sqrt(0.636619772 / X) * (Math.Sin(xx) * ans1 + z * Math.Cos(xx) * ans2)
            End If
            BesselY0 = ans
        Catch
            bErr = True
            sErrMessage = "Error in BesseY0 function"
            BesselY0 = HIGH_VAL
        End Try
    End Function

    Private Sub fxBessely0()
        BackupStack()
        Stack(X_STACK_REG) = BesselY0(Stack(X_STACK_REG))
    End Sub

    ''' <summary>
    ''' Same structure as BesselY0, with a J1(X) ln X - 1/X term below 8.
    ''' </summary>
    Public Function BesselY1(ByVal X As Double) As Double
        ' Returns the Bessel function of the second kind, Y1(x), for positive X.
        ' NAG Utility function
        ' Document updated 13 July 2011
        ' (Numerical Recipes implementation)
        Try
            Dim z As Double, xx As Double, y As Double, ans As Double, ans1 As Double, ans2 As Double
            If (X < 8.0) Then
                y = X * X
                ans1 = -4237922.726 + y * 8511.937935
                ans1 = 734926455.1 + y * ans1
                ans1 = -51534381390.0 + y * ans1
                ans1 = 1275274390000.0 + y * ans1
                ans1 = X * (-4900604943000.0 + y * ans1)
                ans2 = 102042.605 + y * (354.9632885 + y)
                ans2 = 22459040.02 + y * ans2
                ans2 = 3733650367.0 + y * ans2
                ans2 = 424441966400.0 + y * ans2
                ans2 = 24995805700000.0 + y * ans2
                ans = (ans1 / ans2) + 0.636619772 * (BesselJ1(X) * Math.Log(X) - 1.0 / X)
            Else
                z = 8.0 / X
                y = z * z
                xx = X - 2.356194491
                ans1 = 2.457520174E-06 + y * (-2.40337019E-07)
                ans1 = -3.516396496E-05 + y * ans1
                ans1 = 1.0 + y * (0.00183105 + y * ans1)
                ans2 = -8.8228987E-07 + y * 1.05787412E-07
                ans2 = 8.449199096E-06 + y * ans2
                ans2 = -0.0002002690873 + y * ans2
                ans2 = 0.04687499995 + y * ans2
                ans = Math.Sqrt(0.636619772 / X) * (Math.Sin(xx) * ans1 + z * Math.Cos(xx) * ans2)
            End If
            BesselY1 = ans
        Catch
            bErr = True
            sErrMessage = "Error in BesseY1 function"
            BesselY1 = HIGH_VAL
        End Try
    End Function


    Private Sub fxBesselY1()
        BackupStack()
        Stack(X_STACK_REG) = BesselY1(Stack(X_STACK_REG))
    End Sub

    ''' <summary>
    ''' Orders 2 and up apply the upward recurrence Y(j+1) = (2j / X) Y(j) - Y(j-1), starting from
    ''' Y0 and Y1; order 2 is (2 / X) Y1 - Y0. Negative orders return HIGH_VAL.
    ''' </summary>
    Public Function BesselYn(ByVal N As Double, ByVal X As Double) As Double
        ' Returns the Bessel Function of the Second kind, Yn(x), for positive X and for a nonnegative integer N
        ' NAG Utility function
        ' Document updated 13 July 2011
        ' (Numerical Recipes implementation)

        Dim j As Long
        Try
            Dim by As Double, bym As Double, byp As Double, tox As Double
            If (N >= 2) Then
                tox = 2.0 / X
                by = BesselY1(X)
                bym = BesselY0(X)
                For j = 1 To N - 1
                    byp = j * tox * by - bym
                    bym = by
                    by = byp
                Next
            ElseIf (N = 1) Then
                by = BesselY1(X)
            ElseIf (N = 0) Then
                by = BesselY0(X)
            Else
                by = HIGH_VAL
            End If
            BesselYn = by
        Catch
            bErr = True
            sErrMessage = "Error in BesseYn function"
            BesselYn = HIGH_VAL
        End Try
    End Function

    Private Sub fxBesselYn()
        BackupStack()
        Dim temp As Double = BesselYn(Stack(Y_STACK_REG), Stack(X_STACK_REG))
        Pop2()
        Stack(X_STACK_REG) = temp
    End Sub

    ''' <summary>
    ''' Three-term recurrence T(i) = 2X T(i-1) - T(i-2): N 2 with X 0.5 gives 2 * 0.5 * 0.5 - 1 =
    ''' -0.5. Negative N returns HIGH_VAL.
    ''' </summary>
    Public Function Chebyshev(ByVal N As Long, ByVal X As Double) As Double
        ' Returns Chebyshev polynomial of degree N and argument X in [-1, 1].
        ' Custom function
        Dim a As Double, b As Double, temp As Double
        Try
            If (N = 0) Then
                Chebyshev = 1.0
            ElseIf (N = 1) Then
                Chebyshev = X
            ElseIf (N > 1) Then
                a = 1.0
                b = X
                For I = 2 To N
                    temp = 2.0 * X * b - a
                    a = b
                    b = temp
                Next
                Chebyshev = temp
            Else
                Chebyshev = HIGH_VAL
            End If
        Catch
            bErr = True
            sErrMessage = "Error in Chebyshev function"
            Chebyshev = 0.0
        End Try
    End Function

    ''' <summary>
    ''' Degree from Y (truncated), argument from X; Y is dropped. LEGENDRE, HERMITE and LAGUERRE use
    ''' the same stack layout.
    ''' </summary>
    Private Sub fxChebyshev()
        BackupStack()
        Dim temp As Double = Chebyshev(CLng(Fix(Stack(Y_STACK_REG))), Stack(X_STACK_REG))
        Pop2()
        Stack(X_STACK_REG) = temp
    End Sub

    ''' <summary>
    ''' Recurrence P(i) = ((2i - 1) X P(i-1) - (i - 1) P(i-2)) / i: N 2 with X 0.5 gives (1.5 * 0.5
    ''' - 1) / 2 = -0.125.
    ''' </summary>
    Public Function Legendre(ByVal N As Long, ByVal X As Double) As Double
        ' Returns Legendre polynomial of degree N and argument X in [-1, 1].
        ' Custom function
        Dim a As Double, b As Double, temp As Double
        Try
            If (N = 0) Then
                Legendre = 1.0
            ElseIf (N = 1) Then
                Legendre = X
            ElseIf (N > 1) Then
                a = 1.0
                b = X
                For I = 2 To N
                    temp = ((2 * I - 1) * X * b - (I - 1) * a) / I
                    a = b
                    b = temp
                Next
                Legendre = temp
            Else
                Legendre = HIGH_VAL
            End If
        Catch
            bErr = True
            sErrMessage = "Error in Legendre function"
            Legendre = 0.0
        End Try
    End Function

    Private Sub fxLegendre()
        BackupStack()
        Dim temp As Double = Legendre(CLng(Fix(Stack(Y_STACK_REG))), Stack(X_STACK_REG))
        Pop2()
        Stack(X_STACK_REG) = temp
    End Sub


    ''' <summary>
    ''' H(i) = 2X H(i-1) - 2(i - 1) H(i-2), starting from 1 and 2X: N 2 with X 0.5 gives 1 * 1 - 2 =
    ''' -1.
    ''' </summary>
    Public Function Hermite(ByVal N As Long, ByVal X As Double) As Double
        ' Returns Hermite polynomial of degree N and argument X.
        ' Custom function
        Dim a As Double, b As Double, temp As Double
        Try
            If (N = 0) Then
                Hermite = 1.0
            ElseIf (N = 1) Then
                Hermite = 2 * X
            ElseIf (N > 1) Then
                a = 1.0
                b = 2 * X
                For I = 2 To N
                    temp = 2.0 * X * b - 2 * (I - 1) * a
                    a = b
                    b = temp
                Next
                Hermite = temp
            Else
                Hermite = HIGH_VAL
            End If
        Catch
            bErr = True
            sErrMessage = "Error in Hermite function"
            Hermite = 0.0
        End Try
    End Function


    Private Sub fxHermite()
        BackupStack()
        Dim temp As Double = Hermite(CLng(Fix(Stack(Y_STACK_REG))), Stack(X_STACK_REG))
        Pop2()
        Stack(X_STACK_REG) = temp
    End Sub

    ''' <summary>
    ''' L(i) = ((2i - 1 - X) L(i-1) - (i - 1) L(i-2)) / i, starting from 1 and 1 - X: N 2 with X 0.5
    ''' gives (2.5 * 0.5 - 1) / 2 = 0.125.
    ''' </summary>
    Public Function Laguerre(ByVal N As Long, ByVal X As Double) As Double
        ' Returns Laguerre polynomial of degree N and argument X.
        ' Custom function
        Dim a As Double, b As Double, temp As Double
        Try
            If (N = 0) Then
                Laguerre = 1.0
            ElseIf (N = 1) Then
                Laguerre = 1 - X
            ElseIf (N > 1) Then
                a = 1.0
                b = 1 - X
                For I = 2 To N
                    temp = ((2 * I - 1 - X) * b - (I - 1) * a) / I
                    a = b
                    b = temp
                Next
                Laguerre = temp
            Else
                Laguerre = HIGH_VAL
            End If
        Catch
            bErr = True
            sErrMessage = "Error in Laguerre function"
            Laguerre = 0.0
        End Try
    End Function

    Private Sub fxLaguerre()
        BackupStack()
        Dim temp As Double = Laguerre(CLng(Fix(Stack(Y_STACK_REG))), Stack(X_STACK_REG))
        Pop2()
        Stack(X_STACK_REG) = temp
    End Sub

    ''' <summary>
    ''' 1 - Erfc(X), so erf(0) is 0 and large X approach 1.
    ''' </summary>
    Private Function Erf(ByVal X As Double) As Double
        ' Returns the error function erf(x)
        ' NAG Utility function
        ' Document updated 13 July 2011
        Dim e As Double = Erfc(X)
        Return If(e < HIGH_VAL, 1.0 - e, HIGH_VAL)
    End Function

    Private Sub fxErf()
        BackupStack()
        Stack(X_STACK_REG) = Erf(Stack(X_STACK_REG))
    End Sub

    ''' <summary>
    ''' Solves through InvErfc(1 - p), so p must lie strictly between -1 and 1 for InvErfc to accept
    ''' it.
    ''' </summary>
    Private Function InvErf(ByVal p As Double) As Double
        ' Returns the inverse error function erf−1(p).
        ' Custom function
        ' using the inverse complementary error function
        Dim e As Double = InvErfc(1.0 - p)
        Return If(e <= HIGH_VAL, e, HIGH_VAL)
    End Function

    Private Sub fxInvErf()
        BackupStack()
        Stack(X_STACK_REG) = InvErf(Stack(X_STACK_REG))
    End Sub

    ''' <summary>
    ''' Works on |X| with t = 1 / (1 + |X|/2) and an exponential of a polynomial in t; negative X
    ''' uses erfc(-z) = 2 - erfc(z).
    ''' </summary>
    Private Function Erfc(ByVal X As Double) As Double
        ' Returns the complementary error function erfc(x).
        ' NAG Utility function
        ' Document updated 13 July 2011
        ' (Numerical Recipes implementation)
        Try
            Dim z As Double, t As Double, s As Double
            z = Math.Abs(X)
            t = 1.0 / (1.0 + 0.5 * z)
            s = -0.82215223 + t * 0.17087277
            s = 1.48851587 + t * s
            s = -1.13520398 + t * s
            s = 0.27886807 + t * s
            s = -0.18628806 + t * s
            s = 0.09678418 + t * s
            s = 0.37409196 + t * s
            s = 1.00002368 + t * s
            s = t * Math.Exp(-z * z - 1.26551223 + t * s)
            s = t * Math.Exp(-z * z - 1.26551223 + t * (1.00002368 + t * (0.37409196 + t _
                             * (0.09678418 + t * (-0.18628806 + t * (0.27886807 + t * (-1.13520398 + t _
                                     * (1.48851587 + t * (-0.82215223 + t * 0.17087277)))))))))
            Erfc = If(X >= 0.0, s, 2.0 - s)
        Catch
            Return 2.0E+99
        End Try
    End Function

    Private Sub fxErfc()
        BackupStack()
        Stack(X_STACK_REG) = Erfc(Stack(X_STACK_REG))
    End Sub

    ''' <summary>
    ''' p outside (0, 2) returns HIGH_VAL. A guess for the smaller tail pp is refined by two
    ''' correction steps, and the sign is flipped for p of 1 or more, since the inverse is odd about
    ''' p = 1.
    ''' </summary>
    Private Function InvErfc(ByVal p As Double) As Double
        ' Returns the inverse complementary error function erfc−1(p).
        ' NAG Utility function
        ' Document updated 13 July 2011
        ' (Numerical Recipes implementation)
        Try
            If (p <= 0 Or p >= 2) Then
                InvErfc = HIGH_VAL : Exit Function
            End If
            Dim pp As Double, t As Double, err As Double, Y As Double
            pp = If(p < 1.0, p, 2 - p)
            t = Math.Sqrt(-2.0 * Math.Log(pp / 2.0))
            Y = -0.70711 * ((2.30753 + t * 0.27061) / (1.0 + t _
                            * (0.99229 + t * 0.04481)) - t)
            For j = 0 To 1
                err = Erfc(Y) - pp
                Y = Y + err / (1.12837916709551257 * Math.Exp(-Sqr(Y)) - Y * err)
            Next
            InvErfc = If(p < 1.0, Y, -Y)
        Catch
            Return 2.0E+99
        End Try
    End Function

    Private Sub fxInvErfc()
        BackupStack()
        Stack(X_STACK_REG) = InvErfc(Stack(X_STACK_REG))
    End Sub

    ''' <summary>
    ''' Sums the constant with EULER's leading digits, ln X, and the terms X^k / (k k!) until a term
    ''' falls below 1e-8.
    ''' </summary>
    Private Function ExpoIntegral(ByVal X As Double) As Double
        ' Returns the exponential integral Ei(x) for x > 0.
        ' Custom function
        Dim SUM As Double, term As Double
        Try
            Dim I As Long, j As Integer
            j = -1 : I = 1
            SUM = 0.5772156649 + Math.Log(X)
            Do
                term = (X ^ I) / (I * Factorial(I))
                SUM = SUM + term
                I = I + 1
            Loop Until (Math.Abs(term) < 1.0E-08)
            ExpoIntegral = SUM
        Catch
            Return 2.0E+99
        End Try
    End Function

    Private Sub fxExpoIntegral()
        BackupStack()
        Stack(X_STACK_REG) = ExpoIntegral(Stack(X_STACK_REG))
    End Sub


    ''' <summary>
    ''' Starts from X and adds alternating terms X^(2k+1) / ((2k+1) (2k+1)!) from k = 1, stopping
    ''' when a term falls below 1e-8 in size; the first added term is -X^3 / 18.
    ''' </summary>
    Private Function SineIntegral(ByVal X As Double) As Double
        ' Returns the sine integral Si(x).
        ' Custom function
        Dim SUM As Double, term As Double
        Try
            Dim I As Long, J As Long, j0 As Long
            j0 = -1 : I = 1
            SUM = X
            Do
                J = 2 * I + 1
                term = (j0 * X ^ J) / (J * Factorial(J))
                SUM = SUM + term
                j0 = -1 * j0
                I = I + 1
            Loop Until (Math.Abs(term) < 1.0E-08)
            SineIntegral = SUM
        Catch
            Return 2.0E+99
        End Try
    End Function


    Private Sub fxSineIntegral()
        BackupStack()
        Stack(X_STACK_REG) = SineIntegral(Stack(X_STACK_REG))
    End Sub

    ''' <summary>
    ''' Starts from the same constant as ExpoIntegral plus ln X, then adds alternating terms X^(2k)
    ''' / (2k (2k)!); the first is -X^2 / 4.
    ''' </summary>
    Private Function CosineIntegral(ByVal X As Double) As Double
        ' Returns the cosine integral Ci(x).
        ' Custom function
        Dim SUM As Double, term As Double
        Try
            Dim I As Long, J As Long, j0 As Long
            j0 = -1 : I = 1
            SUM = 0.5772156649 + Math.Log(X)
            Do
                J = 2 * I
                term = (j0 * X ^ J) / (J * Factorial(J))
                SUM = SUM + term
                j0 = -1 * j0
                I = I + 1
            Loop Until (Math.Abs(term) < 1.0E-08)
            CosineIntegral = SUM
        Catch
            Return 2.0E+99
        End Try
    End Function


    Private Sub fxCosineIntegral()
        BackupStack()
        Stack(X_STACK_REG) = CosineIntegral(Stack(X_STACK_REG))
    End Sub

    ''' <summary>
    ''' Mean and sample standard deviation of a register range packed in X. The first and last
    ''' indices are read as in fxMFill and swapped if reversed, but the step comes from the next
    ''' digits scaled by 10000 * 100. So X = 10.0020000003 reads registers 10 to 20 in steps of 3,
    ''' while 10.002003 reads register 10 only.
    ''' </summary>
    Private Sub fxMeanSdev()
        Try
            Dim Y As Decimal, n As Double, X0 As Integer, X1 As Integer, Step1 As Integer, I As Integer
            Y = Math.Abs(Stack(X_STACK_REG))
            ' stack Y synchronized with memory arguments:
            X0 = CInt(Fix(Y))
            Y -= X0
            Y = SCALE * Y
            X1 = CInt(Fix(Y))
            Y = Y - X1
            Dim temp As Integer
            If (X0 > X1) Then
                temp = X0
                X0 = X1
                X1 = temp
            End If
            Y = SCALE * Y
            Step1 = CInt(Fix(100 * Y))
            If (Step1 = 0) Then Step1 = 1
            n = 0
            Dim SumXi As Double, SumXi2 As Double
            SumXi = 0 : SumXi2 = 0
            ' Each register value passes through the Decimal Y, so a value beyond the Decimal
            ' range throws and lands in the catch.
            For I = X0 To X1 Step Step1
                Y = Mem(I)
                SumXi = SumXi + Y
                SumXi2 = SumXi2 + CDbl(Y * Y)
                n = n + 1
            Next
            'stack X synchronized with memory result:
            BackupStack()
            ' The sample standard deviation (divisor n - 1) goes to Y and the mean to X; Z and T
            ' are kept.
            Stack(Y_STACK_REG) = Math.Sqrt((SumXi2 - Sqr(SumXi) / n) / (n - 1))
            Stack(X_STACK_REG) = SumXi / n
        Catch
            bErr = True
            sErrMessage = "Error in the MEANSDEV command"
        End Try
    End Sub

    Private Sub fxAbs()
        BackupStack()
        Stack(X_STACK_REG) = Math.Abs(Stack(X_STACK_REG))
    End Sub

    ''' <summary>
    ''' Y Mod X replaces X, and the stack drops. The result takes the sign of Y: 7 Mod 3 is 1 and -7
    ''' Mod 3 is -1.
    ''' </summary>
    Private Sub fxMod()
        Dim X As Double, Y As Double, Z As Double

        X = Stack(X_STACK_REG)
        Y = Stack(Y_STACK_REG)
        Try
            Z = Y Mod X
            BackupStack()
            Stack(X_STACK_REG) = Z
            Pop2()
        Catch
            bErr = True
            sErrMessage = "Error in MOD command"
        End Try
    End Sub

    Protected Function IsPrime(ByVal N As Long) As Boolean
        Dim I As Long, J As Long
        ' 0, 1 and negative numbers are not prime, and CLng(Math.Sqrt(N)) overflows on a negative N.
        If N < 2 Then Return False
        J = CLng(Math.Sqrt(N) + 1)
        For I = 2 To J
            If N Mod I = 0 AndAlso N <> I Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Smallest prime above N: 7 gives 11.
    ''' </summary>
    Private Function NextPrime(ByVal N As Long) As Long
        Do
            N += 1
        Loop Until IsPrime(N) Or N = Int64.MaxValue
        Return N
    End Function

    ''' <summary>
    ''' Largest prime below N: 7 gives 5. The loop also stops once N falls below 2, so 2 gives 1.
    ''' </summary>
    Private Function PrevPrime(ByVal N As Long) As Long
        Do
            N -= 1
        Loop Until IsPrime(N) Or N < 2
        Return N
    End Function


    Private Sub fxNextPrime()
        BackupStack()
        Stack(X_STACK_REG) = NextPrime(CLng(Fix(Stack(X_STACK_REG))))
    End Sub

    Private Sub fxPrevPrime()
        BackupStack()
        Stack(X_STACK_REG) = PrevPrime(CLng(Fix(Stack(X_STACK_REG))))
    End Sub

    ''' <summary>
    ''' Closed form: X is (1 + sqrt 5) / 2, 1 - X its conjugate, and 2X - 1 equals sqrt(5). The
    ''' result is a Double, so F(10) comes out as 55 only up to rounding.
    ''' </summary>
    Private Function Fibonacci(ByVal N As Long)
        'http://www.maa.org/editorial/mathgames/mathgames_09_29_06.html
        Try
            Dim X As Double = (1.0 + Math.Sqrt(5.0)) / 2.0, temp As Double
            temp = (X ^ N - (1.0 - X) ^ N) / (2.0 * X - 1.0)
            Return temp
        Catch
            bErr = True
            sErrMessage = "Error in FIB command"
            Return -1
        End Try
    End Function


    Private Sub fxFibonacci()
        BackupStack()
        Stack(X_STACK_REG) = Fibonacci(CLng(Fix(Stack(X_STACK_REG))))
    End Sub

    Private Sub fxRectToPolar()
        BackupStack()
        Dim x As Double = Stack(X_STACK_REG), y As Double = Stack(Y_STACK_REG)
        ' x 3 and y 4 give radius 5 in X.
        Stack(X_STACK_REG) = Math.Sqrt(x * x + y * y)
        ' The radius goes to X and the angle, in the quadrant of (x, y), to Y.
        Stack(Y_STACK_REG) = Math.Atan2(y, x)

    End Sub

    ''' <summary>
    ''' X is the radius and Y the angle in radians; X receives r cos and Y receives r sin, undoing
    ''' R-&gt;P, so 5 and about 0.9273 give 3 and 4.
    ''' </summary>
    Private Sub fxPolarToRect()
        BackupStack()
        Dim r As Double = Stack(X_STACK_REG), theta As Double = Stack(Y_STACK_REG)
        Stack(Y_STACK_REG) = r * Math.Sin(theta)
        Stack(X_STACK_REG) = r * Math.Cos(theta)
    End Sub

    ''' <summary>
    ''' Converts decimal hours to H.MMSS: 1.5125 gives 1 h, 60 * 0.5125 = 30.75 so 30 min, and 60 *
    ''' 0.75 = 45 s, returned as 1.3045. Rounding carries: 0.99999 h gives 59 min and 59.964 s,
    ''' which rounds to 60 s and becomes 1.0. The sign is applied to the packed result.
    ''' </summary>
    Private Function ToHMS(ByVal X As Double) As Decimal
        Dim IntPart As Integer, IntMins As Integer, IntSecs As Integer, Sign As Integer = 1
        Dim Y As Decimal
        If X < 0 Then
            Sign = -1
            X = -X
        End If
        IntPart = CInt(Fix(X))
        Y = 60.0 * (X - IntPart)
        IntMins = CInt(Fix(Y))
        Y = 60 * (Y - IntMins)
        ' CInt rounds to the nearest whole second, with ties going to the even value; a rounded
        ' 60 s carries into the minutes, and 60 min into the hours.
        IntSecs = CInt(Y)
        If IntSecs = 60 Then IntSecs = 0 : IntMins += 1
        If IntMins = 60 Then IntMins = 0 : IntPart += 1
        Return Sign * (IntPart + IntMins / 100.0 + IntSecs / 10000.0)
    End Function

    Private Sub fxToHMS()
        BackupStack()
        Stack(X_STACK_REG) = ToHMS(Stack(X_STACK_REG))
    End Sub

    ''' <summary>
    ''' Converts H.MMSS to decimal hours, scaling the seconds digits by SCALE41 into tenths of a
    ''' second: 1.3045 gives 30 min, then 1000 * 0.45 = 450 tenths, so 1 + 30/60 + 450/36000 =
    ''' 1.5125.
    ''' </summary>
    Private Function HMS(ByVal X As Double) As Decimal
        Dim IntPart As Integer, IntMins As Integer, IntSecs As Integer, Sign As Integer = 1
        Dim Y As Decimal
        If X < 0 Then
            Sign = -1 : X = -X
        End If
        IntPart = CInt(Fix(X))
        Y = 100.0 * (X - IntPart)
        IntMins = CInt(Fix(Y))
        Y = SCALE41 * (Y - IntMins)
        ' Adding 0.5 before Fix rounds to the nearest tenth, so a product landing just under a
        ' whole tenth still counts as that tenth.
        IntSecs = CInt(Fix(Y + 0.5))
        Return Sign * (IntPart + IntMins / 60.0 + IntSecs / 36000.0)
    End Function

    Private Sub fxHMS()
        BackupStack()
        Stack(X_STACK_REG) = HMS(Stack(X_STACK_REG))
    End Sub

    ''' <summary>
    ''' Both operands go through HMS to decimal hours, are added, and the total returns through
    ''' ToHMS: 1.3045 + 0.4530 is 1.5125 + 0.758333 = 2.270833 h, shown as 2.1615. Y is dropped.
    ''' </summary>
    Private Sub fxHMSAdd()
        BackupStack()
        Dim X As Decimal, X2 As Decimal
        X2 = HMS(Stack(Y_STACK_REG))
        X = HMS(Stack(X_STACK_REG))
        Dim HMS_Sum As Decimal = ToHMS(X2 + X)
        Pop2()
        Stack(X_STACK_REG) = HMS_Sum
    End Sub

    ''' <summary>
    ''' As HMS+, with Y minus X.
    ''' </summary>
    Private Sub fxHMSSub()
        BackupStack()
        Dim X As Decimal, X2 As Decimal
        X2 = HMS(Stack(Y_STACK_REG))
        X = HMS(Stack(X_STACK_REG))
        Dim HMS_Diff As Decimal = ToHMS(X2 - X)
        Pop2()
        Stack(X_STACK_REG) = HMS_Diff
    End Sub

    Private Sub fxClearSigma()
        StatCount = 0 : SumX = 0 : SumX2 = 0 : SumY = 0 : SumY2 = 0 : SumXY = 0
        bHaveRegressionResults = False
    End Sub

    Protected Sub fxSigmaAddFromMem(ByVal sRPN As String)
        BackupStack()
        Dim X As Double, Y As Double, MemX As Decimal, I As Integer, XL As Integer, YU As Integer
        MemX = Stack(X_STACK_REG)
        XL = System.Convert.ToInt32(Fix(MemX))
        MemX -= Fix(MemX)
        YU = System.Convert.ToInt32(Fix((SCALE * MemX)))
        Try
            For I = XL To YU Step 2
                X = Mem(I)
                Y = Mem(I + 1)
                If (sRPN.Length > 0) Then
                    Stack(X_STACK_REG) = X : Stack(Y_STACK_REG) = Y
                    ' This nested Calc clears the error message on entry and works on the shared
                    ' stack, so whatever the transform leaves in Z and T carries into the next
                    ' pair.
                    Calc(sRPN)
                    X = Stack(X_STACK_REG) : Y = Stack(Y_STACK_REG)
                End If
                StatCount += 1 : SumX += X : SumX2 += X * X
                SumY += Y : SumY2 += Y * Y : SumXY += X * Y
            Next

            'Stack X synched with the memory result:
            Stack(X_STACK_REG) = StatCount

            bHaveRegressionResults = False
        Catch
            sErrMessage = "Overflow or underflow in function fxSigmaAddFromMem"
        End Try
    End Sub

    ''' <summary>
    ''' Adds X as x and Y as y to all running sums and puts the new count in X; Y is left as it was.
    ''' </summary>
    Private Sub fxSigmaAdd()
        BackupStack()
        Dim X As Double, Y As Double
        X = Stack(X_STACK_REG)
        Y = Stack(Y_STACK_REG)
        Try
            StatCount += 1 : SumX += X : SumX2 += X * X
            SumY += Y : SumY2 += Y * Y : SumXY += X * Y
            Stack(X_STACK_REG) = StatCount
            bHaveRegressionResults = False
        Catch
            sErrMessage = "Overflow or underflow in function fxSigmaAdd"
        End Try
    End Sub

    ''' <summary>
    ''' Removes a pair by subtracting X and Y from the sums; nothing happens when the count is
    ''' already 0.
    ''' </summary>
    Private Sub fxSigmaMinus()
        If (StatCount > 0) Then
            BackupStack()
            Dim X As Double, Y As Double
            X = Stack(X_STACK_REG)
            Y = Stack(Y_STACK_REG)
            Try
                StatCount -= 1 : SumX -= X : SumX2 -= X * X
                SumY -= Y : SumY2 -= Y * Y : SumXY -= X * Y
                Stack(X_STACK_REG) = StatCount
                bHaveRegressionResults = False
            Catch
                sErrMessage = "Overflow or underflow in function fxSigmaMinus"
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Mean of x to X and mean of y to Y.
    ''' </summary>
    Private Sub fxGetMean()
        If (StatCount > 0) Then
            BackupStack()
            Stack(X_STACK_REG) = SumX / StatCount : Stack(Y_STACK_REG) = SumY / StatCount
        Else
            sErrMessage = "Insufficient data in statistical registers to calculate mean"
        End If
    End Sub

    ''' <summary>
    ''' Sample standard deviations with divisor n - 1, x to X and y to Y; at least two points are
    ''' required.
    ''' </summary>
    Private Sub fxGetSdev()
        If (StatCount > 1) Then
            BackupStack()
            Try
                Stack(X_STACK_REG) = Math.Sqrt((SumX2 - SumX * SumX / StatCount) / (StatCount - 1))
            Catch
                sErrMessage = "Error in calculating the standard deviation of X"
            End Try
            Try
                Stack(Y_STACK_REG) = Math.Sqrt((SumY2 - SumY * SumY / StatCount) / (StatCount - 1))
            Catch
                sErrMessage = "Error in calculating the standard deviation of Y"
            End Try
        Else
            sErrMessage = "Insufficient data in statistical registers to calculate std deviation"
        End If
    End Sub

    Private Sub fxGetCovar()
        If (StatCount > 0) Then
            BackupStack()
            ' Lifts the stack, unlike MEAN and SDEV which overwrite X and Y. Pushes the covariance
            ' of x and y, the sum of (x - mean x)(y - mean y) divided by n.
            Enter((SumXY - SumX * SumY / StatCount) / StatCount)
        Else
            sErrMessage = "Insufficient data in statistical registers to calculate the covariance"
        End If
    End Sub

    ''' <summary>
    ''' Least-squares fit of y on x from the running sums. With points (1, 1), (2, 3) and (3, 2):
    ''' Sxx = 14 - 36/3 = 2, Syy = 2 and Sxy = 13 - 12 = 1, so Slope is 0.5, Intercept (6 - 3) / 3 =
    ''' 1 and R2 = 1 / (2 * 2) = 0.25. Reg_SS is 0.5 and Residual_SS 1.5 on 1 degree of freedom, so
    ''' S is sqrt(1.5). R2, Intercept and Slope go to Z, Y and X.
    ''' </summary>
    Private Sub fxLinearRegression()
        If (StatCount > 1) Then
            Try
                Dim N As Double, Sxx As Double, Syy As Double, Sxy As Double, MeanXX As Double, MeanYY As Double
                N = StatCount
                Sxx = SumX2 - SumX * SumX / N
                Syy = SumY2 - SumY * SumY / N
                Sxy = SumXY - SumX * SumY / N
                MeanXX = SumX / N
                MeanX = MeanXX
                MeanYY = SumY / N
                SdevX = Math.Sqrt((SumX2 - SumX * SumX / StatCount) / (StatCount - 1))
                Slope = Sxy / Sxx
                Intercept = (SumY - Slope * SumX) / N
                R2 = Sxy * Sxy / Sxx / Syy
                ' Equals Sxy^2 / Sxx, since SumXY - SumY * mean x is Sxy and SdevX^2 (N - 1) is
                ' Sxx.
                Reg_SS = (SumXY - SumY * MeanXX) ^ 2 / (SdevX ^ 2 * (N - 1))
                Total_SS = Syy
                Residual_SS = Total_SS - Reg_SS
                Residual_df = CInt(N - 2)
                S = Math.Sqrt(Residual_SS / Residual_df)
                BackupStack()
                Stack(Z_STACK_REG) = R2
                Stack(Y_STACK_REG) = Intercept
                Stack(X_STACK_REG) = Slope
                bHaveRegressionResults = True
            Catch
                sErrMessage = "Error in linear regression calculations"
            End Try

        Else
            sErrMessage = "Insufficient statistical data to perform linear regression"
        End If
    End Sub

    ''' <summary>
    ''' Predicted y at X from the stored fit, or 2e99 when no fit is stored; with the fit traced in
    ''' fxLinearRegression, x 4 gives 3.
    ''' </summary>
    Private Function Yhat(ByVal X As Double) As Double
        If (bHaveRegressionResults) Then
            Return Intercept + Slope * X
        Else
            Return 2.0E+99
        End If
    End Function

    ''' <summary>
    ''' Inverse prediction x = (y - Intercept) / Slope, also 2e99 for a zero slope; with the same
    ''' fit, y 3 gives 4.
    ''' </summary>
    Private Function Xhat(ByVal Y As Double) As Double
        If (bHaveRegressionResults And Slope <> 0.0) Then
            Return (Y - Intercept) / Slope
        Else
            Return 2.0E+99
        End If
    End Function

    ''' <summary>
    ''' Accepts a confidence level as a fraction or a percentage: -0.95 and 95 both become 0.95.
    ''' </summary>
    Private Sub ValidateAlpha(ByRef Alpha As Double)
        Alpha = Math.Abs(Alpha)
        If (Alpha >= 1.0) Then Alpha = Alpha / 100.0
    End Sub

    ''' <summary>
    ''' Interval for the mean of x, with half-width TInv((1 - Alpha) / 2, n - 1) * s / sqrt(n).
    ''' Because TInv is non-negative, Z gets the upper bound, Y the mean and X the lower bound.
    ''' Fewer than two points fill all three with HIGH_VAL.
    ''' </summary>
    Private Sub CIMeanX(ByVal Alpha As Double)
        Dim mean As Double, SDev As Double, dev As Double

        ValidateAlpha(Alpha)
        BackupStack()
        If (StatCount > 1) Then
            mean = SumX / StatCount
            SDev = Math.Sqrt((SumX2 - SumX * SumX / StatCount) / (StatCount - 1))
            dev = TInv((1 - Alpha) / 2.0, CInt(StatCount - 1)) * SDev / Math.Sqrt(StatCount)

            Stack(Z_STACK_REG) = mean + dev
            Stack(Y_STACK_REG) = mean
            Stack(X_STACK_REG) = mean - dev
        Else
            Stack(Z_STACK_REG) = HIGH_VAL
            Stack(Y_STACK_REG) = HIGH_VAL
            Stack(X_STACK_REG) = HIGH_VAL
        End If
    End Sub

    ''' <summary>
    ''' Same as CIMeanX, for y.
    ''' </summary>
    Private Sub CIMeanY(ByVal Alpha As Double)
        Dim mean As Double, SDev As Double, dev As Double

        ValidateAlpha(Alpha)
        BackupStack()
        If (StatCount > 1) Then
            mean = SumY / StatCount
            SDev = Math.Sqrt((SumY2 - SumY * SumY / StatCount) / (StatCount - 1))
            dev = TInv((1 - Alpha) / 2.0, CInt(StatCount - 1)) * SDev / Math.Sqrt(StatCount)

            Stack(Z_STACK_REG) = mean + dev
            Stack(Y_STACK_REG) = mean
            Stack(X_STACK_REG) = mean - dev
        Else
            Stack(Z_STACK_REG) = HIGH_VAL
            Stack(Y_STACK_REG) = HIGH_VAL
            Stack(X_STACK_REG) = HIGH_VAL
        End If
    End Sub

    ''' <summary>
    ''' Chi-square interval for the standard deviation of x: sqrt((n - 1) s^2 / ChiInv(p)), with p =
    ''' (1 - Alpha) / 2 for Z and p = 1 - (1 - Alpha) / 2 for X, and the sample value in Y. The
    ''' smaller quantile divides in Z, so Z holds the larger bound.
    ''' </summary>
    Private Sub CISdevX(ByVal Alpha As Double)
        Dim sdev As Double
        ValidateAlpha(Alpha)
        BackupStack()
        If (StatCount > 1) Then
            sdev = Math.Sqrt((SumX2 - SumX * SumX / StatCount) / (StatCount - 1))

            Stack(Z_STACK_REG) = Math.Sqrt((StatCount - 1) * sdev ^ 2 / ChiInv((1 - Alpha) / 2, CInt(StatCount - 1)))
            Stack(Y_STACK_REG) = sdev
            Stack(X_STACK_REG) = Math.Sqrt((StatCount - 1) * sdev ^ 2 / ChiInv(1 - (1 - Alpha) / 2, CInt(StatCount - 1)))

        Else
            Stack(Z_STACK_REG) = HIGH_VAL
            Stack(Y_STACK_REG) = HIGH_VAL
            Stack(X_STACK_REG) = HIGH_VAL
        End If
    End Sub

    ''' <summary>
    ''' As CISdevX, for y.
    ''' </summary>
    Private Sub CISdevY(ByVal Alpha As Double)
        Dim sdev As Double
        ValidateAlpha(Alpha)
        BackupStack()
        If (StatCount > 1) Then
            sdev = Math.Sqrt((SumY2 - SumY * SumY / StatCount) / (StatCount - 1))

            Stack(Z_STACK_REG) = Math.Sqrt((StatCount - 1) * sdev ^ 2 / ChiInv((1 - Alpha) / 2, CInt(StatCount - 1)))
            Stack(Y_STACK_REG) = sdev
            Stack(X_STACK_REG) = Math.Sqrt((StatCount - 1) * sdev ^ 2 / ChiInv(1 - (1 - Alpha) / 2, CInt(StatCount - 1)))

        Else
            Stack(Z_STACK_REG) = HIGH_VAL
            Stack(Y_STACK_REG) = HIGH_VAL
            Stack(X_STACK_REG) = HIGH_VAL
        End If
    End Sub


    ''' <summary>
    ''' Interval for the intercept: the standard error S * sqrt(sum x^2 / (n * Sxx)), since SdevX^2
    ''' (n - 1) is Sxx, times the t quantile on Residual_df degrees of freedom. A stored fit is
    ''' required.
    ''' </summary>
    Private Sub InterceptCI(ByVal Alpha As Double)
        Dim temp As Double, Dev As Double

        ValidateAlpha(Alpha)
        BackupStack()

        If (bHaveRegressionResults) Then
            temp = S * Math.Sqrt(SumX2 / StatCount / SdevX ^ 2 / (StatCount - 1))
            Dev = TInv((1.0 - Alpha) / 2.0, Residual_df) * temp
            BackupStack()
            Stack(Z_STACK_REG) = Intercept + Dev
            Stack(Y_STACK_REG) = Intercept
            Stack(X_STACK_REG) = Intercept - Dev
        Else
            Stack(Z_STACK_REG) = HIGH_VAL
            Stack(Y_STACK_REG) = HIGH_VAL
            Stack(X_STACK_REG) = HIGH_VAL
        End If

    End Sub

    ''' <summary>
    ''' Slope interval with standard error S / sqrt(Sxx).
    ''' </summary>
    Private Sub SlopeCI(ByVal Alpha As Double)
        Dim temp As Double, Dev As Double
        ValidateAlpha(Alpha)
        BackupStack()
        If (bHaveRegressionResults) Then
            temp = S / Math.Sqrt(SumX2 - SumX * SumX / StatCount)
            Dev = TInv((1.0 - Alpha) / 2.0, Residual_df) * temp
            BackupStack()
            Stack(Z_STACK_REG) = Slope + Dev
            Stack(Y_STACK_REG) = Slope
            Stack(X_STACK_REG) = Slope - Dev
        Else
            Stack(Z_STACK_REG) = HIGH_VAL
            Stack(Y_STACK_REG) = HIGH_VAL
            Stack(X_STACK_REG) = HIGH_VAL
        End If
    End Sub

    ''' <summary>
    ''' Prediction interval for one new y at X, with the level taken from Y; the extra 1 under the
    ''' root adds the scatter of a single observation. MeanX comes from the last LRXY.
    ''' </summary>
    Private Sub YhatCI(ByVal X As Double, ByVal Alpha As Double)
        Dim temp As Double, Dev As Double, SumXiSq As Double
        ValidateAlpha(Alpha)
        BackupStack()
        If (bHaveRegressionResults) Then
            SumXiSq = SumX2 - SumX * SumX / StatCount
            temp = TInv((1 - Alpha) / 2, Residual_df)
            Dev = Math.Sqrt((X - MeanX) ^ 2 / SumXiSq + 1 / StatCount + 1) * S * temp
            Dim Y_Hat As Double = Intercept + Slope * X
            Stack(Z_STACK_REG) = Y_Hat + Dev
            Stack(Y_STACK_REG) = Y_Hat
            Stack(X_STACK_REG) = Y_Hat - Dev
        Else
            Stack(Z_STACK_REG) = HIGH_VAL
            Stack(Y_STACK_REG) = HIGH_VAL
            Stack(X_STACK_REG) = HIGH_VAL
        End If
    End Sub

    ''' <summary>
    ''' Interval for the fitted mean response at X: the same as CIYHAT without the extra 1, so it is
    ''' narrower.
    ''' </summary>
    Private Sub YhatCIFitted(ByVal X As Double, ByVal Alpha As Double)
        Dim temp As Double, Dev As Double, SumXiSq As Double
        ValidateAlpha(Alpha)
        BackupStack()
        If (bHaveRegressionResults) Then
            SumXiSq = SumX2 - SumX * SumX / StatCount
            temp = TInv((1 - Alpha) / 2, Residual_df)
            Dev = Math.Sqrt((X - MeanX) ^ 2 / SumXiSq + 1 / StatCount) * S * temp
            Dim Y_Hat As Double = Intercept + Slope * X
            Stack(Z_STACK_REG) = Y_Hat + Dev
            Stack(Y_STACK_REG) = Y_Hat
            Stack(X_STACK_REG) = Y_Hat - Dev
        Else
            Stack(Z_STACK_REG) = HIGH_VAL
            Stack(Y_STACK_REG) = HIGH_VAL
            Stack(X_STACK_REG) = HIGH_VAL
        End If
    End Sub

    ''' <summary>
    ''' The half-width is the square of t * sqrt((1 - R2) / Residual_df), added to and subtracted
    ''' from R2.
    ''' </summary>
    Private Sub CIRsqr(ByVal Alpha As Double)
        Dim temp As Double, Dev As Double
        ValidateAlpha(Alpha)
        BackupStack()
        If (bHaveRegressionResults) Then
            Dev = Math.Sqrt((1 - R2) / Residual_df)
            temp = (TInv((1 - Alpha) / 2, Residual_df) * Dev) ^ 2

            Stack(Z_STACK_REG) = R2 + temp
            Stack(Y_STACK_REG) = R2
            Stack(X_STACK_REG) = R2 - temp
        Else
            Stack(Z_STACK_REG) = HIGH_VAL
            Stack(Y_STACK_REG) = HIGH_VAL
            Stack(X_STACK_REG) = HIGH_VAL
        End If
    End Sub

    ''' <summary>
    ''' Interval for the correlation r, signed like the slope, through z = atanh(r): z plus and
    ''' minus QInv((1 - Alpha) / 2) / sqrt(n - 3), mapped back with tanh. QInv of a probability
    ''' below 0.5 is negative, so for Alpha 0.95, e is negative: Z receives the lower limit, X the
    ''' upper, and Y holds r.
    ''' </summary>
    Private Sub CIR(ByVal Alpha As Double)
        Dim r As Double, z1 As Double, z2 As Double, zhat As Double, e As Double
        r = Math.Sign(Slope) * Math.Sqrt(R2)
        ValidateAlpha(Alpha)
        BackupStack()
        Try
            If (bHaveRegressionResults) Then
                zhat = Math.Log((1 + r) / (1 - r)) / 2
                e = QInv((1 - Alpha) / 2) / Math.Sqrt(StatCount - 3)
                z1 = zhat + e
                z2 = zhat - e
                e = Math.Exp(2 * z2)
                z2 = (e - 1) / (e + 1)
                e = Math.Exp(2 * z1)
                z1 = (e - 1) / (e + 1)
                Stack(Z_STACK_REG) = z1
                Stack(Y_STACK_REG) = r
                Stack(X_STACK_REG) = z2
            Else
                Stack(Z_STACK_REG) = HIGH_VAL
                Stack(Y_STACK_REG) = HIGH_VAL
                Stack(X_STACK_REG) = HIGH_VAL
            End If

        Catch
            Stack(Z_STACK_REG) = 1.0E+100
            Stack(Y_STACK_REG) = 1.0E+100
            Stack(X_STACK_REG) = 1.0E+100
        End Try
    End Sub

    ' Return cumulative distribution function of Standard Normal Distribution
    ' Z is a zero- mean, unit-arianse value.
    '  See  W.H. Press et all NUMERIC RECIPES IN C; 2nd Edition; pg 225
    '  NOTE: this method if less accurate for higher absolute values of Z
    Private Function Qcdf2(ByVal z As Double) As Double
        ' Builds y from one of two polynomials chosen by x = |z| / 2, with y = 1 once x reaches 3.
        ' It maps y to the lower-tail probability as (1 + y) / 2 for positive z and (1 - y) / 2
        ' otherwise; z = 0 gives 0.5.
        Dim x As Double, y As Double
        If (z = 0.0) Then
            y = 0.0
        Else
            x = Math.Abs(z) / 2.0
            If (x >= 3.0) Then
                y = 1.0
            ElseIf (x < 1.0) Then
                Dim w As Double = x * x
                y = ((((((((0.000124818987 * w _
                         - 0.001075204047) * w + 0.005198775019) * w _
                      - 0.019198292004) * w + 0.059054035642) * w _
                   - 0.151968751364) * w + 0.319152932694) * w _
                - 0.5319230073) * w + 0.797884560593) * x * 2.0
            Else
                x -= 2.0
                y = (((((((((((((-0.000045255659 * x _
                     + 0.00015252929) * x - 0.000019538132) * x _
                  - 0.000676904986) * x + 0.001390604284) * x _
               - 0.00079462082) * x - 0.002034254874) * x _
            + 0.006549791214) * x - 0.010557625006) * x _
         + 0.011630447319) * x - 0.009279453341) * x _
      + 0.005353579108) * x - 0.002141268741) * x _
   + 0.000535310849) * x + 0.999936657524
            End If
        End If
        Return If(z > 0.0, (y + 1.0) / 2.0, (1.0 - y) / 2.0)
    End Function

    ''' <summary>
    ''' Normal density at X for the given mean and standard deviation; Q_PDF takes these from X, Y
    ''' and Z.
    ''' </summary>
    Protected Function Qpdf(ByVal X As Double, ByVal Mean As Double, ByVal Sdev As Double) As Double
        Return Math.Exp(-((X - Mean) / Sdev) ^ 2 / 2) / Sdev / Math.Sqrt(6.283185307179586)
    End Function

    ''' <summary>
    ''' Standard normal density: X = 0 gives about 0.3989.
    ''' </summary>
    Protected Function QStd(ByVal X As Double) As Double
        Return Math.Exp(-(X ^ 2) / 2) / Math.Sqrt(2 * Math.PI)
    End Function


    ''' <summary>
    ''' Student t density built from Gamma values; Df = 1 at X = 0 gives 1 / pi.
    ''' </summary>
    Protected Function Tpdf(ByVal X As Double, ByVal Df As Integer) As Double
        Return Gamma((Df + 1) / 2) / Gamma(Df / 2) / Math.Sqrt(Df * Math.PI) / (1 + X * X / Df) ^ ((Df + 1) / 2)
    End Function


    ''' <summary>
    ''' Chi-square density, with Df / 2 as a Double, and zero for X of 0 or less. Df 2 at X 2 gives
    ''' exp(-1) / 2, about 0.184.
    ''' </summary>
    Protected Function Chipdf(ByVal X As Double, ByVal Df As Integer) As Double
        Dim v2 As Double = Df / 2

        If (X > 0.0) Then
            Return (X ^ (v2 - 1) * Math.Exp(-X / 2)) / (2 ^ v2) / Gamma(v2)
        Else
            Return 0.0
        End If
    End Function


    ''' <summary>
    ''' F density using halves of both degrees of freedom: Df1 2 and Df2 2 at X 1 give 1 / (2^2 *
    ''' Beta(1, 1)) = 0.25.
    ''' </summary>
    Protected Function Fpdf(ByVal X As Double, ByVal Df1 As Integer, ByVal Df2 As Integer) As Double
        Dim va As Double = Df1 / 2
        Dim vb As Double = Df2 / 2
        Return ((Df1 / Df2) ^ va * X ^ (va - 1)) _
               / (1 + (Df1 / Df2) * X) ^ (va + vb) / Beta(va, vb)

    End Function


    ' Return cumulative distribution function of Standard Normal Distribution
    ' Z is a zero- mean, unit-arianse value.
    '  See  W.H. Press et all NUMERIC RECIPES IN C; 2nd Edition; pg 225
    Protected Function Qcdf(ByVal X As Double) As Double
        Dim TwoPi As Double, R1 As Double, n As Integer, SUM As Double, z As Double, p As Double
        Dim A(5) As Double
        ' initialize A
        TwoPi = 8.0 * Math.Atan(1.0)
        A(1) = 0.31938153
        A(2) = -0.356563782
        A(3) = 1.781477937
        A(4) = -1.821255978
        A(5) = 1.330274429

        ' A five-term polynomial in p = 1/(1 + 0.2316419 |X|) approximates the upper tail of |X|,
        ' which is subtracted from 1 for X >= 0.
        p = 1 / (1 + 0.2316419 * Math.Abs(X))
        SUM = 0.0
        z = 1.0
        For n = 1 To 5
            z = z * p
            SUM = SUM + A(n) * z
        Next
        R1 = Math.Exp(-X * X / 2) / Math.Sqrt(TwoPi) * SUM
        R1 = IIf(X >= 0, 1 - R1, R1)
        Return R1
    End Function

    ' Return the inverse of  the cumulative distribution function of Standard Normal Distribution
    ' Z is a zero- mean, unit-arianse value.
    '  See  W.H. Press et all NUMERIC RECIPES IN C; 2nd Edition; pg 225
    Protected Function QInv(ByVal X As Double) As Double
        ' Rational approximation in T = sqrt(ln(1 / q^2)), where q is the smaller tail. X is first
        ' clamped into 0.0001 to 0.9999, so 0 and 1 give finite values. The result is negative
        ' below 0.5 and positive above: about -1.96 for 0.025 and 1.96 for 0.975.
        Dim Z As Double, T As Double, Z2 As Double, P As Double, I As Integer
        Dim C(3) As Double, D(3) As Double

        C(0) = 2.515517
        C(1) = 0.802853
        C(2) = 0.010328
        C(3) = 0.0
        D(0) = 1.0
        D(1) = 1.432788
        D(2) = 0.189269
        D(3) = 0.001308

        If (X <= 0.0) Then X = 0.0001
        If (X >= 1.0) Then X = 0.9999

        If (X <= 0.5) Then
            T = Math.Sqrt(Math.Log(1.0 / (X ^ 2)))
        Else
            T = Math.Sqrt(Math.Log(1.0 / ((1.0 - X) ^ 2)))
        End If

        Z = 0.0
        Z2 = 0.0
        P = 1.0

        For I = 0 To 3
            Z = Z + C(I) * P
            Z2 = Z2 + D(I) * P
            P = P * T
        Next

        Z = T - Z / Z2
        Z = IIf(X > 0.5, Z, -Z)

        Return Z

    End Function

    ' Return cumulative distribution function of t-distribution
    ' for a given value of variable X and degrees of freedom, Df
    Protected Function T(ByVal X As Double, ByVal Df As Integer) As Double
        ' Closed-form series in theta = atan(|X| / sqrt(Df)), with separate sums for even and odd
        ' Df. Result is the central probability for |X|, and the return maps it to the lower tail.
        ' Df 1 at X 1 gives theta = pi/4, Result 0.5 and a return of 0.75; Df 2 at X sqrt(2) gives
        ' sin(pi/4), a return of about 0.8536.
        Dim Theta As Double, sum As Double, a As Double, Cosx As Double, Result As Double
        Dim N As Integer

        Theta = Math.Atan(Math.Abs(X) / Math.Sqrt(Df))

        If (Df Mod 2 = 0) Then
            a = 1
            sum = 1
            Cosx = Math.Cos(Theta)
            Cosx = Cosx * Cosx
            For N = 2 To Df - 2 Step 2
                a *= (N - 1) / N * Cosx
                sum = sum + a
            Next
            Result = Math.Sin(Theta) * sum
        Else
            Result = 2 * Theta / Math.PI
            If (Df > 1) Then
                a = 1
                sum = 1
                Cosx = Math.Cos(Theta)
                Cosx = Cosx * Cosx
                For N = 2 To Df - 3 Step 2
                    a *= N / (N + 1) * Cosx
                    sum = sum + a
                Next
                Result = Result + (2 / Math.PI) * Math.Cos(Theta) _
                                  * (Math.Sin(Theta) * sum)
            End If
        End If
        Return If(X > 0.0, (1 + Result) / 2.0, (1 - Result) / 2.0)
    End Function

    ' Return inverse cumulative distribution function of t-distribution
    ' for a given value of probability X and degrees of freedom, Df
    Protected Function TInv(ByVal X As Double, ByVal Df As Integer) As Double
        ' Expands the t quantile around the normal quantile z = QInv(X) with four correction terms
        ' in powers of 1 / Df, so larger Df bring the result toward |z|. For X below 0.5, both
        ' QInv and the final If change sign, so the result is non-negative on both sides: 0.025
        ' and 0.975 give the same value.
        Dim R1 As Double, R2 As Double, z As Double
        Dim a(9) As Double, C(4) As Double, i As Integer

        If (X <= 0.0) Then X = 0.0001
        If (X >= 1.0) Then X = 0.9999

        z = QInv(X)

        a(1) = z
        For i = 2 To 9
            a(i) = a(i - 1) * z
        Next i
        C(1) = 0.25 * (a(3) + a(1))
        C(2) = (5 * a(5) + 16 * a(3) + 3 * a(1)) / 96.0
        C(3) = (3 * a(7) + 19 * a(5) + 17 * a(3) - 15 * a(1)) / 384.0
        C(4) = (79 * a(9) + 776 * a(7) + 1482 * a(5) - 1920 * a(3) - 945 * a(1)) / 92160.0
        R1 = z
        R2 = 1.0
        For i = 1 To 4
            R2 = R2 * Df
            R1 = R1 + C(i) / R2
        Next
        Return If(X >= 0.5, R1, -R1)
    End Function


    ' Compute the Chi Cumulative Distribution Function for a given Probability X
    ' and degrees oif freedom, Df
    Protected Function Chi(ByVal X As Double, ByVal Df As Integer) As Double
        ' Lower-tail chi-square probability from (h^k e^-h / Gamma(k + 1)) times (1 + the sum of
        ' X^i / ((Df + 2)(Df + 4)...(Df + 2i))), stopped at a term below 1e-10 or after 1000
        ' terms. For Df 2 at X 2, each term is 1 / (i + 1)!, the bracket is e - 1, and the result
        ' is 1 - e^-1, about 0.632.
        Dim I As Integer, N As Integer, h As Double, k As Double, term As Double, SUM As Double

        SUM = 0.0
        h = X / 2.0
        k = Df / 2.0

        I = 1
        Do
            term = 1.0
            For N = 1 To I
                term = term * (Df + 2 * N)
            Next
            term = (X ^ I) / term
            SUM = SUM + term

            I = I + 1
        Loop Until (term < 0.0000000001 Or I > 1000)

        Return (h ^ k * Math.Exp(-h)) / Gamma(k + 1) * (1.0 + SUM)
    End Function


    ' Computing the Inverse cumulative Chi Distribution  for a given Probability X
    '  and degrees oif freedom, Df
    Protected Function ChiInv(ByVal X As Double, ByVal Df As Integer) As Double
        ' Cube-of-normal approximation Df (1 - a/Df + z sqrt(a/Df))^3, with a = 2/9 and z =
        ' QInv(X), and X clamped as in QInv; larger probabilities give larger quantiles.
        Const a As Double = 2 / 9

        Dim z As Double, Result As Double

        If (X <= 0.0) Then X = 0.0001
        If (X >= 1.0) Then X = 0.9999

        z = QInv(X)
        Result = 1.0 - a / Df + z * Math.Sqrt(a / Df)
        Result = Df * Result ^ 3

        Return Result
    End Function

    '  return the natural log of N!
    Protected Function LnFactorial(ByVal N As Integer) As Double
        ' Sums ln 2 through ln N: N 1 gives 0, and N below 1, 0 included, returns -1.
        Dim SUM As Double = 0.0
        If (N < 1) Then Return -1.0

        While N > 1
            SUM = SUM + Math.Log(N)
            N -= 1
        End While
        Return SUM
    End Function

    ''' <summary>
    ''' Takes |Fix(X)|, so -4.7 is treated as 4.
    ''' </summary>
    Private Sub fxLnFact()
        BackupStack()
        Stack(X_STACK_REG) = LnFactorial(CInt(Math.Abs(Fix(Stack(X_STACK_REG)))))
    End Sub

    ' Return Ln(Gamma(XX))
    ' -- -- See W.H.  Press,  et al.  NUMERICAL  RECIPES,  2nd ed.,  p.  214
    Protected Function LnGamma(ByVal XX As Double) As Double
        ' Sums 14 coefficient terms over XX + 1 to XX + 14 onto a start value of Ser, and combines
        ' the result with (XX + 0.5) ln(XX + 5.2421875) - (XX + 5.2421875). An exception inside
        ' jumps to Err1, which returns -1.
        Dim Result As Double
        Dim Y As Double, Temp As Double, Ser As Double, j As Integer

        Dim cof() As Double = New Double() {57.15623566586292, -59.59796035547549, 14.136097974741746, -0.4919138160976202, 3.399464998481189E-05, 4.652362892704858E-05, -9.837447530487956E-05, 0.0001580887032249125, -0.00021026444172410488, 0.00021743961811521265, -0.0001643181065367639, 8.441822398385275E-05, -2.6190838401581408E-05, 3.6899182659531625E-06}

        Try
            Y = XX
            Temp = XX
            Temp += 5.2421875
            Temp = (XX + 0.5) * Math.Log(Temp) - Temp
            Ser = 0.9999999999999971
            For j = 0 To 13
                Y += 1
                Ser += cof(j) / Y
            Next j
            Result = Temp + Math.Log(2.5066282746310007 * Ser / XX)
        Catch  ' Out of Gamma range
            GoTo Err1
        End Try
        Return Result
Err1:
        Return -1.0
    End Function


    Private Sub fxLnGamma()
        BackupStack()
        Stack(X_STACK_REG) = LnGamma(Stack(X_STACK_REG))
    End Sub

    ''' <summary>
    ''' A value whose magnitude is below MinVal is replaced by MinVal.
    ''' </summary>
    Protected Sub SetMinVal(ByRef X As Double, ByVal MinVal As Double)
        If (Math.Abs(X) < MinVal) Then X = MinVal
    End Sub

    ''' <summary>
    ''' Continued fraction for the incomplete beta ratio, evaluated forward with two partial steps
    ''' (even, then odd) per iteration. It stops when the odd step's factor is within 1e-7 of 1 or
    ''' after 10000 iterations, and returns -1 if the arithmetic throws.
    ''' </summary>
    Protected Function BetaCf(ByVal X As Double, ByVal a As Double, ByVal b As Double) As Double
        ' Returns the continued fraction used by the incomplete beta function Beta(a,b,X)
        ' NAG Utility function
        ' Document updated 13 July 2011
        Try
            Dim m As Integer, m2 As Integer, Aa As Double, c As Double, d As Double, del As Double, h As Double, Qab As Double, Qap As Double, Qam As Double
            Const MAXIT As Integer = 10000, eps As Double = 0.0000001

            Qab = a + b
            Qap = a + 1.0
            Qam = a - 1.0
            c = 1.0
            d = 1.0 - Qab * X / Qap
            SetMinVal(d, Double.MinValue)
            d = 1.0 / d
            h = d
            For m = 1 To MAXIT
                m2 = m + m
                Aa = m * (b - m) * X / ((Qam + m2) * (a + m2))
                d = 1.0 + Aa * d
                SetMinVal(d, Double.MinValue)
                c = 1.0 + Aa / c
                SetMinVal(c, Double.MinValue)
                d = 1.0 / d
                h *= d * c
                Aa = -(a + m) * (Qab + m) * X / ((a + m2) * (Qap + m2))
                d = 1.0 + Aa * d
                SetMinVal(d, Double.MinValue)
                c = 1.0 + Aa / c
                SetMinVal(c, Double.MinValue)
                d = 1.0 / d
                del = d * c
                h *= del
                If (Math.Abs(del - 1.0) < eps) Then Exit For
            Next
            BetaCf = h
        Catch
            BetaCf = -1
        End Try
    End Function

    ''' <summary>
    ''' For large a and b, integrates with 18 fixed node and weight pairs between X and a limit xu.
    ''' xu lies past X and the mean a / (a + b) by several multiples of the spread t, which is
    ''' sqrt(ab / ((a + b)^2 (a + b + 1))). X at or past 1 returns 1, and X at or below 0 returns 0.
    ''' </summary>
    Protected Function BetaiApprox(ByVal X As Double, ByVal a As Double, ByVal b As Double) As Double
        ' NAG Utility function
        ' Document updated 13 July 2011
        Dim j As Integer, xu As Double, t As Double, sum As Double, ans As Double
        Dim a1 As Double = a - 1
        Dim b1 As Double = b - 1
        Dim mu As Double = a / (a + b)
        Dim lnmu As Double = Math.Log(mu)
        Dim lnmuc As Double = Math.Log(1.0 - mu)
        Dim y() As Double = New Double() {0.0021695375159141994, 0.011413521097787704, 0.027972308950302116, 0.05172701560049242, 0.08250222548434094, 0.12007019910960293, 0.1641528330075247, 0.21442376986779355, 0.27051082840644336, 0.33199876341447887, 0.39843234186401943, 0.46931971407375483, 0.5441360555665797, 0.6223274528803108, 0.7033150046559717, 0.7864991076831345, 0.8712638961906152, 0.9569818015262914}
        Dim w() As Double = New Double() {0.005565719664244557, 0.01291594728406542, 0.020181515297735382, 0.027298621498568734, 0.03421381077029954, 0.04087575092364326, 0.04723508349026558, 0.05324471397775969, 0.0588601442453248, 0.06403979735501548, 0.06874532383573641, 0.07294188500565309, 0.07659841064587064, 0.07968782891207167, 0.0821872667043397, 0.08407821897966195, 0.08534668573933872, 0.08598327567039482}
        Try
            t = Math.Sqrt(a * b / (Sqr(a + b) * (a + b + 1.0)))
            If (X > mu) Then
                If (X >= 1.0) Then
                    Return 1.0
                End If
                xu = Math.Min(1, Math.Max(mu + 10.0 * t, X + 5.0 * t))
            Else
                If (X <= 0.0) Then
                    Return 0.0
                End If
                xu = Math.Max(0, Math.Min(mu - 10.0 * t, X - 5.0 * t))
            End If
            sum = 0.0
            For j = 0 To 17
                t = X + (xu - X) * y(j)
                sum = sum + w(j) * Math.Exp(a1 * (Math.Log(t) - lnmu) + b1 * (Math.Log(1.0 - t) - lnmuc))
            Next
            ans = sum * (xu - X) * Math.Exp(a1 * lnmu - LnGamma(a) + b1 * lnmuc - LnGamma(b) + LnGamma(a + b))
            BetaiApprox = If(ans > 0.0, 1.0 - ans, -ans)
        Catch
            BetaiApprox = -1
        End Try
    End Function


    ''' <summary>
    ''' Invalid shapes or X outside 0 to 1 return HIGH_VAL, and the endpoints return X itself. For
    ''' moderate shapes, bt = X^a (1 - X)^b / Beta(a, b) scales BetaCf, applied directly when X is
    ''' below (a + 1) / (a + b + 2) and otherwise through I_x(a, b) = 1 - I_(1-x)(b, a). When both
    ''' shapes exceed 3000, the call goes to BetaiApprox.
    ''' </summary>
    Protected Function RegIncompleteBeta(ByVal X As Double, ByVal a As Double, ByVal b As Double) As Double
        ' Returns the incomplete Beta function ratio.
        ' NAG Utility function
        ' Document updated 13 July 2011
        Dim bt As Double

        If (a <= 0.0 Or b <= 0.0) Then
            Return HIGH_VAL
        ElseIf (X < 0.0 Or X > 1.0) Then
            Return HIGH_VAL
        ElseIf (X = 0.0 Or X = 1.0) Then
            Return X
        Else
            If (a > 3000.0 And b > 3000.0) Then
                Return BetaiApprox(X, a, b)
            Else
                bt = (X ^ a) * (1.0 - X) ^ b / Beta(a, b)

                If (X < (a + 1.0) / (a + b + 2.0)) Then
                    Return bt * BetaCf(X, a, b) / a
                Else
                    Return 1.0 - bt * BetaCf(1.0 - X, b, a) / b
                End If
            End If
        End If
    End Function

    ' Return cumulative distribution function of F-distribution
    ' for a given value of variable F and degrees of freedom, Df1 and Df2
    Protected Function Fcdf(ByVal F As Double, ByVal Df1 As Integer, ByVal Df2 As Integer) As Double
        ' Maps F to x = Df1 F / (Df1 F + Df2) and returns the incomplete beta ratio with shapes
        ' Df1/2 and Df2/2: Df1 2 and Df2 2 at F 1 give x 0.5 with shapes 1 and 1, so 0.5.
        If Not (F = 1.0 And Df1 = 1 And Df2 = 1) Then
            Return RegIncompleteBeta(Df1 * F / (Df1 * F + Df2), Df1 / 2.0, Df2 / 2.0)
        Else
            Return 0.5
        End If
    End Function

    'Return the cumulative distribution function Fcdf that varies the procedure according to the degrees of freedom, Df1 and Df2
    'REF: Abramowitz, Milton, and Stegun, Irene A., EDS, HANDBOOK OF MATHEMATICAL FUNCTIONS, Government Printing Office, Washington, D.C.
    Protected Function Fcdf2(ByVal F As Double, ByVal Df1 As Integer, ByVal Df2 As Integer) As Double
        ' Closed forms chosen by parity. A degree of freedom of 1 uses a direct power formula. An
        ' even Df1 below an even Df2, or any even Df2, uses a finite series in y = Df2 / (Df2 +
        ' Df1 F). All other cases use a trigonometric series in theta = atan(sqrt(Df1 F / Df2)).
        Dim w As Double, c As Double, X As Double, y As Double
        ' 1:  special case if either degrees of freedom are equal to 1:
        If (Df1 = 1 Or Df2 = 1) Then
            X = Df1 * F / (Df1 * F + Df2)
            If (Df1 = 1) Then
                Return 1.0 - (1.0 - X) ^ (Df2 / 2.0)
            Else
                Return X ^ (Df1 / 2.0)
            End If
        End If
        ' 2: consider all other other combinations
        Dim isv1even As Boolean = (Df1 Mod 2) = 0
        Dim isv2even As Boolean = (Df2 Mod 2) = 0

        Dim IsSwap As Boolean, IsSwap1 As Boolean
        If (isv1even) And (isv2even) And (Df1 < Df2) Then
            IsSwap = True
            IsSwap1 = False
        ElseIf (isv2even) Then
            IsSwap = False
            IsSwap1 = True
        Else
            IsSwap = False
            IsSwap1 = False
        End If
        ' 2.2 Use exact formulas (with tweaks to handle special cases when V2 is even)
        Dim A As Double, Result As Double, b As Double, Theta As Double, Cosx As Double, sx As Double, Cossqx As Double
        Dim Sinsqx As Double, temp As Double
        y = Df2 / (Df2 + Df1 * F)
        w = 0.0
        If (IsSwap) Then
            If (Df1 = 2) Then
                w = 1.0
            ElseIf (Df1 = 4) Then
                w = 1.0 + (Df2 / 2) * (1.0 - y)
            Else
                c = Df2 * (Df2 + 2) / 2 / 4
                w = 1.0 + (Df2 / 2) * (1 - y) + c * (1 - y) ^ 2
                For A = 8 To Df1 Step 2
                    c *= (Df2 + A - 4) / (A - 2)
                    w = w + c * (1 - y) ^ ((A - 2) \ 2)
                Next
            End If
            X = y ^ (Df2 / 2) * w
            Return 1.0 - X
        ElseIf (IsSwap1) Then
            If (Df2 = 2) Then
                w = 1.0
            ElseIf (Df2 = 4) Then
                w = 1.0 + (Df1 / 2) * y
            Else
                c = (Df1 * (Df1 + 2)) / 2 / 4
                w = 1.0 + (Df1 / 2) * y + c * y ^ 2
                For b = 8 To Df2 Step 2
                    c *= (Df1 + b - 4) / (b - 2)
                    w = w + c * y ^ ((b - 2) \ 2)
                Next
            End If
            X = 1.0 - (1.0 - y) ^ (Df1 / 2) * w
            Return 1.0 - X
        Else
            Theta = Math.Atan(Math.Sqrt(Df1 / Df2 * F))
            Cosx = Math.Cos(Theta) : sx = Math.Sin(Theta)
            If (Df2 > 1) Then
                w = Cosx
                c = 1.0
                Cossqx = Cosx
                For b = 5 To Df2 Step 2
                    c *= (b - 3) / (b - 2)
                    Cossqx *= Cosx * Cosx
                    w = w + c * Cossqx
                Next
                Result = (2 / Math.PI) * (Theta + sx * w)
            Else
                Result = 2 * Theta / Math.PI
            End If
            If (Df2 > 1) And (Df1 >= 1) Then
                w = 1.0
                c = 1.0
                Sinsqx = 1.0
                For A = 5 To Df1 Step 2
                    c *= (Df2 + A - 4) / (A - 2)
                    Sinsqx *= sx * sx
                    w = w + c * Sinsqx
                Next
                temp = 2 / Math.Sqrt(Math.PI) * Gamma((Df2 - 1) / 2 + 1) / Gamma((Df2 - 2) / 2 + 1) * sx * (Cosx ^ Df2) * w
            Else
                If (Df1 = 1) Then
                    temp = 0
                Else
                    temp = 0
                End If
            End If
            Result = 1.0 - Result + temp
            Return 1 - Result
        End If
    End Function


    ' Return inverse cumulative distribution function of F-distribution
    ' for a given value of probability F and degrees of freedom, Df1 and Df2
    Protected Function FInv(ByVal F As Double, ByVal Df1 As Integer, ByVal Df2 As Integer) As Double
        ' Secant-style search from X = 1. Each step evaluates Fcdf at X and at X + Delta, with
        ' Delta = 0.001 (1 + |X|), and moves X by Delta * D1 / (D2 - D1). It stops when the move
        ' is at most 1e-6 or after about 100 steps.
        Dim X As Double, Delta As Double, D1 As Double, D2 As Double, n As Integer = 0

        If (F = 0.5 And Df1 = 1 And Df2 = 1) Then
            Return 1.0 ' special case
        Else
            Try
                X = 1.0
                Do
                    Delta = 0.001 * (1.0 + Math.Abs(X))
                    D1 = Fcdf(X, Df1, Df2) - F
                    D2 = Fcdf(X + Delta, Df1, Df2) - F
                    D2 = Delta * D1 / (D2 - D1)
                    X = X - D2
                    n += 1
                Loop Until (Math.Abs(D2) <= 0.000001 Or n > 100)
                Return X
            Catch
                ' fake an infinity by returning  0
                Return 0.0
            End Try
        End If
    End Function

    ''' <summary>
    ''' Sum of X^i for i between First and Last, both taken as absolute values, with zero read as 1
    ''' and the bounds swapped if reversed: X 2 from 1 to 3 gives 2 + 4 + 8 = 14. SUMPWR supplies
    ''' the base from X, First from Y and Last from Z, and the Object returned holds a Double.
    ''' </summary>
    Protected Function SumPower(ByVal X As Double, ByVal Last As Integer, Optional ByVal First As Integer = 1) As Object
        Dim Sum As Double = 0.0, I As Integer, Y As Double
        First = Math.Abs(First)
        Last = Math.Abs(Last)
        If (First = 0) Then First = 1
        If (Last = 0) Then Last = 1

        If (First > Last) Then
            I = First
            First = Last : Last = I
        End If

        For I = First To Last
            Try
                Y = X ^ I
            Catch
                Console.WriteLine("Warning! Error in calculating (" & CStr(X) & _
                                  ")^(" & CStr(I) & ") in SUMPWR command")
                Console.WriteLine("Returning " & CStr(Sum))
                Return Sum
            End Try
            Try
                Sum = Sum + Y
            Catch
                Console.WriteLine("Warning! Error in adding " & CStr(Y) & " to sum of " & CStr(Sum) & _
                                               " in SUMPWR command")
                Console.WriteLine("Returning " & CStr(HIGHEST_VAL))
                Return HIGHEST_VAL
            End Try
        Next
        Return Sum
    End Function

    ''' <summary>
    ''' Same bounds handling with terms 1 / X^i: X 2 from 1 to 3 gives 0.875.
    ''' </summary>
    Protected Function SumNegPower(ByVal X As Double, ByVal Last As Integer, Optional ByVal First As Integer = 1) As Object
        Dim Sum As Double = 0.0, I As Integer, Y As Double
        First = Math.Abs(First)
        Last = Math.Abs(Last)
        If (First = 0) Then First = 1
        If (Last = 0) Then Last = 1

        If (First > Last) Then
            I = First
            First = Last : Last = I
        End If

        For I = First To Last
            Try
                Y = 1.0 / (X ^ I)
            Catch
                Console.WriteLine("Warning! Error in calculating 1/(" & CStr(X) & _
                                  ")^(" & CStr(I) & ") in SUMNEGPWR command")
                Console.WriteLine("Returning " & CStr(Sum))
                Return Sum
            End Try
            Try
                Sum = Sum + Y
            Catch
                Console.WriteLine("Warning! Error in adding " & CStr(Y) & " to sum of " & CStr(Sum) & _
                                               " in SUMPNEGWR command")
                Console.WriteLine("Returning " & CStr(HIGHEST_VAL))
                Return HIGHEST_VAL
            End Try
        Next
        Return Sum
    End Function


    ''' <summary>
    ''' Adds X^i from First upward until a term's size is at most Toler (never below 1e-8); X of 1
    ''' or more returns HIGHEST_VAL. X 0.5 with Toler 0.1 adds 0.5, 0.25, 0.125 and 0.0625 for
    ''' 0.9375, including the term that meets the tolerance.
    ''' </summary>
    Protected Function SumPowerToler(ByVal X As Double, ByVal Toler As Double, Optional ByVal First As Integer = 1) As Object
        Dim Sum As Double = 0.0, I As Integer, Y As Double
        If (X >= 1) Then Return HIGHEST_VAL
        First = Math.Max(1, Math.Abs(First))
        Toler = Math.Max(0.00000001, Toler)
        I = First
        Do
            Try
                Y = X ^ I
            Catch
                Console.WriteLine("Warning! Error in calculating (" & CStr(X) & _
                                  ")^(" & CStr(I) & ") in SUMPWRTOL command")
                Console.WriteLine("Returning " & CStr(Sum))
                Return Sum
            End Try

            Try
                Sum += Y
            Catch
                Console.WriteLine("Warning! Error in adding " & CStr(Y) & " to sum of " & CStr(Sum) & _
                                               " in SUMPWRTOL command")
                Console.WriteLine("Returning " & CStr(HIGHEST_VAL))
                Return HIGHEST_VAL
            End Try
            I += 1
        Loop Until (Math.Abs(Y) <= Toler)
        Return Sum
    End Function


    ''' <summary>
    ''' Sums binomial differences into an alternating series and converts the total. Sum starts with
    ''' the k = 0 term 0.5. For each k, p is the sum over m of (-1)^m C(k, m) / (m + q)^s, with the
    ''' m = 0 term fixed at 1, divided by 2^(k + 1). Terms stop below 1e-10 in size or after k =
    ''' 1000, and the sum is divided by 1 - 2^(1 - s).
    ''' </summary>
    Protected Function Zeta(ByVal s As Double, ByVal Toler As Double, Optional ByVal q As Double = 1.0)
        '   from wikipedia:
        ' The relation between the zeta function and the eta function is (cf. Abel plasma summation formula[6]): 
        ' (1-2^(1-s))* zeta (s) = sum[n=1; n = Infinity] {((-1) ^ n-1) / n^s) (This is only conditionally convergent 
        'for s >= 0 whereas the original sum is only convergent for s > 1.)

        'An efficient method for computing the eta function (implemented at William Press's site) is straightforward to convert to computing 
        ' the zeta function by following the above relationship. It is available in several other languages as well.
        ' Note that it has been shown (for example by Borwein[7] above) that computation of the eta function is much easier for large s 
        ' (Re(s) > 1, enabling requests forÎ¶(s) via Î·(s0 equivalent to the above formulation)). Therefore, in regions where the eta is 
        ' not computed efficiently by the above algorithm, the functional equation for zeta and eta can be used to obtain Î·(s) for Re(s) > 1.
        Dim Sum As Double, p As Double, n As Integer, m As Integer, k As Integer, g As Double, x As Double
        Dim f As Double, r As Double, binom As Double, sgn As Integer
        ' s = 1 would make the final divisor 1 - 2^0 zero.
        If (s = 1) Or (q < 1) Then Return HIGHEST_VAL ' emulate an infinity
        Toler = Math.Min(0.00000001, Toler)
        Try
            Sum = 0.5
            g = 1.0 : k = 1
            Do
                ' g is k!. Over the m loop, r is divided by k, then k - 1, and so on, so it equals
                ' (k - m)! and g / f / r is C(k, m). For k 2, m 1 gives 2 / 1 / 1 = 2 and m 2
                ' gives 2 / 2 / 1 = 1.
                p = 1.0 : sgn = -1 : g *= k
                f = 1.0 : r = g : n = k
                For m = 1 To k
                    f *= m
                    If (n > 0) Then
                        r /= n
                        r = Math.Max(1, r)
                        n -= 1
                    End If
                    binom = g / f / r
                    p += sgn * binom / (m + q) ^ s
                    sgn = -sgn
                Next
                ' Each difference sum is weighted by 1 / 2^(k + 1), so k 1 and k 2 carry 1/4 and
                ' 1/8 after the starting 1/2.
                x = p / 2 ^ (k + 1)
                Sum += x
                If (Math.Abs(x) < 0.0000000001) Then Exit Do
                k += 1
            Loop Until (k > 1000)

        Catch
        End Try
        Return Sum / (1.0 - 2 ^ (1.0 - s))
    End Function

    ''' <summary>
    ''' Adds 1 / X^i from First until a term is at most Toler (at least 1e-8); X of 1 or less
    ''' returns HIGHEST_VAL. X 2 with Toler 0.1 adds 0.5, 0.25, 0.125 and 0.0625 for 0.9375.
    ''' </summary>
    Protected Function SumNegPowerToler(ByVal X As Double, ByVal Toler As Double, Optional ByVal First As Integer = 1) As Object
        Dim Sum As Double = 0.0, I As Integer, Y As Double
        If (X <= 1) Then Return HIGHEST_VAL
        First = Math.Max(1, Math.Abs(First))
        Toler = Math.Max(0.00000001, Toler)
        I = First
        Do
            Try
                Y = 1.0 / (X ^ I)
            Catch
                Console.WriteLine("Warning! Error in calculating 1/(" & CStr(X) & _
                                  ")^(" & CStr(I) & ") in SUMNEGPWRTOL command")
                Console.WriteLine("Returning " & CStr(Sum))
                Return Sum
            End Try

            Try
                Sum += Y
            Catch
                Console.WriteLine("Warning! Error in adding " & CStr(Y) & " to sum of " & CStr(Sum) & _
                                               " in SUMPNEGWRTOL command")
                Console.WriteLine("Returning " & CStr(HIGHEST_VAL))
                Return HIGHEST_VAL
            End Try
            I += 1
        Loop Until (Math.Abs(Y) <= Toler)
        Return Sum
    End Function

    ''' <summary>
    ''' Executes one token. Numbers are pushed; otherwise the If chain is tried in order, with
    ''' longer prefixes ahead of the shorter ones they contain (STOIND before STOSTIND before STOST
    ''' before STO; RCLSTIND before RCLST before RCLIND before RCL). Reordering these branches would
    ''' route commands to the wrong handler. A token that matches no branch does nothing and sets no
    ''' error.
    ''' </summary>
    Public Sub ParseToken(ByVal tok As String)
        If (tok.Trim.Length = 0) Then Exit Sub

        tok = tok.ToUpper

        Dim Y As Double
        Dim n As Integer

        ' IsNumeric accepts signed numbers, so "-3" is pushed rather than taken as subtraction.
        If IsNumeric(tok) Then
            Enter(CDbl(tok))
        ElseIf ("+-*/^".IndexOf(tok) > -1) Then
            If (tok = "+") Then
                Add()
            ElseIf (tok = "-") Then
                Subtract()
            ElseIf (tok = "*") Then
                Multiply()
            ElseIf tok = "/" Then
                Divide()
            Else
                Exponentiate()
            End If

        ElseIf (tok = "CLX") Then
            ' CLX and CHS change X in place without a snapshot, so LASTX still recalls the
            ' previous operation's operands.
            Stack(X_STACK_REG) = 0.0
        ElseIf tok = "SIGN" Then
            BackupStack()
            Stack(X_STACK_REG) = Math.Sign(Stack(X_STACK_REG))
        ElseIf (tok = "CHS") Then
            Stack(X_STACK_REG) = -Stack(X_STACK_REG)

        ElseIf (tok.StartsWith("STOIND")) Then
            ' The operator character follows STOIND, so the index starts at the eighth character:
            ' "STOIND+12" adds X to Mem(Mem(12)).
            If (tok.StartsWith("STOIND+")) Then
                StoIndPlus(tok.Substring(7))
            ElseIf (tok.StartsWith("STOIND-")) Then
                StoIndMinus(tok.Substring(7))
            ElseIf (tok.StartsWith("STOIND*")) Then
                StoIndMult(tok.Substring(7))
            ElseIf (tok.StartsWith("STOIND/")) Then
                StoIndDiv(tok.Substring(7))
            Else
                StoInd(tok.Substring(6))
            End If
        ElseIf (tok.StartsWith("STOSTIND")) Then
            ' implicit subscript handling
            If (tok = "STOSTINDY") Then
                ' The index comes from the named register and the value from X; in STOSTINDX both
                ' come from X, so X 7 stores 7 in Mem(7).
                SetMem(CInt(Fix(Stack(Y_STACK_REG))), Stack(X_STACK_REG))
            ElseIf (tok = "STOSTINDX") Then
                SetMem(CInt(Fix(Stack(X_STACK_REG))), Stack(X_STACK_REG))
            ElseIf (tok = "STOSTINDZ") Then
                SetMem(CInt(Fix(Stack(Z_STACK_REG))), Stack(X_STACK_REG))
            ElseIf (tok = "STOSTINDT") Then
                SetMem(CInt(Fix(Stack(T_STACK_REG))), Stack(X_STACK_REG))
                ' implicit subscript incremental addition
            ElseIf (tok = "STOSTINDX+") Then
                ' Out-of-range indices go through GetMem and SetMem, which record a message
                ' instead of throwing.
                n = CInt(Fix(Stack(X_STACK_REG)))
                SetMem(n, GetMem(n) + Stack(X_STACK_REG))
            ElseIf (tok = "STOSTINDX-") Then
                n = CInt(Fix(Stack(X_STACK_REG)))
                SetMem(n, GetMem(n) - Stack(X_STACK_REG))
            ElseIf (tok = "STOSTINDX*") Then
                n = CInt(Fix(Stack(X_STACK_REG)))
                SetMem(n, GetMem(n) * Stack(X_STACK_REG))
            ElseIf (tok = "STOSTINDX/") Then
                If (Stack(X_STACK_REG) <> 0.0) Then
                    n = CInt(Fix(Stack(X_STACK_REG)))
                    SetMem(n, GetMem(n) / Stack(X_STACK_REG))
                Else
                    sErrMessage = "Error in STOSTINDX/ command"
                End If

            ElseIf (tok = "STOSTINDY+") Then
                n = CInt(Fix(Stack(Y_STACK_REG)))
                SetMem(n, GetMem(n) + Stack(X_STACK_REG))
            ElseIf (tok = "STOSTINDY-") Then
                n = CInt(Fix(Stack(Y_STACK_REG)))
                SetMem(n, GetMem(n) - Stack(X_STACK_REG))
            ElseIf (tok = "STOSTINDY*") Then
                n = CInt(Fix(Stack(Y_STACK_REG)))
                SetMem(n, GetMem(n) * Stack(X_STACK_REG))
            ElseIf (tok = "STOSTINDY/") Then
                If (Stack(X_STACK_REG) <> 0.0) Then
                    n = CInt(Fix(Stack(Y_STACK_REG)))
                    SetMem(n, GetMem(n) / Stack(X_STACK_REG))
                Else
                    sErrMessage = "Error in STOSTINDY/ command"
                End If


            ElseIf (tok = "STOSTINDZ+") Then
                n = CInt(Fix(Stack(Z_STACK_REG)))
                SetMem(n, GetMem(n) + Stack(X_STACK_REG))
            ElseIf (tok = "STOSTINDZ-") Then
                n = CInt(Fix(Stack(Z_STACK_REG)))
                SetMem(n, GetMem(n) - Stack(X_STACK_REG))
            ElseIf (tok = "STOSTINDZ*") Then
                n = CInt(Fix(Stack(Z_STACK_REG)))
                SetMem(n, GetMem(n) * Stack(X_STACK_REG))
            ElseIf (tok = "STOSTINDZ/") Then
                If (Stack(X_STACK_REG) <> 0.0) Then
                    n = CInt(Fix(Stack(Z_STACK_REG)))
                    SetMem(n, GetMem(n) / Stack(X_STACK_REG))
                Else
                    sErrMessage = "Error in STOSTINDZ/ command"
                End If

            ElseIf (tok = "STOSTINDT+") Then
                n = CInt(Fix(Stack(T_STACK_REG)))
                SetMem(n, GetMem(n) + Stack(X_STACK_REG))
            ElseIf (tok = "STOSTINDT-") Then
                n = CInt(Fix(Stack(T_STACK_REG)))
                SetMem(n, GetMem(n) - Stack(X_STACK_REG))
            ElseIf (tok = "STOSTINDT*") Then
                n = CInt(Fix(Stack(T_STACK_REG)))
                SetMem(n, GetMem(n) * Stack(X_STACK_REG))
            ElseIf (tok = "STOSTINDT/") Then
                If (Stack(X_STACK_REG) <> 0.0) Then
                    n = CInt(Fix(Stack(T_STACK_REG)))
                    SetMem(n, GetMem(n) / Stack(X_STACK_REG))
                Else
                    sErrMessage = "Error in STOSTINDT/ command"
                End If
            Else
                sErrMessage = "Error in the STOSTIND command"
            End If
        ElseIf (tok.StartsWith("STOST")) Then
            ' handle implicit subscript storage
            If (tok = "STOSTY") Then
                Stack(Y_STACK_REG) = Stack(X_STACK_REG)
            ElseIf (tok = "STOSTX") Then
                Stack(X_STACK_REG) = Stack(X_STACK_REG)
            ElseIf (tok = "STOSTZ") Then
                Stack(Z_STACK_REG) = Stack(X_STACK_REG)
            ElseIf (tok = "STOSTT") Then
                Stack(T_STACK_REG) = Stack(X_STACK_REG)
                ' handle implicit subscript incremental storage
            ElseIf (tok = "STOSTX+") Then
                ' These forms apply X to itself: STOSTX+ doubles X, STOSTX- gives 0, STOSTX*
                ' squares it, and STOSTX/ gives 1 for a nonzero X.
                Stack(X_STACK_REG) += Stack(X_STACK_REG)
            ElseIf (tok = "STOSTX-") Then
                Stack(X_STACK_REG) = 0.0
            ElseIf (tok = "STOSTX*") Then
                Stack(X_STACK_REG) *= Stack(X_STACK_REG)
            ElseIf (tok = "STOSTX/") Then
                If Not (Stack(X_STACK_REG) = 0.0) Then
                    Stack(X_STACK_REG) = 1.0
                Else
                    sErrMessage = "Error in STOSTX/ command"
                End If


            ElseIf (tok = "STOSTY+") Then
                Stack(Y_STACK_REG) += Stack(X_STACK_REG)
            ElseIf (tok = "STOSTY-") Then
                Stack(Y_STACK_REG) -= Stack(X_STACK_REG)
            ElseIf (tok = "STOSTY*") Then
                Stack(Y_STACK_REG) *= Stack(X_STACK_REG)
            ElseIf (tok = "STOSTY/") Then
                If (Stack(X_STACK_REG) <> 0.0) Then
                    Stack(Y_STACK_REG) /= Stack(X_STACK_REG)
                Else
                    sErrMessage = "Error in STOSTY/ command"
                End If


            ElseIf (tok = "STOSTZ+") Then
                Stack(Z_STACK_REG) += Stack(X_STACK_REG)
            ElseIf (tok = "STOSTZ-") Then
                Stack(Z_STACK_REG) -= Stack(X_STACK_REG)
            ElseIf (tok = "STOSTZ*") Then
                Stack(Z_STACK_REG) *= Stack(X_STACK_REG)
            ElseIf (tok = "STOSTZ/") Then
                If (Stack(X_STACK_REG) <> 0.0) Then
                    Stack(Z_STACK_REG) /= Stack(X_STACK_REG)
                Else
                    sErrMessage = "Error in STOSTZ/ command"
                End If


            ElseIf (tok = "STOSTT+") Then
                Stack(T_STACK_REG) += Stack(X_STACK_REG)
            ElseIf (tok = "STOSTT-") Then
                Stack(T_STACK_REG) -= Stack(X_STACK_REG)
            ElseIf (tok = "STOSTT*") Then
                Stack(T_STACK_REG) *= Stack(X_STACK_REG)
            ElseIf (tok = "STOSTT/") Then
                If (Stack(X_STACK_REG) <> 0.0) Then
                    Stack(T_STACK_REG) /= Stack(X_STACK_REG)
                Else
                    sErrMessage = "Error in STOSTT/ command"
                End If
            Else
                sErrMessage = "Error in the STOST command"
            End If
        ElseIf (tok.StartsWith("RCLSTIND")) Then
            ' implicit stack subscripting get memory
            If (tok = "RCLSTINDX") Then
                ' Pushes the register whose index is in the named stack register: X 5 with Mem(5)
                ' = 2.5 pushes 2.5, lifting the 5 into Y.
                Enter(GetMem(CInt(Fix(Stack(X_STACK_REG)))))
            ElseIf (tok = "RCLSTINDY") Then
                Enter(GetMem(CInt(Fix(Stack(Y_STACK_REG)))))
            ElseIf (tok = "RCLSTINDZ") Then
                Enter(GetMem(CInt(Fix(Stack(Z_STACK_REG)))))
            ElseIf (tok = "RCLSTINDT") Then
                Enter(GetMem(CInt(Fix(Stack(T_STACK_REG)))))
            Else
                sErrMessage = "Error in the RCLSTIND command"
            End If


        ElseIf (tok.StartsWith("RCLST")) Then

            ' Pushes a copy of the named register with a lift, so RCLSTX duplicates X.
            If (tok = "RCLSTX") Then
                Enter(Stack(X_STACK_REG))
            ElseIf (tok = "RCLSTY") Then
                Enter(Stack(Y_STACK_REG))
            ElseIf (tok = "RCLSTZ") Then
                Enter(Stack(Z_STACK_REG))
            ElseIf (tok = "RCLSTT") Then
                Enter(Stack(T_STACK_REG))
            Else
                sErrMessage = "Error in the RCLST command"
            End If

        ElseIf (tok.StartsWith("STO")) Then
            ' Register commands arrive with the index glued on by Calc. The four arithmetic forms
            ' are tested before plain STO so that "STO+3" is not read as a store into register
            ' "+3".
            If (tok.StartsWith("STO+")) Then
                StoPlus(tok.Substring(4))
            ElseIf (tok.StartsWith("STO-")) Then
                StoMinus(tok.Substring(4))
            ElseIf (tok.StartsWith("STO*")) Then
                StoMult(tok.Substring(4))
            ElseIf (tok.StartsWith("STO/")) Then
                StoDiv(tok.Substring(4))
            Else
                Sto(tok.Substring(3))
            End If
        ElseIf (tok.StartsWith("RCLIND")) Then
            If (tok.StartsWith("RCLIND+")) Then
                RclIndPlus(tok.Substring(7))
            ElseIf (tok.StartsWith("RCLIND-")) Then
                RclIndMinus(tok.Substring(7))
            ElseIf (tok.StartsWith("RCLIND*")) Then
                RclIndMult(tok.Substring(7))
            ElseIf (tok.StartsWith("RCLIND/")) Then
                RclIndDiv(tok.Substring(7))
            Else
                RclInd(tok.Substring(6))
            End If
        ElseIf (tok.StartsWith("RCL")) Then
            If (tok.StartsWith("RCL+")) Then
                RclPlus(tok.Substring(4))
            ElseIf (tok.StartsWith("RCL-")) Then
                RclMinus(tok.Substring(4))
            ElseIf (tok.StartsWith("RCL*")) Then
                RclMult(tok.Substring(4))
            ElseIf (tok.StartsWith("RCL/")) Then
                RclDiv(tok.Substring(4))
            Else
                Rcl(tok.Substring(3))
            End If
        ElseIf (tok = "-STK-" Or tok = "VIEWSTK" Or tok = "SHOWSTK") Then
            ShowStack()
        ElseIf (tok = "LASTX") Then
            ' Pushes from the snapshot taken by the last BackupStack.
            Enter(LastStack(X_STACK_REG))
        ElseIf (tok = "LASTY") Then
            Enter(LastStack(Y_STACK_REG))
        ElseIf (tok = "LASTZ") Then
            Enter(LastStack(Z_STACK_REG))
        ElseIf (tok = "LASTT") Then
            Enter(LastStack(T_STACK_REG))
        ElseIf (tok = "ENTER") Then
            Enter()
        ElseIf (tok = "PI") Then
            Enter(Math.PI)
        ElseIf (tok.StartsWith("SCALE")) Then
            If (tok = "SCALE") Then
                Enter(SCALE)
            ElseIf (tok = "SCALE41") Then
                Enter(SCALE41)
            Else
                sErrMessage = "Error in SCALE command"
            End If
        ElseIf (tok = "MOD") Then
            fxMod()
        ElseIf (tok = "Y^X") Then
            Exponentiate()

        ElseIf (tok.StartsWith("X<>") AndAlso Not (tok.EndsWith("?"))) Then
            If (tok = "X<>Y") Then
                SwapStackRegs(1, 2)
            ElseIf (tok = "X<>Z") Then
                SwapStackRegs(1, 3)
            ElseIf (tok = "X<>T") Then
                SwapStackRegs(1, 4)
            Else
                SwapWithMem(tok, 1)
            End If
        ElseIf (tok.StartsWith("Y<>") AndAlso Not (tok.EndsWith("?"))) Then
            If (tok = "Y<>Z") Then
                SwapStackRegs(2, 3)
            ElseIf (tok = "Y<>T") Then
                SwapStackRegs(2, 4)
            Else
                SwapWithMem(tok, 2)
            End If
        ElseIf (tok.StartsWith("Z<>")) Then
            If (tok = "Z<>T") Then
                SwapStackRegs(3, 4)
            Else
                SwapWithMem(tok, 3)
            End If
        ElseIf (tok.StartsWith("T<>")) Then
            SwapWithMem(tok, 4)

        ElseIf (tok = "CLRDSP") Then
            ' Clearing the format returns Output to plain CStr.
            DisplayFormat = ""
        ElseIf (tok.StartsWith("DSP")) Then
            ' "DSP?" prints the current format; any other suffix, such as "DSPF4" from "DSP F4",
            ' is passed to SetFormat.
            If (tok = "DSP?") Then
                Console.WriteLine("Current display format Is {0}", GetFormat())
            Else
                SetFormat(tok.Substring(3))
            End If

        ElseIf (tok.StartsWith("FIX")) Then
            ' FIX n and SCI n are shorthands for the F and E formats, so "FIX 4" becomes "F4"; a
            ' bare FIX or SCI leaves the format as it was.
            If (tok.Substring(3).Length > 0) Then
                SetFormat("F" + tok.Substring(3).Trim)
            End If
        ElseIf (tok.StartsWith("SCI")) Then
            If (tok.Substring(3).Length > 0) Then
                SetFormat("E" + tok.Substring(3).Trim)
            End If
        ElseIf (tok = "RDN") Then
            RollDown()
        ElseIf (tok = "RUP") Then
            RollUp()
        ElseIf (tok = "CLST" Or tok = "CLSTK" Or tok = "CLRSTK") Then
            ClrStk()
        ElseIf (tok.StartsWith("CLREG")) Then
            ' CLREGX to CLREGT take a packed range from the named register, as MFILL does.
            If (tok = "CLREG") Then
                ClearMem()
            ElseIf (tok = "CLREGX") Then
                ClearMem(CDec(Stack(X_STACK_REG)))
            ElseIf (tok = "CLREGY") Then
                ClearMem(CDec(Stack(Y_STACK_REG)))
            ElseIf (tok = "CLREGZ") Then
                ClearMem(CDec(Stack(Z_STACK_REG)))
            ElseIf (tok = "CLREGT") Then
                ClearMem(CDec(Stack(T_STACK_REG)))
            Else
                sErrMessage = "Invalid CLREG command"
            End If

        ElseIf (tok = "ABS") Then
            fxAbs()
        ElseIf (tok.StartsWith("LN") AndAlso tok <> "LNGAMMA") Then
            If (tok = "LN") Then
                fxLn()
            ElseIf (tok = "LNFACT") Then
                fxLnFact()
            Else
                sErrMessage = "Invalid type Of LN Function"
            End If
        ElseIf (tok = "LOG") Then
            fxLog()
        ElseIf (tok = "EXP") Then
            fxExp()
        ElseIf (tok = "10^") Then
            fx10()
        ElseIf (tok = "1/X") Then
            fxReciprocal()
        ElseIf (tok = "X^2") Then
            fxX2()
        ElseIf (tok = "SQRT") Then
            fxSqrt()
        ElseIf (tok = "SIN") Then
            fxSin()
        ElseIf (tok = "COS") Then
            fxCos()
        ElseIf (tok = "TAN") Then
            fxTan()
        ElseIf (tok = "SIND") Then
            fxSind()
        ElseIf (tok = "COSD") Then
            fxCosd()
        ElseIf (tok = "TAND") Then
            fxTand()
        ElseIf (tok = "SINH") Then
            fxSinh()
        ElseIf (tok = "COSH") Then
            fxCosh()
        ElseIf (tok = "TANH") Then
            fxTanh()
        ElseIf (tok = "ASIN") Then
            fxArcSin()
        ElseIf (tok = "ACOS") Then
            fxArcCos()
        ElseIf (tok = "ATAN") Then
            fxArcTan()
        ElseIf (tok = "ASIND") Then
            fxArcSind()
        ElseIf (tok = "ACOSD") Then
            fxArcCosd()
        ElseIf (tok = "ATAND") Then
            fxArcTand()

        ElseIf (tok = "ASINH") Then
            fxASinh()
        ElseIf (tok = "ACOSH") Then
            fxACosh()
        ElseIf (tok = "ATANH") Then
            fxATanh()

        ElseIf (tok = "INT") Then
            fxInt()
        ElseIf (tok = "FRAC" Or tok = "FRC") Then
            fxFrac()
        ElseIf (tok = "FACT") Then
            fxFact()
        ElseIf (tok = "IFACT") Then
            fxIncFact()
        ElseIf (tok = "RAND") Then
            ' Rnd returns a value in [0, 1).
            Enter(Rnd())


        ElseIf (tok = "RANDNORM") Then
            fxRandNorm()
        ElseIf (tok = "PERM") Then
            fxPermutation()
        ElseIf (tok = "COMB") Then
            fxCombination()
        ElseIf (tok = "MEANSDEV") Then
            fxMeanSdev()
        ElseIf (tok = "CLEARSIGMA") Then
            fxClearSigma()
        ElseIf (tok = "SIGMA+" Or tok = "S+") Then
            fxSigmaAdd()
        ElseIf (tok = "SIGMA-" Or tok = "S-") Then
            fxSigmaMinus()
        ElseIf (tok = "SIGMA++" Or tok = "S++") Then
            ' S++ takes pairs from memory with no transform.
            fxSigmaAddFromMem("")
        ElseIf (tok = "MEAN") Then
            fxGetMean()
        ElseIf (tok = "SDEV") Then
            fxGetSdev()
        ElseIf (tok = "COV") Then
            fxGetCovar()
        ElseIf (tok = "LRXY") Then
            fxLinearRegression()
        ElseIf (tok = "YHAT") Then
            ' YHAT and XHAT leave 2e99 in X when no regression is stored.
            BackupStack()
            Stack(X_STACK_REG) = Yhat(Stack(X_STACK_REG))
        ElseIf (tok = "XHAT") Then
            BackupStack()
            Stack(X_STACK_REG) = Xhat(Stack(X_STACK_REG))

        ElseIf (tok.StartsWith("SUM")) Then
            If (tok = "SUMN") Then
                Enter(StatCount)
            ElseIf (tok = "SUMX") Then
                Enter(SumX)
            ElseIf (tok = "SUMX2") Then
                Enter(SumX2)
            ElseIf (tok = "SUMY") Then
                Enter(SumY)
            ElseIf (tok = "SUMY2") Then
                Enter(SumY2)
            ElseIf (tok = "SUMXY") Then
                Enter(SumXY)
            ElseIf (tok = "SUMPWR") Then
                BackupStack()
                ' Base from X, first power from Y and last from Z; Pop3 then copies T into Y and Z
                ' before X takes the sum.
                Y = SumPower(Stack(X_STACK_REG), Math.Abs(Fix(Stack(Z_STACK_REG))), Math.Abs(Fix(Stack(Y_STACK_REG))))
                Pop3()
                Stack(X_STACK_REG) = Y

            ElseIf (tok = "SUMNEGPWR") Then
                BackupStack()
                Y = SumNegPower(Stack(X_STACK_REG), Math.Abs(Fix(Stack(Z_STACK_REG))), Math.Abs(Fix(Stack(Y_STACK_REG))))
                Pop3()
                Stack(X_STACK_REG) = Y

            ElseIf (tok = "SUMPWRTOL") Then
                BackupStack()
                ' In the tolerance forms, Z holds the tolerance rather than a last power.
                Y = SumPowerToler(Stack(X_STACK_REG), Stack(Z_STACK_REG), Math.Abs(Fix(Stack(Y_STACK_REG))))
                Pop3()
                Stack(X_STACK_REG) = Y

            ElseIf (tok = "SUMNEGPWRTOL") Then
                BackupStack()
                Y = SumNegPowerToler(Stack(X_STACK_REG), Stack(Z_STACK_REG), Math.Abs(Fix(Stack(Y_STACK_REG))))
                Pop3()
                Stack(X_STACK_REG) = Y
            Else
                sErrMessage = "Invalid SUM command"

            End If
        ElseIf (tok.StartsWith("ZETA")) Then
            If (tok = "ZETA") Then
                BackupStack()
                ' ZETA takes s from X and Toler from Y; ZETA2 adds q from Z.
                Y = Zeta(Stack(X_STACK_REG), Stack(Y_STACK_REG))
                Pop2()
                Stack(X_STACK_REG) = Y
            ElseIf (tok = "ZETA2") Then
                BackupStack()
                Y = Zeta(Stack(X_STACK_REG), Stack(Y_STACK_REG), Stack(Z_STACK_REG))
                Pop3()
                Stack(X_STACK_REG) = Y
            End If

        ElseIf (tok.IndexOf("_CDF") >= 0 AndAlso Not tok.StartsWith("INV")) Then
            If (tok = "Q_CDF") Then
                BackupStack()
                Stack(X_STACK_REG) = Qcdf(Stack(X_STACK_REG))

            ElseIf (tok = "T_CDF") Then
                '      pop T(X, N)
                BackupStack()
                Stack(X_STACK_REG) = T(Stack(X_STACK_REG), CInt(Fix(Stack(Y_STACK_REG))))
            ElseIf (tok = "CHI_CDF") Then
                '      POP chi(X, N)
                BackupStack()
                Stack(X_STACK_REG) = Chi(Stack(X_STACK_REG), CInt(Fix(Stack(Y_STACK_REG))))
            ElseIf (tok = "F_CDF") Then
                BackupStack()
                Stack(X_STACK_REG) = Fcdf(Stack(X_STACK_REG), CInt(Fix(Stack(Z_STACK_REG))),
                                          CInt(Fix(Stack(Y_STACK_REG))))
            Else
                sErrMessage = "Undefined _CDF Function"
            End If
        ElseIf (tok.IndexOf("_ICDF") >= 0 OrElse tok.StartsWith("INV")) Then
            ' INVQ and INVQ_CDF name Q_ICDF, and so on for T, CHI and F.
            If (tok = "Q_ICDF" Or tok = "INVQ" Or tok = "INVQ_CDF") Then
                BackupStack()
                ' The inverse functions read the probability from X and the degrees of freedom as
                ' the CDFs do.
                Stack(X_STACK_REG) = QInv(Stack(X_STACK_REG))
            ElseIf (tok = "T_ICDF" Or tok = "INVT" Or tok = "INVT_CDF") Then
                BackupStack()
                Stack(X_STACK_REG) = TInv(Stack(X_STACK_REG), CInt(Fix(Stack(Y_STACK_REG))))
            ElseIf (tok = "CHI_ICDF" Or tok = "INVCHI" Or tok = "INVCHI_CDF") Then
                BackupStack()
                Stack(X_STACK_REG) = ChiInv(Stack(X_STACK_REG), CInt(Fix(Stack(Y_STACK_REG))))
            ElseIf (tok = "F_ICDF" Or tok = "INVF" Or tok = "INVF_CDF") Then
                BackupStack()
                Stack(X_STACK_REG) = FInv(Stack(X_STACK_REG), CInt(Fix(Stack(Z_STACK_REG))),
                                          CInt(Fix(Stack(Y_STACK_REG))))
            Else
                sErrMessage = "Undefined _ICDF Function"
            End If
        ElseIf (tok.IndexOf("_PDF") >= 0) Then
            If (tok = "Q_PDF") Then
                BackupStack()
                ' Q_PDF takes the mean from Y and the standard deviation from Z.
                Stack(X_STACK_REG) = Qpdf(Stack(X_STACK_REG), Stack(Y_STACK_REG), Stack(Z_STACK_REG))
            ElseIf (tok = "T_PDF") Then
                BackupStack()
                Stack(X_STACK_REG) = Tpdf(Stack(X_STACK_REG), CInt(Fix(Stack(Y_STACK_REG))))
            ElseIf (tok = "CHI_PDF") Then
                BackupStack()
                Stack(X_STACK_REG) = Chipdf(Stack(X_STACK_REG), CInt(Fix(Stack(Y_STACK_REG))))
            ElseIf (tok = "F_PDF") Then
                BackupStack()
                Stack(X_STACK_REG) = Fpdf(Stack(X_STACK_REG), CInt(Fix(Stack(Z_STACK_REG))),
                                          CInt(Fix(Stack(Y_STACK_REG))))
            Else
                sErrMessage = "Undefined PDF Or inverse PDF Function"
            End If
        ElseIf (tok = "Q_STD") Then
            BackupStack()
            Stack(X_STACK_REG) = QStd(Stack(X_STACK_REG))


        ElseIf (tok.EndsWith("GAMMA")) Then
            ' A token ending in GAMMA that matches none of these four names does nothing.
            If (tok = "GAMMA") Then
                fxGamma()
            ElseIf (tok = "LNGAMMA") Then
                fxLnGamma()
            ElseIf (tok = "IGAMMA") Then
                fxIncGamma()
            ElseIf (tok = "IIGAMMA") Then
                fxInvIncGamma()
            End If
        ElseIf (tok = "BETA") Then
            fxBeta()
        ElseIf (tok = "MEMCOPY") Then
            MemCopy()
        ElseIf (tok = "MEMSWAP") Then
            MemSwap()


        ElseIf (tok = "BESSELJ0") Then
            fxBesselJ0()
        ElseIf (tok = "BESSELJ1") Then
            fxBesselJ1()
        ElseIf (tok = "BESSELJN") Then
            fxBesselJn()
        ElseIf (tok = "BESSELY0") Then
            fxBessely0()
        ElseIf (tok = "BESSELY1") Then
            fxBesselY1()
        ElseIf (tok = "BESSELYN") Then
            fxBesselYn()

        ElseIf (tok = "CHEBYSHEV") Then
            fxChebyshev()
        ElseIf (tok = "HERMITE") Then
            fxHermite()
        ElseIf (tok = "LEGENDRE") Then
            fxLegendre()
        ElseIf (tok = "LAGUERRE") Then
            fxLaguerre()

        ElseIf (tok = "NEXTPRIME") Then
            fxNextPrime()
        ElseIf (tok = "PREVPRIME" Or tok = "LASTPRIME") Then
            fxPrevPrime()
        ElseIf (tok = "FIB") Then
            fxFibonacci()
        ElseIf (tok = "R->P") Then
            fxRectToPolar()
        ElseIf (tok = "P->R") Then
            fxPolarToRect()

        ElseIf (tok = "D->R") Then
            ' Degree and radian conversions scale X in place, so 180 becomes pi.
            BackupStack()
            Stack(X_STACK_REG) *= Math.PI / 180.0
        ElseIf (tok = "R->D") Then
            BackupStack()
            Stack(X_STACK_REG) *= 180.0 / Math.PI
        ElseIf (tok = "->HMS") Then
            fxToHMS()
        ElseIf (tok = "HMS->") Then
            fxHMS()
        ElseIf (tok = "HMS+") Then
            fxHMSAdd()
        ElseIf (tok = "HMS-") Then
            fxHMSSub()

        ElseIf (tok = "ERF") Then
            fxErf()
        ElseIf (tok = "IERF") Then
            fxInvErf()
        ElseIf (tok = "ERFC") Then
            fxErfc()
        ElseIf (tok = "IERFC") Then
            fxInvErfc()

        ElseIf (tok = "EXPOINTEG") Then
            fxExpoIntegral()
        ElseIf (tok = "SI") Then
            fxSineIntegral()
        ElseIf (tok.StartsWith("CI")) Then
            If (tok = "CI") Then
                fxCosineIntegral()
            ElseIf (tok = "CISLOPE") Then
                SlopeCI(Stack(X_STACK_REG))
            ElseIf (tok = "CIINTERCEPT") Then
                InterceptCI(Stack(X_STACK_REG))
            ElseIf (tok = "CIYHAT") Then
                YhatCI(Stack(X_STACK_REG), Stack(Y_STACK_REG))
            ElseIf (tok = "CIYHATFIT") Then
                YhatCIFitted(Stack(X_STACK_REG), Stack(Y_STACK_REG))
            ElseIf (tok = "CIR2" Or tok = "CIRSQR") Then
                CIRsqr(Stack(X_STACK_REG))
            ElseIf (tok = "CIR") Then
                CIR(Stack(X_STACK_REG))
            ElseIf (tok = "CIMEANX") Then
                CIMeanX(Stack(X_STACK_REG))
            ElseIf (tok = "CIMEANY") Then
                CIMeanY(Stack(X_STACK_REG))
            ElseIf (tok = "CISDEVX") Then
                CISdevX(Stack(X_STACK_REG))
            ElseIf (tok = "CISDEVY") Then
                CISdevY(Stack(X_STACK_REG))
            Else
                sErrMessage = "Invalid CI command"
            End If
        ElseIf (tok = "COPYRIGHT") Then
            Console.WriteLine(COPYRIGHT)
        ElseIf (tok = "VERSION") Then
            Console.WriteLine("Version {0}", VERSION)
        ElseIf (tok.StartsWith("GET")) Then
            If (tok = "GETMAXMEM") Then
                ' Pushes the register count, 10000, which is one more than the highest index.
                Enter(MAX_MEM + 1)
            ElseIf (tok = "GETNOW") Then
                ' GETNOW leaves the packed date in Y and the packed time in X.
                Enter(GetDate())
                Enter(GetTime())
            ElseIf (tok = "GETDATE") Then
                Enter(GetDate())
            ElseIf (tok = "GETTIME") Then
                Enter(GetTime())

            ElseIf (tok = "GETYEAR") Then
                Dim dt As Date = Now()
                Enter(Year(dt))
            ElseIf (tok = "GETMONTH") Then
                Dim dt As Date = Now()
                Enter(Month(dt))
            ElseIf (tok = "GETDAY") Then
                Dim dt As Date = Now()
                Enter(Day(dt))
            ElseIf (tok = "GETHR") Then
                Dim dt As Date = Now()
                Enter(Hour(dt))
            ElseIf (tok = "GETMIN") Then
                Dim dt As Date = Now()
                Enter(Minute(dt))
            ElseIf (tok = "GETSEC") Then
                Dim dt As Date = Now()
                Enter(Second(dt))
            Else
                sErrMessage = "Invalid GET command"
            End If
        ElseIf (tok = "EULER") Then
            Enter(0.5772156649015329)
        ElseIf (tok.StartsWith("MFILL")) Then
            If (tok = "MFILL") Then
                ' MFILL takes the value from X and the packed range from Y; the other fill
                ' commands take two parameters from X and Y and the range from Z.
                fxMFill(Stack(X_STACK_REG), CDec(Stack(Y_STACK_REG)))
            ElseIf (tok = "MFILLRND") Then
                fxMFillRand(Stack(X_STACK_REG), Stack(Y_STACK_REG), CDec(Stack(Z_STACK_REG)))
            ElseIf (tok = "MFILLINTRND") Then
                ' CInt rounds X for Low, while Fix truncates Y for High.
                fxMFillRandInt(CInt(Stack(X_STACK_REG)), CInt(Fix(Stack(Y_STACK_REG))),
                               CDec(Stack(Z_STACK_REG)))
            ElseIf (tok = "MFILLNORMRND") Then
                fxMFillNormRand(Stack(X_STACK_REG), Stack(Y_STACK_REG), CDec(Stack(Z_STACK_REG)))

            ElseIf (tok = "MFILLSEQ") Then
                fxMFillSeq(Stack(X_STACK_REG), Stack(Y_STACK_REG), CDec(Stack(Z_STACK_REG)))
            Else
                sErrMessage = "Invalid MFILL command"
            End If
        ElseIf (tok = "COPYSTACK") Then
            ' Takes a snapshot without changing the stack, so later LASTX to LASTT recall this
            ' state.
            BackupStack()
        End If
    End Sub

    ''' <summary>
    ''' Runs a whole expression and returns the final X. The text is upper-cased, register commands
    ''' are joined to their operands so "STO 12" becomes the single token "STO12", and the result is
    ''' split on single spaces. Repeated spaces give empty tokens, which ParseToken skips. After
    ''' each token, a pending message is printed and 0 returned, leaving the stack as the earlier
    ''' tokens left it.
    ''' </summary>
    Public Function Calc(ByVal S As String) As Double
        S = S.ToUpper
        ' "STO " cannot match inside "STOIND " or "STO+ ", and "RCL " cannot match inside "RCLIND
        ' ", so these joins do not disturb one another.
        S = S.Replace("STO ", "STO")
        S = S.Replace("STO+ ", "STO+")
        S = S.Replace("STO- ", "STO-")
        S = S.Replace("STO* ", "STO*")
        S = S.Replace("STO/ ", "STO/")

        S = S.Replace("STOIND ", "STOIND")
        S = S.Replace("STOIND+ ", "STOIND+")
        S = S.Replace("STOIND- ", "STOIND-")
        S = S.Replace("STOIND* ", "STOIND*")
        S = S.Replace("STOIND/ ", "STOIND/")

        S = S.Replace("RCL ", "RCL")
        S = S.Replace("RCL+ ", "RCL+")
        S = S.Replace("RCL- ", "RCL-")
        S = S.Replace("RCL* ", "RCL*")
        S = S.Replace("RCL/ ", "RCL/")

        S = S.Replace("RCLIND ", "RCLIND")
        S = S.Replace("RCLIND+ ", "RCLIND+")
        S = S.Replace("RCLIND- ", "RCLIND-")
        S = S.Replace("RCLIND* ", "RCLIND*")
        S = S.Replace("RCLIND/ ", "RCLIND/")

        ' The extra space is removed again by the DSP join below, which keeps a following token
        ' separate instead of glued on: "CLRDSP 5" still splits into CLRDSP and 5.
        S = S.Replace("CLRDSP", "CLRDSP ")
        S = S.Replace("DSP ", "DSP")
        S = S.Replace("FIX ", "FIX")
        S = S.Replace("SCI ", "SCI")

        Dim tokens() As String = S.Split(" "c)
        ' Clears messages left from an earlier call, including when Calc is entered again from
        ' fxSigmaAddFromMem.
        ClearErrMessage()
        For Each tok In tokens
            ParseToken(tok)
            Dim sErr = GetErrMessage()
            If (sErr <> "") Then
                Console.WriteLine("Runtime Error occured")
                Console.WriteLine(sErr)
                Return 0
            End If
        Next
        Return Stack(X_STACK_REG)
    End Function

End Class
