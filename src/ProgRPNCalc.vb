Imports System.Math

Partial Public Class ProgRPNCalc
    Inherits RPNCalc
    Private Const DOUBLE_QUOTE As String = """"
    Private Const INIT_MAX_LOCAL_VARS As Integer = 10
    Private Const INIT_NUM_LOCAL_REGS As Integer = 10

    Public Function CanExecute() As Boolean
        ' False after a duplicate label or a failed jump check in the constructor.
        Return bOK
    End Function

    ''' <summary>
    ''' function to test if string tok ends with ascii encoded string sFind (I use this to find out if tok ends with "Z?", "RE?", or eg. "RE5" etc)
    ''' </summary>
    ''' <param name="tok"></param>
    ''' <param name="sFind"></param>
    ''' <param name="intVal">gets set to the trailing number in tok (ie, 5 in RE5: trailing digit represents the default for loop counter if "?" is missing from loop term (eg RE), so default = 5)</param>
    ''' <returns>-1 if tok ends with sFind, else 0</returns>
    Private Function EndsWith(ByVal tok As String, sFind As String, ByRef intVal As Integer) As Integer
        Dim lTok = tok.Length
        Dim lastChar As String = tok.Substring(lTok - 1, 1)
        ' A trailing ? gives a count of 1; the last two characters, the ? included, are compared
        ' with sFind.
        If (lastChar = "?") And (tok.Substring(lTok - 2, 2) = sFind) Then
            intVal = 1
            Return -1
        ElseIf (lastChar >= "0" And lastChar <= "9") Then
            ' A trailing digit is the count, with 0 raised to 1: RE5 gives 5, RE0 gives 1. The
            ' token needs at least three characters here, or Substring throws.
            If (tok.Substring(lTok - 3, 2) = sFind) Then
                intVal = Math.Max(1, ParseInt(lastChar))
                Return -1
            End If
        End If

        intVal = 0
        Return 0
    End Function
    Private Function StrReverse(ByVal s As String) As String
        Dim i As Integer
        Dim lLen = s.Length
        Dim sRet As String = ""

        If lLen = 0 Then Return sRet
        For i = lLen - 1 To 0 Step -1
            sRet &= s.Substring(i, 1)
        Next i
        Return sRet
    End Function
    Private Function StrFilter(ByVal strMain As String, ByVal sFilterCharSet As String)
        Dim chartofind As String
        Dim strTemp As String = ""
        Dim count As Integer
        Dim i As Integer
        Dim j As Integer
        count = strMain.Length - 1

        ' Each character of strMain found anywhere in sFilterCharSet is dropped, so
        ' StrFilter("1,234.5", ",") gives "1234.5". An empty strMain gives "".
        For i = 0 To count
            chartofind = strMain.Substring(i, 1)
            j = sFilterCharSet.IndexOf(chartofind)
            If j < 0 Then
                strTemp &= strMain.Substring(i, 1)
            End If
        Next
        Return strTemp
    End Function
    '***********************************************************
    '*   Private Class Variables for Programmable Calculator   *
    '***********************************************************
    Private Const MAX_GOSUB As Integer = 100
    Private Const MAX_FLAGS As Integer = 100
    Private NumLocalVars As Integer   ' number of local registers
    Private sVarsNames() As String         ' array of variable names for name to index lookup 
    Private VarsValues() As Double         ' array of variable values per index  
    Private VarsHashTable As New CHashTable
    Private VarsCount As Integer          ' count of variables sVarsNames and VarsValues are dimensioned for (allows for orderly expansion)

    Private sAlphaVarsNames() As String    ' these are run time variables (outside of locals or locals arrays)
    Private AlphaVarsValues() As String    ' mainly for testing
    Private AlphaVarsHashTable As New CHashTable
    Private AlphaVarsCount As Integer

    Private sLines() As String             ' array of program lines
    Private sLbls() As String              ' array of labels
    Private LblsIndex() As Integer         ' array of associated line indices
    Private RtnPtrs(MAX_GOSUB) As Integer  ' stack of GSB return pointers
    Private RtnCount As Integer            ' GoSub counter & pointer
    Private Flags(MAX_FLAGS) As Boolean    ' array of flag registers
    Private LblsCount As Integer           ' label count & running index
    Private PrgmPtr As Integer             ' program pointer
    Private bUpdatePrgmPtr As Boolean      ' flag for automatic increment by one for Prgm pointer
    Private Alpha As String = ""           ' Alpha register
    Private bStop As Boolean               ' stop flag
    Private bOK As Boolean                 ' OK to run flag
    Private bShowStack As Boolean = True
    Private bOnErrResumeNext As Boolean
    Private bOnErrGoto As Boolean
    Private ErrHandlingLine As Integer  'if bOnErrGoto is true, this is where the label associated with the error handling code is looked for, or the number of lines after jumper statement (usually if ERR <> 0 then -3)
    Private objLocalVars As CDynArrCollection
    Private objVarArrs As CDynArrCollection

    ' Best overflow output candidates
    Private BestXPower As Double
    Private BestYPower As Double
    Private BestZPower As Double
    '****************************************
    '*  End Private class variables xfer    *
    '****************************************


    '************************************************
    '*  Main Programmable Calculator class Routines *
    '************************************************

    ' Manage Error message init/clear
    Public Function GetErrorMessage() As String
        Return sErrMessage
    End Function

    ' New, ProgRPNCalc, takes one argument, sInputFile
    ' and reads in the file of code to be executed
    ' arguments: sInputFile: name of the text file containing the your calculator code 

    Public Sub New(sInputFile As String)
        Dim i As Integer
        For i = 1 To MAX_FLAGS
            Flags(i) = False
        Next i
        VarsCount = 0
        AlphaVarsCount = 0


        sLines = System.IO.File.ReadAllLines(sInputFile)
        For i = 0 To sLines.Length - 1
            ' Comment, string and equation lines keep their case. Every other line is upper-cased
            ' so commands and labels match however they were typed.
            If sLines(i).StartsWith("'") Or sLines(i).StartsWith("""") Or sLines(i).StartsWith("|-") Then
                'Skip line if comment or string or equation
            Else
                sLines(i) = sLines(i).ToUpper
                ' A string command written without its $ gets it (LEFT becomes LEFT$); its
                ' argument and every other line stay as written.
                Dim sWord As String = sLines(i).Trim.Split(" "c)(0)
                If ",LEFT,RIGHT,MID,TRIM,REV,UCASE,LCASE,SWAPCASE,POS,LASTPOS,REPLACE,FILTER,".Contains("," & sWord & ",") Then
                    sLines(i) = sLines(i).Trim.Insert(sWord.Length, "$")
                End If
            End If
        Next

        ScanLabels()

        If (bOK And LblsCount > 1) Then
            ' A single label is already sorted.
            SortLabels()
        End If

        ' CheckGotos runs only after a clean scan and after sorting, since FindLbl's binary search
        ' needs sLbls in order.
        bOK = bOK AndAlso CheckGotos()
        objVarArrs = New CDynArrCollection
        objLocalVars = New CDynArrCollection
        ' The loop is inclusive, so INIT_NUM_LOCAL_REGS + 1 local registers are created, each
        ' sized INIT_MAX_LOCAL_VARS.
        For i = 0 To INIT_NUM_LOCAL_REGS
            objLocalVars.AddVar(i, INIT_MAX_LOCAL_VARS)

        Next
    End Sub
    Public Sub ScanLabels()
        ' Find all the labels in sLines()
        Dim line As String
        Dim sLabel As String
        Dim i As Integer = 0
        Dim j As Integer
        LblsCount = 0
        bOK = True
        For Each line In sLines
            If line.StartsWith("LBL") Then
                sLabel = line.Substring(3).ToUpper.Trim
                If IsNumeric(sLabel) Then
                    ' Numeric labels lose leading zeros so LBL 007 and LBL 7 name the same label;
                    ' a lone 0 is kept. FindLbl applies the same rule, and both must stay in step.
                    Do While sLabel.Substring(0, 1) = "0" And sLabel.Length > 1
                        sLabel = sLabel.Substring(1)
                    Loop
                End If
                ' sLbls is still in file order here, so it is searched linearly; FindLbl's binary
                ' search needs the sorted list. 0 means the label is absent, any other value a duplicate.
                j = If(LblsCount = 0, 0, Math.Max(0, Array.IndexOf(sLbls, sLabel)))
                If Not CBool(j) Then
                    LblsCount += 1
                    ReDim Preserve sLbls(LblsCount)
                    ReDim Preserve LblsIndex(LblsCount)
                    ' Labels are stored from index 1; index 0 stays unused so FindLbl can return 0
                    ' for not found.
                    sLbls(LblsCount) = sLabel
                    ' LblsIndex holds the zero-based index of the LBL line itself.
                    LblsIndex(LblsCount) = i
                Else
                    ' The scan stops at the first duplicate, leaving bOK False so the program will
                    ' not run.
                    bOK = False
                    Console.WriteLine("Duplicate label {0} at line {1}", sLabel, i + 1)
                    Return
                End If
            End If
            i += 1
        Next line

    End Sub
    Public Sub SortLabels()
        Dim gap As Integer
        Dim swapped As Boolean
        Dim i, j As Integer
        Dim z As String
        Dim temp As Integer
        ' Use a Shell sort to sort sLbls()
        ' (The labels are in random order and the Shell sort is
        '  nice and fast and easy to write.)

        gap = LblsCount
        ' The gap shrinks by 5/11 each round; with 10 labels it goes 4, then 1. At gap 1 the pass
        ' repeats until nothing moves, which leaves the list fully sorted.
        Do While gap > 1
            gap = Fix(gap * 5 / 11)
            If gap < 1 Then gap = 1
            Do
                ' True here means the pass made no exchange; the inner loop repeats until such a
                ' pass.
                swapped = True
                For i = 1 To LblsCount - gap
                    j = i + gap
                    ' This is the same string comparison FindLbl searches with, so "10" sorts
                    ' before "9". Changing either comparison alone breaks the lookup.
                    If sLbls(i) > sLbls(j) Then
                        swapped = False
                        z = sLbls(i)
                        sLbls(i) = sLbls(j)
                        sLbls(j) = z
                        ' The line indexes move with the names so each label keeps its line.
                        temp = LblsIndex(i)
                        LblsIndex(i) = LblsIndex(j)
                        LblsIndex(j) = temp
                    End If
                Next i
            Loop Until swapped
        Loop

    End Sub
    Protected Function FindLbl(sFind As String) As Integer
        ' Name: FindLbl
        '   find sFind in the sorted list sLbls
        ' Arguments: sFind - the name of the label to search for 
        ' Returns: index in sLbls matching sFind
        ' Error status: 
        '   If sFind is in sLbls, returns the index in sLbls
        '   If sFind is not in sLbls, returns 0

        ' Use a binary search, the fastest when program gets really long.

        Dim s As String
        Dim m As Integer
        Dim pmin As Integer
        Dim pmax As Integer


        pmin = 1
        pmax = LblsCount   'Since sLbls(0) is ""
        sFind = sFind.ToUpper
        ' Same leading-zero rule as ScanLabels, so "07" finds label 7.
        If IsNumeric(sFind) Then
            While sFind.Substring(0, 1) = "0" And sFind.Length > 1
                sFind = sFind.Substring(1)
            End While
        End If

        While pmax >= pmin
            ' The division yields a Double that is rounded into m, which still stays between pmin
            ' and pmax.
            m = (pmin + pmax) / 2
            s = sLbls(m).ToUpper
            If sFind > s Then
                pmin = m + 1
            ElseIf sFind < s Then
                pmax = m - 1
            Else
                Return m
            End If
        End While
        ' Not found; 0 is never a real label slot.
        Return 0
    End Function

    ' Clear all flags
    Private Sub ClearFlags()
        Dim i As Integer
        ' Starts at 0, covering every slot.
        For i = 0 To MAX_FLAGS
            Flags(i) = False
        Next i
    End Sub

    Public Function ExecLblMain() As Boolean
        If FindLbl("MAIN") > 0 Then
            ' True only says that MAIN existed and was run; it carries no result of the program.
            ExecProgram("MAIN")
            Return True
        Else
            Return False
        End If
    End Function
    ' FOR...Next - increments the loop variable; returns True if the loop goes on
    ' (X<=Y for a positive increment, X>=Y for a negative one) else returns False
    Public Function ForLoop(LoopCtrlVar As String) As Boolean
        Try
            Dim t As Integer
            Dim s As String
            Dim xFirst As Double
            Dim xLast As Double
            Dim xInc As Double
            ' The loop variable is an alpha variable holding "first,last,inc" as text, where first
            ' is the current value.
            s = GetAlphaVarValue(LoopCtrlVar)
            Dim xArr = s.Split(",")
            xFirst = ParseDbl(xArr(0))
            xLast = ParseDbl(xArr(1))
            ' A missing or zero increment becomes 1, since a zero step would never reach the
            ' limit.
            Try
                xInc = ParseDbl(xArr(2))
                If xInc = 0 Then xInc = 1
            Catch
                xInc = 1
            End Try
            ' The value advances before the test, so after FORSET with 1,3,1 the calls return True
            ' for 2 and 3, then False for 4.
            xFirst += xInc
            Dim bContinue As Boolean = If(xInc > 0, xFirst <= xLast, xFirst >= xLast)
            ' Only a continuing loop writes back, so after the loop ends the variable still holds
            ' its last in-range value (3,3,1 in the example).
            If bContinue Then
                s = xFirst & "," & xLast & "," & xInc
                t = FindAlphaVar(LoopCtrlVar)
                AlphaVarsValues(t) = s
            End If
            Return bContinue
        Catch
            sErrMessage = "Error in FOR command"
        End Try
        Return False
    End Function
    ' Retrieve the current value of a FOR loop variable
    Public Function ForRcl(incVarName As String) As Double
        Try
            Dim xFirst As Double
            Dim s As String
            s = GetAlphaVarValue(incVarName)
            Dim xArr = s.Split(",")
            xFirst = ParseDbl(xArr(0))
            Return xFirst
        Catch
            sErrMessage = "Error in FORCL command"
        End Try
        Return 0
    End Function
    Private Sub ForSet(VarName As String, xFirst As Double, xLast As Double, xInc As Double)
        Dim t As String
        Dim u As Integer

        u = FindAlphaVar(VarName)
        ' A result below 1 is taken to mean the variable does not exist yet.
        If u < 1 Then
            AddAlphaVar(VarName)
        End If
        Try
            ' The triple is passed to StoAlphaVarValue through the Alpha register, and the
            ' previous Alpha contents are put back afterwards.
            t = Alpha
            Alpha = xFirst & "," & xLast & "," & xInc
            StoAlphaVarValue(VarName)
            Alpha = t
        Catch
            sErrMessage = "Error in FORSET command"
        End Try
    End Sub
