' Helpers for a programmable RPN calculator: they bulk-load comma-separated data into statistics
' sums, numbered memories and named array variables; print stack registers with formats; run range
' and group-flag tests; and handle dates kept in string variables. The date helpers pass values
' through the shared Alpha string, saving Alpha first and restoring it afterwards, so the user's
' Alpha content survives. Dates move between a string form wrapped in '#' and a pair of decimal
' numbers laid out as year.MMDD and hour.MMSS. Errors are mostly reported by setting sErrMessage
' rather than by throwing.
Imports System.Text.RegularExpressions

Partial Public Class ProgRPNCalc
    Inherits RPNCalc

    ''' <summary>
    ''' Reads values as alternating x,y pairs and adds each complete pair to the running regression
    ''' sums. For example, "1,2,3,4" adds 2 to StatCount, 4 to SumX, 6 to SumY and 1*2+3*4=14 to
    ''' SumXY. A trailing unpaired x is parsed but never added.
    ''' </summary>
    Private Sub fxAddStatData(s As String)
        Try
            Dim a() As String = s.Split(",")
            Dim cnt As Boolean = True
            Dim x, y As Double
            For Each sVar As String In a
                ' cnt is True on an x token and False on a y token, so the sums only change once a
                ' pair is complete.
                If cnt = True Then
                    x = ParseDbl(sVar)
                Else
                    y = ParseDbl(sVar)
                    StatCount += 1
                    SumX += x : SumX2 += x * x
                    SumY += y : SumY2 += y * y
                    ' bHaveRegressionResults is cleared after every pair, so earlier regression
                    ' results no longer count as current.
                    SumXY += x * y : bHaveRegressionResults = False
                End If

                cnt = Not cnt
            Next
        Catch
            sErrMessage = "Error In fxAddStatData"
        End Try
    End Sub

    ''' <summary>
    ''' The first token is the starting memory index, and every later token is stored at consecutive
    ''' indices. For example, "5,1.5,2.5" stores 1.5 in memory 5 and 2.5 in memory 6.
    ''' </summary>
    Private Sub fxAddMemData(s As String)
        Try
            Dim a() As String = s.Split(",")
            Dim idx As Double = ParseInt(a(0))
            Dim cnt As Boolean = True
            For Each sVar As String In a
                ' The first pass only skips the index token, because cnt becomes False after it
                ' and stays False.
                If cnt = True Then
                Else
                    ' Storing stops once the index passes MAX_MEM, and the remaining values are
                    ' dropped.
                    If idx <= MAX_MEM Then
                        SetMem(idx, ParseDbl(sVar))
                        idx += 1
                    Else
                        Exit For
                    End If
                End If

                cnt = False
            Next
        Catch
            sErrMessage = "Error In fxAddMemData"
        End Try
    End Sub

    ''' <summary>
    ''' Loads values into an array variable. With a numeric first token, the name comes from Alpha
    ''' and that token is the start index; otherwise the first token is the name and the second is
    ''' the start index. For example, "A,3,7,8" stores 7 in A(3) and 8 in A(4).
    ''' </summary>
    Private Sub fxAddVarData(s As String)
        Try
            Dim a() As String = s.Split(",")
            Dim sVarName As String = a(0)
            Dim idx As Double
            Dim offsVal As Double
            Dim ElemsToSkip As Double
            Dim cnt As Double
            If IsNumeric(sVarName) = True Then
                sVarName = Alpha
                idx = objVarArrs.FindVar(sVarName)
                ' offsVal counts the leading header tokens (index only, or name plus index) that
                ' the store loop must skip.
                offsVal = 1
                ElemsToSkip = ParseInt(a(0))
            Else
                idx = objVarArrs.FindVar(sVarName)
                offsVal = 2
                ElemsToSkip = ParseInt(a(1))
            End If
            ' The start index must lie in 0..9999; outside that range nothing is stored or
            ' created.
            If ElemsToSkip < 0 OrElse ElemsToSkip > 9999 Then
                sErrMessage = "Index out Of range In ElemsToSkip"
                Exit Sub
            End If
            ' When FindVar returns 0, a new variable is added and sized by the number of data
            ' tokens. In the "A,3,7,8" example that is 4 tokens minus 2 header tokens, so 2.
            If idx = 0 Then
                cnt = a.GetUpperBound(0) - a.GetLowerBound(0) + 1
                objVarArrs.AddVar(sVarName, cnt - offsVal)
            End If
            For Each sVar As String In a
                If offsVal = 0 Then
                    objVarArrs.Store(sVarName, ElemsToSkip, ParseDbl(sVar))
                    ElemsToSkip += 1
                Else
                    offsVal -= 1
                End If
            Next
        Catch
            sErrMessage = "Error In fxAddMemData"
        End Try
    End Sub

    Private Sub JumpSteps(I As Integer)
        ' A negative I jumps back, a positive one forward.
        PrgmPtr += I
        bUpdatePrgmPtr = False
    End Sub


    ''' <summary>
    ''' Prints X with a format taken from the characters after the first four of Format, trimmed and
    ''' uppercased, or from Alpha when Format is four characters or shorter. The register name is
    ''' reduced to its first letter, uppercased, and is only used in the failure message.
    ''' </summary>
    Public Sub fxPrtStackReg(X As Double, Format As String, sRegName As String)
        Dim PrintX As String
        Dim Thresh As Double = Double.NegativeInfinity
        If sRegName.Trim() = "" Then
            If Math.Abs(X - Stack(X_STACK_REG)) < Thresh Then
                sRegName = "X"
                Console.WriteLine("Invalid register name In subroutine fxPrtStackReg. Selecting the X stack register.")
            ElseIf Math.Abs(X - Stack(Y_STACK_REG)) < Thresh Then
                sRegName = "Y"
                Console.WriteLine("Invalid register name In subroutine fxPrtStackReg. Selecting the Y stack register.")
            ElseIf Math.Abs(X - Stack(Z_STACK_REG)) < Thresh Then
                sRegName = "Z"
                Console.WriteLine("Invalid register name In subroutine fxPrtStackReg. Selecting the Z stack register.")
            ElseIf Math.Abs(X - Stack(T_STACK_REG)) < Thresh Then
                sRegName = "T"
                Console.WriteLine("Invalid register name In subroutine fxPrtStackReg. Selecting the T stack register.")
            Else
                sRegName = "X"
                Console.WriteLine("Invalid register name In subroutine fxPrtStackReg. Default selection Of the X stack register.")
            End If
        End If
        sRegName = sRegName.Substring(0, 1).ToUpper()

        If Format.Length > 4 Then
            PrintX = Format.Substring(4).Trim
        Else
            PrintX = Alpha
        End If
        ' If Output throws on the format, the raw value of X is printed instead, so a bad format
        ' never stops the program.
        Try
            PrintX = PrintX.ToUpper
            Console.WriteLine(Output(X, PrintX))
        Catch
            Console.WriteLine("Formatting failed In PRT" & sRegName & "command. Displaying unformattted value Of stack register" & sRegName & ".")
            Console.WriteLine(X)
        End Try
    End Sub

    ''' <summary>
    ''' With no formats, ShowStack does the printing. Otherwise the comma-separated formats apply
    ''' from X upward, and the last one given also covers every higher register. For example,
    ''' "F2,F4" prints X with F2 and Y, Z and T with F4. Five or more entries match no case, so
    ''' nothing is printed.
    ''' </summary>
    Public Sub fxPrtxStack(sFormats As String)
        sFormats = sFormats.ToUpper()

        If sFormats.Trim() = "" Then
            ShowStack()
            Return
        End If

        Dim sFmt As String
        Dim a() As String = sFormats.Split(",")

        Select Case a.GetUpperBound(0)
            Case 0
                sFmt = a(0)
                Console.WriteLine("T: " & Output(Stack(T_STACK_REG), sFmt))
                Console.WriteLine("Z: " & Output(Stack(Z_STACK_REG), sFmt))
                Console.WriteLine("Y: " & Output(Stack(Y_STACK_REG), sFmt))
                Console.WriteLine("X: " & Output(Stack(X_STACK_REG), sFmt))
            Case 1
                sFmt = a(1)
                Console.WriteLine("T: " & Output(Stack(T_STACK_REG), sFmt))
                Console.WriteLine("Z: " & Output(Stack(Z_STACK_REG), sFmt))
                Console.WriteLine("Y: " & Output(Stack(Y_STACK_REG), sFmt))
                sFmt = a(0)
                Console.WriteLine("X:" & Output(Stack(X_STACK_REG), sFmt))
            Case 2
                sFmt = a(2)
                Console.WriteLine("T: " & Output(Stack(T_STACK_REG), sFmt))
                sFmt = a(1)
                Console.WriteLine("Z: " & Output(Stack(Z_STACK_REG), sFmt))
                Console.WriteLine("Y: " & Output(Stack(Y_STACK_REG), sFmt))
                sFmt = a(0)
                Console.WriteLine("X: " & Output(Stack(X_STACK_REG), sFmt))
            Case 3
                sFmt = a(3)
                Console.WriteLine("T: " & Output(Stack(T_STACK_REG), sFmt))
                sFmt = a(2)
                Console.WriteLine("Z: " & Output(Stack(Z_STACK_REG), sFmt))
                sFmt = a(1)
                Console.WriteLine("Y: " & Output(Stack(Y_STACK_REG), sFmt))
                sFmt = a(0)
                Console.WriteLine("X: " & Output(Stack(X_STACK_REG), sFmt))
        End Select

    End Sub

    ''' <summary>
    ''' Y and Z are ordered into A &lt;= B first, so the two bounds may be given in either order.
    ''' Both ends count as inside: with Y=5, Z=2 and X=2 the result is True.
    ''' </summary>
    Private Function IsBetween() As Boolean
        Dim X, A, B As Double
        X = Stack(X_STACK_REG)
        If Stack(Y_STACK_REG) < Stack(Z_STACK_REG) Then
            A = Stack(Y_STACK_REG)
            B = Stack(Z_STACK_REG)
        Else
            A = Stack(Z_STACK_REG)
            B = Stack(Y_STACK_REG)
        End If
        Return (X >= A And X <= B)
    End Function

    ''' <summary>
    ''' Same ordering as IsBetween, but the ends are excluded, so X equal to either bound gives
    ''' False.
    ''' </summary>
    Private Function IsWithin() As Boolean
        Dim X, A, B As Double
        X = Stack(X_STACK_REG)
        If Stack(Y_STACK_REG) < Stack(Z_STACK_REG) Then
            A = Stack(Y_STACK_REG)
            B = Stack(Z_STACK_REG)
        Else
            A = Stack(Z_STACK_REG)
            B = Stack(Y_STACK_REG)
        End If
        Return (X > A And X < B)
    End Function

    ''' <summary>
    ''' Both bounds count as outside: with bounds 2 and 5, X=2 gives True.
    ''' </summary>
    Private Function IsOutside() As Boolean
        Dim X, A, B As Double
        X = Stack(X_STACK_REG)
        If Stack(Y_STACK_REG) < Stack(Z_STACK_REG) Then
            A = Stack(Y_STACK_REG)
            B = Stack(Z_STACK_REG)
        Else
            A = Stack(Z_STACK_REG)
            B = Stack(Y_STACK_REG)
        End If
        Return (X <= A OrElse X >= B)
    End Function

    ''' <summary>
    ''' Strictly outside: X equal to a bound gives False, which makes this the exact complement of
    ''' IsBetween.
    ''' </summary>
    Private Function IsWithout() As Boolean
        Dim X, A, B As Double
        X = Stack(X_STACK_REG)
        If Stack(Y_STACK_REG) < Stack(Z_STACK_REG) Then
            A = Stack(Y_STACK_REG)
            B = Stack(Z_STACK_REG)
        Else
            A = Stack(Z_STACK_REG)
            B = Stack(Y_STACK_REG)
        End If
        Return (X < A OrElse X > B)
    End Function

    ''' <summary>
    ''' Accepts only strings made of '0' and '1' characters, and an empty string passes. On failure
    ''' it sets sErrMessage and returns False.
    ''' </summary>
    Private Function CheckFlagVars(s As String) As Boolean
        Dim J As Integer
        Dim Len As Integer
        Len = s.Length
        For J = 0 To Len - 1
            If (s.Substring(J, 1) <> "0") AndAlso (s.Substring(J, 1) <> "1") Then
                sErrMessage = "Invalid group flag test pattern of " & s
                Return (False)
            End If
        Next
        Return (True)
    End Function


    Private Function fxGroupFlagTest(Idx As Integer, sFlagVals As String) As Boolean
        Dim Len As Integer
        Dim I As Integer
        Dim bFlagVal As Boolean

        Len = sFlagVals.Length
        If CheckFlagVars(sFlagVals) = False Then
            Return (False)
        End If

        For I = 0 To Len - 1
            ' A pattern that would run past MAX_FLAGS fails the test as a whole instead of being
            ' cut short.
            If Idx + I > MAX_FLAGS Then
                Return (False)
            End If

            bFlagVal = sFlagVals.Substring(I, 1) <> "0"
            If bFlagVal Then
                If Flags(Idx + I) = False Then Return (False)
            Else
                If Flags(Idx + I) = True Then Return (False)
            End If
        Next

        Return (True)
    End Function

    ''' <summary>
    ''' Runs the same match as fxGroupFlagTest and, only on a full match, sets every flag the
    ''' pattern covers. So "101" at 3, once matched, leaves flags 3, 4 and 5 all set. A mismatch
    ''' changes no flags.
    ''' </summary>
    Private Function fxGroupFlagTestSet(Idx As Integer, sFlagVals As String) As Boolean
        Dim Len As Integer
        Dim I As Integer
        Dim bFlagVal As Boolean

        Len = sFlagVals.Length
        If CheckFlagVars(sFlagVals) = False Then
            Return (False)
        End If

        For I = 0 To Len - 1
            Dim Iptr As Integer = Idx + I
            If Iptr > MAX_FLAGS Then
                Return (False)
            End If

            bFlagVal = sFlagVals.Substring(I, 1) <> "0"
            If bFlagVal Then
                If Flags(Iptr) = False Then Return (False)
            Else
                If Flags(Iptr) = True Then Return (False)
            End If
        Next

        ' Every flag is checked before any is written, so a failed match never leaves the group
        ' half-changed.
        I = 0
        Do While I <= Len - 1
            Flags(Idx + I) = True
            I += 1
        Loop
        Return (True)
    End Function

    ''' <summary>
    ''' Same match as fxGroupFlagTestSet, but on success every covered flag is cleared, including
    ''' those the pattern required to be set.
    ''' </summary>
    Private Function fxGroupFlagTestClear(Idx As Integer, sFlagVals As String) As Boolean
        Dim Len As Integer
        Dim I As Integer
        Dim bFlagVal As Boolean

        Len = sFlagVals.Length
        If CheckFlagVars(sFlagVals) = False Then
            Return (False)
        End If

        For I = 0 To Len - 1
            Dim Iptr As Integer = Idx + I
            If Iptr > MAX_FLAGS Then
                Return (False)
            End If

            bFlagVal = sFlagVals.Substring(I, 1) <> "0"
            If bFlagVal Then
                If Flags(Idx + I) = False Then Return (False)
            Else
                If Flags(Idx + I) = True Then Return (False)
            End If
        Next

        I = 0
        Do While I <= Len - 1
            Flags(Idx + I) = False
            I += 1
        Loop
        Return (True)
    End Function

    ''' <summary>
    ''' On a full match, every covered flag is inverted, so afterwards each flag holds the opposite
    ''' of its pattern character. With "10", flags Idx and Idx+1 end up clear and set.
    ''' </summary>
    Private Function fxGroupFlagTestFlip(Idx As Integer, sFlagVals As String) As Boolean
        Dim Len As Integer
        Dim I As Integer
        Dim bFlagVal As Boolean

        Len = sFlagVals.Length
        If CheckFlagVars(sFlagVals) = False Then
            Return (False)
        End If

        For I = 0 To Len - 1
            bFlagVal = sFlagVals.Substring(I, 1) <> "0"
            If bFlagVal Then
                If Flags(Idx + I) = False Then Return (False)
            Else
                If Flags(Idx + I) = True Then Return (False)
            End If
        Next

        I = 0
        Do While I <= Len - 1
            Flags(Idx + I) = Not Flags(Idx + I)
            I += 1
        Loop
        Return (True)
    End Function

    ''' <summary>
    ''' Parses with CDate. On any failure it returns the result of converting a January 1,
    ''' current-year, midnight string, so callers always get a Date back.
    ''' </summary>
    Private Function StrToDate(s As String) As Date
        Try
            Dim dt As Date
            dt = CDate(s)
            Return (dt)
        Catch
            Return (CDate("#1/1/" & Year(Now) & " 00:00:00 AM#"))
        End Try
    End Function

    ''' <summary>
    ''' Wraps the Date's default string in '#' characters; ViewDate later strips them off again.
    ''' </summary>
    Private Function DateToStr(dt As Date) As String
        Return ("#" & dt.ToString & "#")
    End Function

    ''' <summary>
    ''' Splits year.MMDD and hour.MMSS decimals digit pair by digit pair. Decimal keeps the
    ''' fractions exact: a time of 14.3005 gives h=14, then 30.05 gives min=30, then 5 gives s=5,
    ''' and the result is "2:30:5 PM". Fields are not zero-padded.
    ''' </summary>
    Private Function DecDateTimeToStr(xDate As Decimal, xTime As Decimal) As String
        Dim d As Integer
        Dim m As Integer
        Dim y As Integer
        Dim sAMorPM As String
        Dim s As Integer
        Dim h As Integer
        Dim min As Integer

        y = CInt(Fix(xDate))
        xDate = 100 * (xDate - y)
        m = CInt(Fix(xDate))
        xDate = 100 * (xDate - m)
        d = CInt(xDate)

        h = CInt(Fix(xTime))
        xTime = 100 * (xTime - h)
        min = CInt(Fix(xTime))
        xTime = 100 * (xTime - min)
        s = CInt(xTime)

        ' Hour 12 stays 12 and is marked PM, while hour 0 stays 0 and is marked AM.
        If h >= 12 Then
            sAMorPM = "PM"
            If h > 12 Then h = h - 12
        Else
            sAMorPM = "AM"
        End If

        Return ("#" & m & "/" & d & "/" & y & " " & h & ":" & min & ":" & s & " " & sAMorPM & "#")
    End Function

    ''' <summary>
    ''' Does the reverse of DecDateTimeToStr: 14:30:05 becomes 14 + 30/100 + 5/10000 = 14.3005, and
    ''' the date becomes year + month/100 + day/10000. The results are Doubles, so the fractions are
    ''' only approximate. An unparseable string makes CDate throw, and that exception reaches the
    ''' caller.
    ''' </summary>
    Protected Sub StrToDecDateTime(s As String, ByRef xDate As Double, ByRef xTime As Double)
        Dim dt As DateTime = CDate(s)
        Dim h As Integer
        Dim m As Integer
        Dim s1 As Integer
        Dim y As Integer
        Dim m1 As Integer
        Dim d As Integer

        h = Hour(dt)
        m = Minute(dt)
        s1 = Second(dt)
        xTime = h + m / 100 + s1 / 10000

        y = Year(dt)
        m1 = Month(dt)
        d = Day(dt)
        xDate = y + m1 / 100 + d / 10000
    End Sub

    ''' <summary>
    ''' Prints the stored date without its first and last characters, which are the '#' delimiters
    ''' written by the date helpers.
    ''' </summary>
    Private Sub ViewDate(s As String)
        Dim idx As Integer = FindAlphaVar(s)
        If idx > 0 Then
            Dim A As String = GetAlphaVarValue(s)
            If IsDate(A) = True Then
                Dim l As Integer = A.Length
                Console.WriteLine(A.Substring(1, l - 2))
            Else
                Console.WriteLine("Variable " & s & " does not contain a string in VIEWDT/DVIEW command.")
            End If
        Else
            sErrMessage = "Variable " & s & " Is missing for VIEWDT/DVIEW command"
        End If
    End Sub

    ''' <summary>
    ''' The string is built in Alpha because StoAlphaVarValue is called with only a name; the
    ''' caller's Alpha is then put back.
    ''' </summary>
    Private Sub StoreDate(s As String, xDate As Double, xTime As Double)
        Dim sAlpha = Alpha
        Alpha = DecDateTimeToStr(xDate, xTime)
        StoAlphaVarValue(s)
        Alpha = sAlpha
    End Sub

    ''' <summary>
    ''' A missing variable yields 0 for both the date and the time instead of an error.
    ''' </summary>
    Private Sub RecallDate(s As String, ByRef xDate As Double, ByRef xTime As Double)
        Dim idx As Integer = FindAlphaVar(s)
        If idx > 0 Then
            Dim sAlpha As String = Alpha
            RclAlphaVarValue(s)
            StrToDecDateTime(Alpha, xDate, xTime)
            Alpha = sAlpha
        Else
            xDate = 0
            xTime = 0
        End If

    End Sub

    ''' <summary>
    ''' The stored value goes through StrToDate, so an unparseable string is treated as January 1 of
    ''' the current year. An unrecognised unit leaves the date unchanged, but it is still written
    ''' back in '#'-wrapped form.
    ''' </summary>
    Private Sub AddDt(sVar As String, IncVal As Integer, sUnitToAdd As String)
        Dim idx As Integer = FindAlphaVar(sVar)
        If idx > 0 Then
            Dim sAlpha As String = Alpha
            Dim NewDate As DateTime
            RclAlphaVarValue(sVar)
            NewDate = StrToDate(Alpha)
            sUnitToAdd = sUnitToAdd.Trim().ToUpper()
            If sUnitToAdd = "DAY" Then
                NewDate = DateAdd(DateInterval.Day, IncVal, NewDate)
            ElseIf sUnitToAdd = "MONTH" Then
                NewDate = DateAdd(DateInterval.Month, IncVal, NewDate)
            ElseIf sUnitToAdd = "YEAR" Then
                NewDate = DateAdd(DateInterval.Year, IncVal, NewDate)
            ElseIf sUnitToAdd = "HOUR" Then
                NewDate = DateAdd(DateInterval.Hour, IncVal, NewDate)
            ElseIf sUnitToAdd = "MINUTE" Then
                NewDate = DateAdd(DateInterval.Minute, IncVal, NewDate)
            ElseIf sUnitToAdd = "SECOND" Then
                NewDate = DateAdd(DateInterval.Second, IncVal, NewDate)
            ElseIf sUnitToAdd = "WEEK" Then
                NewDate = DateAdd(DateInterval.WeekOfYear, IncVal, NewDate)
            ElseIf sUnitToAdd = "WEEKOFYEAR" Then
                NewDate = DateAdd(DateInterval.WeekOfYear, IncVal, NewDate)
            End If
            Alpha = DateToStr(NewDate)
            StoAlphaVarValue(sVar)
            Alpha = sAlpha
        Else
            sErrMessage = "Variable " & sVar & " is undefined in ADDDT command"
        End If
    End Sub

    ''' <summary>
    ''' Returns Date2 minus Date1 in the given unit, narrowed from DateDiff's Long to Integer. An
    ''' unrecognised unit, or a missing variable, returns 0.
    ''' </summary>
    Private Function DiffDt(sVar1 As String, sVar2 As String, sUnitToAdd As String) As Integer
        Dim idx1 As Integer = FindAlphaVar(sVar1)
        Dim idx2 As Integer = FindAlphaVar(sVar2)
        If idx1 > 0 And idx2 > 0 Then
            Dim sAlpha As String = Alpha
            Dim Date1, Date2 As DateTime
            RclAlphaVarValue(sVar1)
            Date1 = StrToDate(Alpha)
            RclAlphaVarValue(sVar2)
            Date2 = StrToDate(Alpha)
            sUnitToAdd = sUnitToAdd.Trim().ToUpper()
            ' Alpha is restored before the unit checks because every branch after this point
            ' returns.
            Alpha = sAlpha
            If sUnitToAdd = "DAY" Then
                Return (DateDiff(DateInterval.Day, Date1, Date2))
            ElseIf sUnitToAdd = "MONTH" Then
                Return (DateDiff(DateInterval.Month, Date1, Date2))
            ElseIf sUnitToAdd = "YEAR" Then
                Return (DateDiff(DateInterval.Year, Date1, Date2))
            ElseIf sUnitToAdd = "HOUR" Then
                Return (DateDiff(DateInterval.Hour, Date1, Date2))
            ElseIf sUnitToAdd = "MINUTE" Then
                Return (DateDiff(DateInterval.Minute, Date1, Date2))
            ElseIf sUnitToAdd = "SECOND" Then
                Return (DateDiff(DateInterval.Second, Date1, Date2))
            ElseIf sUnitToAdd = "WEEK" Then
                ' DateInterval.Weekday counts whole 7-day spans, while WeekOfYear counts
                ' calendar-week boundaries crossed, so the two units can differ by one.
                Return (DateDiff(DateInterval.Weekday, Date1, Date2))
            ElseIf sUnitToAdd = "WEEKOFYEAR" Then
                Return (DateDiff(DateInterval.WeekOfYear, Date1, Date2))
            End If
        Else
            ' The message names whichever variable FindAlphaVar did not find, or both when both
            ' are missing.
            If (idx1 < 1 And idx2 > 0) Then
                sErrMessage = "Variable " & sVar1 & " is undefined in DIFFDT command"
            ElseIf (idx2 < 1 And idx1 > 0) Then
                sErrMessage = "Variable " & sVar2 & " is undefined in DIFFDT command"
            Else
                sErrMessage = "Variables " & sVar1 & " and " & sVar2 & " are undefined in DIFFDT command"
            End If
        End If
        Return (0)
    End Function

    ''' <summary>
    ''' Exposes the bOK status flag to outside callers.
    ''' </summary>
    Public Function IsPrgmOK() As Boolean
        Return (bOK)
    End Function

End Class