#Region "DSEIND, DSLIND, DSE, DSL, ISG,ISGIND with implicit or explicit Y fixed at 4 decimal places by default (like HP 42S)"

    ''' <summary>
    ''' Decrement and Skip if Equal: the register holds counter.finalII where the counter is the integer part,
    ''' final the next 4 decimal places and II the increment
    ''' </summary>
    ''' <param name="s">the register number</param>
    ''' <returns>True if the counter equals the final value</returns>
    Public Function Dse(s As String) As Boolean
        Dim decVal As Decimal
        Dim ptr As Integer

        If Integer.TryParse(s, ptr) Then
            ' A negative register number is used as its magnitude.
            ptr = Abs(ptr)
        Else
            ' Errors return True, the same answer as a finished count; sErrMessage is the only way
            ' to tell the two apart.
            sErrMessage = "Error in string to numeric conversion in the DSE command"
            Return True
        End If

        decVal = GetMem(ptr)
        If Not GetErrMessage() = "" Then
            Return True
        End If

        ' The register holds counter.ffffii: the integer part is the counter, the next four
        ' decimals the final value and the two after that the increment. The rebuild below divides
        ' by the same SCALE, so the value round-trips. For 10.000501 the final value is 5 and the
        ' increment is 1.
        Dim nCounter As Integer = Fix(decVal)
        decVal -= nCounter
        decVal *= SCALE
        Dim nFinal As Integer = Fix(decVal)
        decVal -= nFinal
        Dim Inc As Integer = Fix(100 * decVal)
        ' make sure it will terminate eventually
        If (Inc < 1) Then
            Inc = 1
        End If
        nCounter -= Inc

        ' new value placed on exponent, mantissa and inc
        decVal = nCounter + nFinal / SCALE + Inc / SCALE / 100
        SetMem(ptr, decVal)

        ' The test is equality, so the skip happens only when the counter lands exactly on the
        ' final value.
        Return (nCounter = nFinal)

    End Function
    Public Function DseInd(s As String) As Boolean
        Dim decVal As Decimal
        Dim ptr As Integer

        If Integer.TryParse(s, ptr) Then
            ptr = Abs(ptr)
        Else
            sErrMessage = "Error in string to numeric conversion in the DSEIND command"
            Return True
        End If
        ' Indirect form: register s holds the number of the register that carries the counter.
        ptr = GetMem(ptr)
        decVal = GetMem(ptr)
        If Not GetErrMessage() = "" Then
            Return True
        End If

        Dim nCounter As Integer = Fix(decVal)
        decVal -= nCounter
        decVal *= SCALE
        Dim nFinal As Integer = Fix(decVal)
        decVal -= nFinal
        Dim Inc As Integer = Fix(100 * decVal)
        ' make sure it will terminate eventually
        If (Inc < 1) Then
            Inc = 1
        End If
        nCounter -= Inc

        ' new value placed on exponent, mantissa and inc
        decVal = nCounter + nFinal / SCALE + Inc / SCALE / 100
        SetMem(ptr, decVal)

        Return (nCounter = nFinal)

    End Function
    Public Function Dsl(s As String) As Boolean
        Dim decVal As Decimal
        Dim ptr As Integer

        If Integer.TryParse(s, ptr) Then
            ptr = Abs(ptr)
        Else
            sErrMessage = "Error in string to numeric conversion in the DSL command"
            Return True
        End If

        decVal = GetMem(ptr)
        If Not GetErrMessage() = "" Then
            Return True
        End If

        Dim nCounter As Integer = Fix(decVal)
        decVal -= nCounter
        decVal *= SCALE
        Dim nFinal As Integer = Fix(decVal)
        decVal -= nFinal
        Dim Inc As Integer = Fix(100 * decVal)
        ' make sure it will terminate eventually
        If (Inc < 1) Then
            Inc = 1
        End If
        nCounter -= Inc

        ' new value placed on exponent, mantissa and inc
        If nCounter >= nFinal Then
            decVal = nCounter + nFinal / SCALE + Inc / SCALE / 100
            SetMem(ptr, decVal)
        End If

        Return (nCounter < nFinal)

    End Function
    Public Function DslInd(s As String) As Boolean
        Dim decVal As Decimal
        Dim ptr As Integer

        If Integer.TryParse(s, ptr) Then
            ptr = Abs(ptr)
        Else
            sErrMessage = "Error in string to numeric conversion in the DSLIND command"
            Return True
        End If

        ptr = GetMem(ptr)
        decVal = GetMem(ptr)
        If Not GetErrMessage() = "" Then
            Return True
        End If

        Dim nCounter As Integer = Fix(decVal)
        decVal -= nCounter
        decVal *= SCALE
        Dim nFinal As Integer = Fix(decVal)
        decVal -= nFinal
        Dim Inc As Integer = Fix(100 * decVal)
        ' make sure it will terminate eventually
        If (Inc < 1) Then
            Inc = 1
        End If
        nCounter -= Inc

        ' new value placed on exponent, mantissa and inc
        If nCounter >= nFinal Then
            decVal = nCounter + nFinal / SCALE + Inc / SCALE / 100
            SetMem(ptr, decVal)
        End If

        Return (nCounter < nFinal)

    End Function
    Public Function Isg(s As String) As Boolean
        Dim decVal As Decimal
        Dim ptr As Integer

        If Integer.TryParse(s, ptr) Then
            ptr = Abs(ptr)
        Else
            sErrMessage = "Error in string to numeric conversion in the ISG command"
            Return True
        End If
        decVal = GetMem(ptr)
        If Not GetErrMessage() = "" Then
            Return True
        End If

        Dim nCounter As Integer = Fix(decVal)
        decVal -= nCounter
        decVal *= SCALE
        Dim nFinal As Integer = Fix(decVal)
        decVal -= nFinal
        Dim Inc As Integer = Fix(100 * decVal)
        ' make sure it will terminate eventually
        If (Inc < 1) Then
            Inc = 1
        End If
        ' For 5.000501 the register becomes 6.000501 and True is returned because 6 is past the
        ' final value 5. Unlike DSL, the register is written even on the step that ends the loop.
        nCounter += Inc

        ' new value placed on exponent, mantissa and inc
        decVal = nCounter + nFinal / SCALE + Inc / SCALE / 100
        SetMem(ptr, decVal)

        Return (nCounter > nFinal)

    End Function
    Public Function IsgInd(s As String) As Boolean
        Dim decVal As Decimal
        Dim ptr As Integer

        If Integer.TryParse(s, ptr) Then
            ptr = Abs(ptr)
        Else
            sErrMessage = "Error in string to numeric conversion in the ISGIND command"
            Return True
        End If
        ptr = GetMem(ptr)
        decVal = GetMem(ptr)
        If Not GetErrMessage() = "" Then
            Return True
        End If

        Dim nCounter As Integer = Fix(decVal)
        decVal -= nCounter
        decVal *= SCALE
        Dim nFinal As Integer = Fix(decVal)
        decVal -= nFinal
        Dim Inc As Integer = Fix(100 * decVal)
        ' make sure it will terminate eventually
        If (Inc < 1) Then
            Inc = 1
        End If
        nCounter += Inc

        ' new value placed on exponent, mantissa and inc
        decVal = nCounter + nFinal / SCALE + Inc / SCALE / 100
        SetMem(ptr, decVal)

        Return (nCounter > nFinal)

    End Function
#End Region
#Region "DSE41,... Variations of DSEIND, DSLIND, DSE, DSL, ISG,ISGIND fixed with default 3 decimal places "
    Public Function Dse41(s As String) As Boolean
        Dim decVal As Decimal
        Dim ptr As Integer

        If Integer.TryParse(s, ptr) Then
            ptr = Abs(ptr)
        Else
            sErrMessage = "Error in string to numeric conversion in the DSE41 command"
            Return True
        End If

        decVal = GetMem(ptr)
        If Not GetErrMessage() = "" Then
            Return True
        End If

        ' Three-decimal layout counter.fffii, split and rebuilt with SCALE41. For 10.00501 the
        ' final value is 5 and the increment 1.
        Dim nCounter As Integer = Fix(decVal)
        decVal -= nCounter
        decVal *= SCALE41
        Dim nFinal As Integer = Fix(decVal)
        decVal -= nFinal
        Dim Inc As Integer = Fix(100 * decVal)
        ' make sure it will terminate eventually
        If (Inc < 1) Then
            Inc = 1
        End If
        nCounter -= Inc

        ' new value placed on exponent, mantissa and inc
        decVal = nCounter + nFinal / SCALE41 + Inc / SCALE41 / 100
        SetMem(ptr, decVal)

        Return (nCounter = nFinal)

    End Function

    Public Function DseInd41(s As String) As Boolean
        Dim decVal As Decimal
        Dim ptr As Integer

        If Integer.TryParse(s, ptr) Then
            ptr = Abs(ptr)
        Else
            sErrMessage = "Error in string to numeric conversion in the DSEIND41 command"
            Return True
        End If
        ptr = GetMem(ptr)
        decVal = GetMem(ptr)
        If Not GetErrMessage() = "" Then
            Return True
        End If

        Dim nCounter As Integer = Fix(decVal)
        decVal -= nCounter
        decVal *= SCALE41
        Dim nFinal As Integer = Fix(decVal)
        decVal -= nFinal
        Dim Inc As Integer = Fix(100 * decVal)
        ' make sure it will terminate eventually
        If (Inc < 1) Then
            Inc = 1
        End If
        nCounter -= Inc

        ' new value placed on exponent, mantissa and inc
        decVal = nCounter + nFinal / SCALE41 + Inc / SCALE41 / 100
        SetMem(ptr, decVal)

        Return (nCounter = nFinal)

    End Function
    Public Function Dsl41(s As String) As Boolean
        Dim decVal As Decimal
        Dim ptr As Integer

        If Integer.TryParse(s, ptr) Then
            ptr = Abs(ptr)
        Else
            sErrMessage = "Error in string to numeric conversion in the DSL41 command"
            Return True
        End If

        decVal = GetMem(ptr)
        If Not GetErrMessage() = "" Then
            Return True
        End If

        Dim nCounter As Integer = Fix(decVal)
        decVal -= nCounter
        decVal *= SCALE41
        Dim nFinal As Integer = Fix(decVal)
        decVal -= nFinal
        Dim Inc As Integer = Fix(100 * decVal)
        ' make sure it will terminate eventually
        If (Inc < 1) Then
            Inc = 1
        End If
        nCounter -= Inc

        ' new value placed on exponent, mantissa and inc
        If nCounter >= nFinal Then
            decVal = nCounter + nFinal / SCALE41 + Inc / SCALE41 / 100
            SetMem(ptr, decVal)
        End If

        Return (nCounter < nFinal)

    End Function
    Public Function DslInd41(s As String) As Boolean
        Dim decVal As Decimal
        Dim ptr As Integer

        If Integer.TryParse(s, ptr) Then
            ptr = Abs(ptr)
        Else
            sErrMessage = "Error in string to numeric conversion in the DSLIND41 command"
            Return True
        End If
        ptr = GetMem(ptr)
        decVal = GetMem(ptr)
        If Not GetErrMessage() = "" Then
            Return True
        End If

        Dim nCounter As Integer = Fix(decVal)
        decVal -= nCounter
        decVal *= SCALE41
        Dim nFinal As Integer = Fix(decVal)
        decVal -= nFinal
        Dim Inc As Integer = Fix(100 * decVal)
        ' make sure it will terminate eventually
        If (Inc < 1) Then
            Inc = 1
        End If
        nCounter -= Inc

        ' new value placed on exponent, mantissa and inc
        If nCounter >= nFinal Then
            decVal = nCounter + nFinal / SCALE41 + Inc / SCALE41 / 100
            SetMem(ptr, decVal)
        End If

        Return (nCounter < nFinal)

    End Function
    Public Function Isg41(s As String) As Boolean
        Dim decVal As Decimal
        Dim ptr As Integer

        If Integer.TryParse(s, ptr) Then
            ptr = Abs(ptr)
        Else
            sErrMessage = "Error in string to numeric conversion in the ISG41 command"
            Return True
        End If
        decVal = GetMem(ptr)
        If Not GetErrMessage() = "" Then
            Return True
        End If

        Dim nCounter As Integer = Fix(decVal)
        decVal -= nCounter
        decVal *= SCALE41
        Dim nFinal As Integer = Fix(decVal)
        decVal -= nFinal
        Dim Inc As Integer = Fix(100 * decVal)
        ' make sure it will terminate eventually
        If (Inc < 1) Then
            Inc = 1
        End If
        nCounter += Inc

        ' new value placed on exponent, mantissa and inc
        decVal = nCounter + nFinal / SCALE41 + Inc / SCALE41 / 100
        SetMem(ptr, decVal)

        Return (nCounter > nFinal)

    End Function
    Public Function IsgInd41(s As String) As Boolean
        Dim decVal As Decimal
        Dim ptr As Integer

        If Integer.TryParse(s, ptr) Then
            ptr = Abs(ptr)
        Else
            sErrMessage = "Error in string to numeric conversion in the ISGIND41 command"
            Return True
        End If
        ptr = GetMem(ptr)
        decVal = GetMem(ptr)
        If Not GetErrMessage() = "" Then
            Return True
        End If

        Dim nCounter As Integer = Fix(decVal)
        decVal -= nCounter
        decVal *= SCALE41
        Dim nFinal As Integer = Fix(decVal)
        decVal -= nFinal
        Dim Inc As Integer = Fix(100 * decVal)
        ' make sure it will terminate eventually
        If (Inc < 1) Then
            Inc = 1
        End If
        nCounter += Inc

        ' new value placed on exponent, mantissa and inc
        decVal = nCounter + nFinal / SCALE41 + Inc / SCALE41 / 100
        SetMem(ptr, decVal)

        Return (nCounter > nFinal)

    End Function
#End Region

    Private Function IsFlagSet(s As String, Optional bInd As Boolean = False) As Boolean
        ' Test if Flag s has been set, return true if it is set
        Dim FlagIndex As Integer = Abs(ParseInt(s))
        If (bInd) Then
            ' Indirect form: the flag number is read from register s.
            FlagIndex = Abs(GetMem(FlagIndex))
        End If
        ' Flags has MAX_FLAGS + 1 slots, so 0 through MAX_FLAGS are valid.
        If FlagIndex >= 0 And FlagIndex <= MAX_FLAGS Then
            Return Flags(FlagIndex)
        End If
        ' An out-of-range index answers False, and only the first error message is kept.
        If sErrMessage.Length = 0 Then
            sErrMessage = "Index out Of range In IsFlagSet"
        End If
        Return False
    End Function
    Private Function IsFlagSetThenClear(s As String, Optional bInd As Boolean = False) As Boolean
        ' Test if Flag s has been set, return true if it is set
        ' Then clear the flag if flag is set
        Dim FlagIndex As Integer = Abs(ParseInt(s))
        Dim ret As Boolean
        If (bInd) Then
            FlagIndex = Abs(GetMem(FlagIndex))
        End If
        If FlagIndex >= 0 And FlagIndex <= MAX_FLAGS Then
            ' Returns the state from before the flag was cleared.
            ret = Flags(FlagIndex)
            Flags(FlagIndex) = False
            Return ret
        End If
        If sErrMessage.Length = 0 Then
            sErrMessage = "Index out Of range In IsFlagSetThenClear"
        End If
        Return False
    End Function
    Private Function IsFlagSetThenSet(s As String, Optional bInd As Boolean = False) As Boolean
        ' Test if Flag s has been set, return true if it is set
        ' Then set the flag if flag is set
        Dim FlagIndex As Integer = Abs(ParseInt(s))
        Dim ret As Boolean
        If (bInd) Then
            FlagIndex = Abs(GetMem(FlagIndex))
        End If
        If FlagIndex >= 0 And FlagIndex <= MAX_FLAGS Then
            ret = Flags(FlagIndex)
            Flags(FlagIndex) = True
            Return ret
        End If
        If sErrMessage.Length = 0 Then
            sErrMessage = "Index out Of range In IsFlagSetThenSet"
        End If
        Return False
    End Function
    Private Function IsFlagSetThenFlip(s As String, Optional bInd As Boolean = False) As Boolean
        ' Test if Flag s has been set, return true if it is set
        ' Then Flip the flag - if it's set, clear it, else set it
        Dim FlagIndex As Integer = Abs(ParseInt(s))
        Dim ret As Boolean
        If (bInd) Then
            FlagIndex = Abs(GetMem(FlagIndex))
        End If
        If FlagIndex >= 0 And FlagIndex <= MAX_FLAGS Then

            ret = Flags(FlagIndex)
            ' Returns the state from before the flip.
            Flags(FlagIndex) = Not Flags(FlagIndex)
            Return ret
        End If
        If sErrMessage.Length = 0 Then
            sErrMessage = "Index out Of range In IsFlagSetThenFlip"
        End If
        Return False
    End Function
    Private Function IsFlagClear(s As String, Optional bInd As Boolean = False) As Boolean
        ' Test if Flag s is clear, 
        Dim FlagIndex As Integer = Abs(ParseInt(s))
        If (bInd) Then
            FlagIndex = Abs(GetMem(FlagIndex))
        End If
        If FlagIndex >= 0 And FlagIndex <= MAX_FLAGS Then
            Return Not Flags(FlagIndex)
        End If
        ' An out-of-range index answers False here too, so neither the set test nor the clear test
        ' passes for a bad index.
        If sErrMessage.Length = 0 Then
            sErrMessage = "Index out Of range In IsFlagClear"
        End If
        Return False
    End Function
    Private Function IsFlagClearThenClear(s As String, Optional bInd As Boolean = False) As Boolean
        ' Test if Flag s is clear, then clear it
        Dim FlagIndex As Integer = Abs(ParseInt(s))
        Dim ret As Boolean
        If (bInd) Then
            FlagIndex = Abs(GetMem(FlagIndex))
        End If
        If FlagIndex >= 0 And FlagIndex <= MAX_FLAGS Then
            ' Returns whether the flag was clear before this call.
            ret = Flags(FlagIndex)
            Flags(FlagIndex) = False
            Return Not ret
        End If
        If sErrMessage.Length = 0 Then
            sErrMessage = "Index out Of range In IsFlagClearThenClear"
        End If
        Return False
    End Function
    Private Function IsFlagClearThenSet(s As String, Optional bInd As Boolean = False) As Boolean
        ' Test if Flag s is clear, then set it
        Dim FlagIndex As Integer = Abs(ParseInt(s))
        Dim ret As Boolean
        If (bInd) Then
            FlagIndex = Abs(GetMem(FlagIndex))
        End If
        If FlagIndex >= 0 And FlagIndex <= MAX_FLAGS Then
            ret = Flags(FlagIndex)
            Flags(FlagIndex) = True
            Return Not ret
        End If
        If sErrMessage.Length = 0 Then
            sErrMessage = "Index out Of range In IsFlagClearThenSet"
        End If
        Return False
    End Function
End Class
