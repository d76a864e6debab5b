' Named scalar and text variables, flag and label helpers, element-wise array arithmetic, and
' transfers between numbered memory registers, arrays and text files for the programmable RPN
' calculator. Operands come from the X, Y and Z stack registers and from words of the command
' token. Results go back into memory, arrays or the Alpha register, and a count is pushed with
' Enter. Failures do not throw; they set sErrMessage, which callers check afterwards. Named
' variables live in parallel 1-based arrays indexed through a hash table, so every Find returns a
' positive index only for a known name.
Imports System.IO

Partial Public Class ProgRPNCalc

    Inherits RPNCalc

    ''' <summary>
    ''' Returns True when the flag was clear before the call, and toggles the flag in every in-range
    ''' case. Example: flag 3 false gives True and leaves it true; a second call gives False and
    ''' clears it. With bInd the number names a memory register whose absolute value is the flag
    ''' index. An out-of-range index returns False and sets the message only if no earlier error is
    ''' pending.
    ''' </summary>
    Private Function IsFlagClearThenFlip(ByVal s As String, Optional ByVal bInd As Boolean = False) As Boolean
        Dim idx As Integer = Math.Abs(ParseInt(s))
        If bInd Then idx = Math.Abs(GetMem(idx))
        If idx >= 0 And idx <= MAX_FLAGS Then
            Dim result As Boolean = Flags(idx)
            Flags(idx) = Not Flags(idx)
            Return Not result
        End If
        If sErrMessage.Length = 0 Then sErrMessage = "Index out Of range In IsFlagClearThenFlip"
        Return False
    End Function

    ''' <summary>
    ''' Checks before a run that every direct GTO or GSB line in the program names a label FindLbl
    ''' can resolve. It stops at the first unresolved one.
    ''' </summary>
    Private Function CheckGotos() As Boolean
        Dim cmd, lbl As String
        For Each cmd In sLines
            ' Indirect jumps are skipped because their target is only known at run time.
            ' The label follows the command with or without a space, as ExecPrgmLine reads it.
            If (cmd.StartsWith("GTO") Or cmd.StartsWith("GSB")) And cmd.IndexOf("IND") < 0 Then
                ' For "GTO 10" or "GTO10" this yields "10", because the three-letter command is
                ' cut off and spaces are trimmed.
                lbl = cmd.Substring(3).Trim
                ' FindLbl reports found labels as 1 or higher, so 0 or below means the target does
                ' not exist.
                If FindLbl(lbl) < 1 Then Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns the 1-based slot of a scalar variable, or a value below 1 when the name is unknown.
    ''' </summary>
    Private Function FindVar(ByVal VarName As String) As Integer
        Return VarsHashTable.Find(VarName)
    End Function

    ''' <summary>
    ''' Grows the parallel name and value arrays by one, so slot 0 is never used and slot VarsCount
    ''' is the new variable. The hash table then maps the name to that slot.
    ''' </summary>
    Private Sub AddVar(ByVal VarName As String, ByVal VarValue As Double)
        ' The count is raised before ReDim so the new upper bound equals the new slot number.
        VarsCount += 1
        ReDim Preserve sVarsNames(VarsCount), VarsValues(VarsCount)
        sVarsNames(VarsCount) = VarName.ToUpper
        VarsValues(VarsCount) = VarValue
        VarsHashTable.Insert(VarName, VarsCount)
    End Sub

    ''' <summary>
    ''' An unknown name returns 0 and sets an error message, so callers must check sErrMessage to
    ''' tell it from a stored zero.
    ''' </summary>
    Private Function RclVarValue(ByVal VarName As String) As Double
        Dim idx As Integer = FindVar(VarName)
        If idx > 0 Then Return VarsValues(idx)
        sErrMessage = "Invalid named variable In RclVarValue"
        Return 0
    End Function

    ''' <summary>
    ''' A store to an unknown name creates the variable, so STO never fails on a new name.
    ''' </summary>
    Private Sub StoVarValue(ByVal VarName As String, ByVal VarValue As Double)
        Dim idx As Integer = FindVar(VarName)
        If idx > 0 Then
            VarsValues(idx) = VarValue
        Else
            AddVar(VarName, VarValue)
        End If
    End Sub

    Private Function FindAlphaVar(ByVal AlphaVarName As String) As Integer
        Return AlphaVarsHashTable.Find(AlphaVarName)
    End Function

    ''' <summary>
    ''' The value is taken from the Alpha register rather than a parameter, so callers load Alpha
    ''' first. The name is uppercased both in the name array and in the hash key.
    ''' </summary>
    Private Sub AddAlphaVar(ByVal AlphaVarName As String)
        AlphaVarsCount += 1
        ReDim Preserve sAlphaVarsNames(AlphaVarsCount), AlphaVarsValues(AlphaVarsCount)
        sAlphaVarsNames(AlphaVarsCount) = AlphaVarName.ToUpper
        AlphaVarsValues(AlphaVarsCount) = Alpha
        AlphaVarsHashTable.Insert(AlphaVarName.ToUpper, AlphaVarsCount)
    End Sub

    Private Function DoesAlphaVarExist(ByVal AlphaVarName As String) As Boolean
        Return FindAlphaVar(AlphaVarName) > 0
    End Function

    ''' <summary>
    ''' Copies the variable into Alpha. An unknown name sets an error and leaves Alpha as it was.
    ''' </summary>
    Private Sub RclAlphaVarValue(ByVal AlphaVarName As String)
        Dim idx As Integer = FindAlphaVar(AlphaVarName)
        If idx > 0 Then
            Alpha = AlphaVarsValues(idx)
            Return
        End If
        sErrMessage = "Invalid named variable In RclAlphaVarValue"
    End Sub

    ''' <summary>
    ''' Unlike RclAlphaVarValue, this returns an empty string for an unknown name and sets no error.
    ''' </summary>
    Private Function GetAlphaVarValue(ByVal AlphaVarName As String) As String
        Dim idx As Integer = FindAlphaVar(AlphaVarName)
        If idx > 0 Then
            Return AlphaVarsValues(idx)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Stores the current Alpha contents under the name, creating the variable on first use.
    ''' </summary>
    Private Sub StoAlphaVarValue(ByVal AlphaVarName As String)
        Dim idx As Integer = FindAlphaVar(AlphaVarName)
        If idx > 0 Then
            AlphaVarsValues(idx) = Alpha
        Else
            AddAlphaVar(AlphaVarName)
        End If
    End Sub

    ''' <summary>
    ''' Adds array words(2) into array words(1) element by element, in place. Z holds the element
    ''' count, Y the start index in the second array and X the start index in the first. The number
    ''' of elements processed is pushed with Enter.
    ''' </summary>
    Private Sub fxVCAadd(ByVal tok As String)
        Dim loop_i, len, start1, start2, idx1, idx2, count As Integer
        Dim var1, var2 As String
        Dim el1, el2 As Double
        ' Fix truncates toward zero, so 3.9 gives 3 and -2.5 gives -2; negative starts are then
        ' raised to 0.
        len = Fix(Stack(Z_STACK_REG))
        start2 = Fix(Stack(Y_STACK_REG))
        start2 = Math.Max(0, start2)
        start1 = Fix(Stack(X_STACK_REG))
        start1 = Math.Max(0, start1)
        Dim words() As String = tok.Split(New Char() {" "c})
        ' Upper bound 2 or more means the token has at least a command word and two names, as in
        ' "VCA+ A B".
        If words.GetUpperBound(0) > 1 Then
            var1 = words(1)
            var2 = words(2)
            idx1 = objVarArrs.FindVar(var1)
            idx2 = objVarArrs.FindVar(var2)
            If idx1 > 0 And idx2 > 0 Then
                Dim size1, size2 As Integer
                size1 = objVarArrs.GetArrSize(var1)
                size2 = objVarArrs.GetArrSize(var2)
                ' A start past the end is pulled back to the last index, so at least one element
                ' is processed when the length is positive.
                start1 = Math.Min(start1, size1)
                start2 = Math.Min(start2, size2)
                count = 0
                ' A length of 0 or less skips the loop and pushes 0.
                For loop_i = 0 To len - 1
                    count += 1
                    el1 = objVarArrs.QRecall(idx1, start1)
                    el2 = objVarArrs.QRecall(idx2, start2)
                    objVarArrs.QStore(idx1, start1, el1 + el2)
                    start1 += 1
                    start2 += 1
                    ' Stops once either array runs out. Example: len 5, start1 3, size1 4
                    ' processes indices 3 and 4, then start1 becomes 5 and Enter(2) is pushed.
                    If start1 > size1 Or start2 > size2 Then
                        Enter(count)
                        Return
                    End If
                Next
                Enter(count)
            ElseIf idx1 = 0 And idx2 = 0 Then
                sErrMessage = "Variables " & words(1) & " and " & words(2) & " do not exist in command VCA+"
            ElseIf idx1 > 0 And idx2 = 0 Then
                sErrMessage = "Variable " & words(2) & " does not exist  in command VCA+"
            ElseIf idx1 = 0 And idx2 > 0 Then
                sErrMessage = "Variable " & words(1) & " does not exist  in command VCA+"
            End If
        Else
            sErrMessage = "Variable(s) missing in command VCA+ "
        End If
    End Sub

    ''' <summary>
    ''' Same operand layout and stopping rule as fxVCAadd, but each element of the first array
    ''' becomes itself minus the matching element of the second.
    ''' </summary>
    Private Sub fxVCAsubt(ByVal tok As String)
        Dim loop_i, len, start1, start2, idx1, idx2, count As Integer
        Dim var1, var2 As String
        Dim el1, el2 As Double
        len = Fix(Stack(Z_STACK_REG))
        start2 = Fix(Stack(Y_STACK_REG))
        start2 = Math.Max(0, start2)
        start1 = Fix(Stack(X_STACK_REG))
        start1 = Math.Max(0, start1)
        Dim words() As String = tok.Split(New Char() {" "c})
        If words.GetUpperBound(0) > 1 Then
            var1 = words(1)
            var2 = words(2)
            idx1 = objVarArrs.FindVar(var1)
            idx2 = objVarArrs.FindVar(var2)
            If idx1 > 0 And idx2 > 0 Then
                Dim size1, size2 As Integer
                size1 = objVarArrs.GetArrSize(var1)
                size2 = objVarArrs.GetArrSize(var2)
                start1 = Math.Min(start1, size1)
                start2 = Math.Min(start2, size2)
                count = 0
                For loop_i = 0 To len - 1
                    count += 1
                    el1 = objVarArrs.QRecall(idx1, start1)
                    el2 = objVarArrs.QRecall(idx2, start2)
                    objVarArrs.QStore(idx1, start1, el1 - el2)
                    start1 += 1
                    start2 += 1
                    If start1 > size1 Or start2 > size2 Then
                        Enter(count)
                        Return
                    End If
                Next
                Enter(count)
            ElseIf idx1 = 0 And idx2 = 0 Then
                sErrMessage = "Variables " & words(1) & " and " & words(2) & " do not exist  in command VCA-"
            ElseIf idx1 > 0 And idx2 = 0 Then
                sErrMessage = "Variable " & words(2) & " does not exist  in command VCA-"
            ElseIf idx1 = 0 And idx2 > 0 Then
                sErrMessage = "Variable " & words(1) & " does not exist  in command VCA-"
            End If
        Else
            sErrMessage = "Variable(s) missing in command VCA-"
        End If
    End Sub

    ''' <summary>
    ''' Same operand layout and stopping rule as fxVCAadd, but multiplies the first array in place
    ''' by the second, element by element.
    ''' </summary>
    Private Sub fxVCAmult(ByVal tok As String)
        Dim loop_i, len, start1, start2, idx1, idx2, count As Integer
        Dim var1, var2 As String
        Dim el1, el2 As Double
        len = Fix(Stack(Z_STACK_REG))
        start2 = Fix(Stack(Y_STACK_REG))
        start2 = Math.Max(0, start2)
        start1 = Fix(Stack(X_STACK_REG))
        start1 = Math.Max(0, start1)
        Dim words() As String = tok.Split(New Char() {" "c})
        If words.GetUpperBound(0) > 1 Then
            var1 = words(1)
            var2 = words(2)
            idx1 = objVarArrs.FindVar(var1)
            idx2 = objVarArrs.FindVar(var2)
            If idx1 > 0 And idx2 > 0 Then
                Dim size1, size2 As Integer
                size1 = objVarArrs.GetArrSize(var1)
                size2 = objVarArrs.GetArrSize(var2)
                start1 = Math.Min(start1, size1)
                start2 = Math.Min(start2, size2)
                count = 0
                For loop_i = 0 To len - 1
                    count += 1
                    el1 = objVarArrs.QRecall(idx1, start1)
                    el2 = objVarArrs.QRecall(idx2, start2)
                    objVarArrs.QStore(idx1, start1, el1 * el2)
                    start1 += 1
                    start2 += 1
                    If start1 > size1 Or start2 > size2 Then
                        Enter(count)
                        Return
                    End If
                Next
                Enter(count)
            ElseIf idx1 = 0 And idx2 = 0 Then
                sErrMessage = "Variables " & words(1) & " and " & words(2) & " do not exist in command VCA*"
            ElseIf idx1 > 0 And idx2 = 0 Then
                sErrMessage = "Variable " & words(2) & " does not exist  in command VCA*"
            ElseIf idx1 = 0 And idx2 > 0 Then
                sErrMessage = "Variable " & words(1) & " does not exist  in command VCA*"
            End If
        Else
            sErrMessage = "Variable(s) missing  in command VCA*"
        End If
    End Sub

    ''' <summary>
    ''' Same operand layout as fxVCAadd, dividing the first array in place by the second.
    ''' </summary>
    Private Sub fxVCAdiv(ByVal tok As String)
        Dim loop_i, len, start1, start2, idx1, idx2, count As Integer
        Dim var1, var2 As String
        Dim el1, el2 As Double
        len = Fix(Stack(Z_STACK_REG))
        start2 = Fix(Stack(Y_STACK_REG))
        start2 = Math.Max(0, start2)
        start1 = Fix(Stack(X_STACK_REG))
        start1 = Math.Max(0, start1)
        Dim words() As String = tok.Split(New Char() {" "c})
        If words.GetUpperBound(0) > 1 Then
            var1 = words(1)
            var2 = words(2)
            idx1 = objVarArrs.FindVar(var1)
            idx2 = objVarArrs.FindVar(var2)
            If idx1 > 0 And idx2 > 0 Then
                Dim size1, size2 As Integer
                size1 = objVarArrs.GetArrSize(var1)
                size2 = objVarArrs.GetArrSize(var2)
                start1 = Math.Min(start1, size1)
                start2 = Math.Min(start2, size2)
                count = 0
                For loop_i = 0 To len - 1
                    count += 1
                    el1 = objVarArrs.QRecall(idx1, start1)
                    el2 = objVarArrs.QRecall(idx2, start2)
                    ' A zero divisor stores HIGHEST_VAL in that element and the loop carries on,
                    ' so one zero does not stop the whole operation.
                    If el2 <> 0 Then
                        objVarArrs.QStore(idx1, start1, el1 / el2)
                    Else
                        objVarArrs.QStore(idx1, start1, HIGHEST_VAL)
                    End If
                    start1 += 1
                    start2 += 1
                    If start1 > size1 Or start2 > size2 Then
                        Enter(count)
                        Return
                    End If
                Next
                Enter(count)
            ElseIf idx1 = 0 And idx2 = 0 Then
                sErrMessage = "Variables " & words(1) & " and " & words(2) & " do not exist in command VCA/"
            ElseIf idx1 > 0 And idx2 = 0 Then
                sErrMessage = "Variable " & words(2) & " does not exist  in command VCA/"
            ElseIf idx1 = 0 And idx2 > 0 Then
                sErrMessage = "Variable " & words(1) & " does not exist  in command VCA/"
            End If
        Else
            sErrMessage = "Variable(s) missing  in command VCA/"
        End If
    End Sub

    ''' <summary>
    ''' Adds the scalar in X to a run of elements of the array named by words(1). Z holds the count
    ''' and Y the start index. The number of elements changed is pushed.
    ''' </summary>
    Private Sub fxVCASadd(ByVal tok As String)
        Dim loop_i, len, start, idx, size, count As Integer
        Dim var1 As String
        Dim el, val As Double
        len = Fix(Stack(Z_STACK_REG))
        start = Fix(Stack(Y_STACK_REG))
        val = Stack(X_STACK_REG)
        start = Math.Max(0, start)
        Dim words() As String = tok.Split(New Char() {" "c})
        ' Only one name is needed here, so an upper bound of 1 is enough.
        If words.GetUpperBound(0) > 0 Then
            var1 = words(1)
            idx = objVarArrs.FindVar(var1)
            If idx > 0 Then
                size = objVarArrs.GetArrSize(var1)
                start = Math.Min(start, size)
                count = 0
                For loop_i = 0 To len - 1
                    count += 1
                    el = objVarArrs.QRecall(idx, start)
                    objVarArrs.QStore(idx, start, el + val)
                    start += 1
                    ' Example: size 10, start 9, len 4 changes indices 9 and 10, then start
                    ' becomes 11 and Enter(2) is pushed.
                    If start > size Then
                        Enter(count)
                        Return
                    End If
                Next
                Enter(count)
            ElseIf idx = 0 Then
                sErrMessage = "Variable " & words(1) & " does not exist  in command VCAS+"
            End If
        Else
            sErrMessage = "Variable(s) missing in command VCAS+ "
        End If
    End Sub

    ''' <summary>
    ''' Same layout as fxVCASadd, but subtracts X from each element (element minus scalar).
    ''' </summary>
    Private Sub fxVCASsubt(ByVal tok As String)
        Dim loop_i, len, start, idx, size, count As Integer
        Dim var1 As String
        Dim el, val As Double
        len = Fix(Stack(Z_STACK_REG))
        start = Fix(Stack(Y_STACK_REG))
        val = Stack(X_STACK_REG)
        start = Math.Max(0, start)
        Dim words() As String = tok.Split(New Char() {" "c})
        If words.GetUpperBound(0) > 0 Then
            var1 = words(1)
            idx = objVarArrs.FindVar(var1)
            If idx > 0 Then
                size = objVarArrs.GetArrSize(var1)
                start = Math.Min(start, size)
                count = 0
                For loop_i = 0 To len - 1
                    count += 1
                    el = objVarArrs.QRecall(idx, start)
                    objVarArrs.QStore(idx, start, el - val)
                    start += 1
                    If start > size Then
                        Enter(count)
                        Return
                    End If
                Next
                Enter(count)
            ElseIf idx = 0 Then
                sErrMessage = "Variable " & words(1) & " does not exist  in command VCAS-"
            End If
        Else
            sErrMessage = "Variable(s) missing in command VCAS-"
        End If
    End Sub

    ''' <summary>
    ''' Reversed subtraction: each element becomes the scalar in X minus the element. With X = 10
    ''' and an element of 3, the element becomes 7.
    ''' </summary>
    Private Sub fxVCASAsubt(ByVal tok As String)
        Dim loop_i, len, start, idx, size, count As Integer
        Dim var1 As String
        Dim el, val As Double
        len = Fix(Stack(Z_STACK_REG))
        start = Fix(Stack(Y_STACK_REG))
        val = Stack(X_STACK_REG)
        start = Math.Max(0, start)
        Dim words() As String = tok.Split(New Char() {" "c})
        If words.GetUpperBound(0) > 0 Then
            var1 = words(1)
            idx = objVarArrs.FindVar(var1)
            If idx > 0 Then
                size = objVarArrs.GetArrSize(var1)
                start = Math.Min(start, size)
                count = 0
                For loop_i = 0 To len - 1
                    count += 1
                    el = objVarArrs.QRecall(idx, start)
                    objVarArrs.QStore(idx, start, val - el)
                    start += 1
                    If start > size Then
                        Enter(count)
                        Return
                    End If
                Next
                Enter(count)
            ElseIf idx = 0 Then
                sErrMessage = "Variable " & words(1) & " does not exist  in command VCASA-"
            End If
        Else
            sErrMessage = "Variable(s) missing in command VCASA-"
        End If
    End Sub

    ''' <summary>
    ''' Same layout as fxVCASadd, multiplying each element by the scalar in X.
    ''' </summary>
    Private Sub fxVCASmult(ByVal tok As String)
        Dim loop_i, len, start, idx, size, count As Integer
        Dim var1 As String
        Dim el, val As Double
        len = Fix(Stack(Z_STACK_REG))
        start = Fix(Stack(Y_STACK_REG))
        val = Stack(X_STACK_REG)
        start = Math.Max(0, start)
        Dim words() As String = tok.Split(New Char() {" "c})
        If words.GetUpperBound(0) > 0 Then
            var1 = words(1)
            idx = objVarArrs.FindVar(var1)
            If idx > 0 Then
                size = objVarArrs.GetArrSize(var1)
                start = Math.Min(start, size)
                count = 0
                For loop_i = 0 To len - 1
                    count += 1
                    el = objVarArrs.QRecall(idx, start)
                    objVarArrs.QStore(idx, start, el * val)
                    start += 1
                    If start > size Then
                        Enter(count)
                        Return
                    End If
                Next
                Enter(count)
            ElseIf idx = 0 Then
                sErrMessage = "Variable " & words(1) & " does not exist  in command VCAS*"
            End If
        Else
            sErrMessage = "Variable(s) missing in command VCAS*"
        End If
    End Sub

    ''' <summary>
    ''' Divides each element by the scalar in X. When X is zero, every element in the range is set
    ''' to HIGHEST_VAL.
    ''' </summary>
    Private Sub fxVCASdiv(ByVal tok As String)
        Dim loop_i, len, start, idx, size, count As Integer
        Dim var1 As String
        Dim el, val As Double
        len = Fix(Stack(Z_STACK_REG))
        start = Fix(Stack(Y_STACK_REG))
        val = Stack(X_STACK_REG)
        start = Math.Max(0, start)
        Dim words() As String = tok.Split(New Char() {" "c})
        If words.GetUpperBound(0) > 0 Then
            var1 = words(1)
            idx = objVarArrs.FindVar(var1)
            If idx > 0 Then
                size = objVarArrs.GetArrSize(var1)
                start = Math.Min(start, size)
                count = 0
                For loop_i = 0 To len - 1
                    count += 1
                    el = objVarArrs.QRecall(idx, start)
                    If val <> 0 Then
                        objVarArrs.QStore(idx, start, el / val)
                    Else
                        objVarArrs.QStore(idx, start, HIGHEST_VAL)
                    End If
                    start += 1
                    If start > size Then
                        Enter(count)
                        Return
                    End If
                Next
                Enter(count)
            ElseIf idx = 0 Then
                sErrMessage = "Variable " & words(1) & " does not exist  in command VCAS/"
            End If
        Else
            sErrMessage = "Variable(s) missing in command VCAS/"
        End If
    End Sub

    ''' <summary>
    ''' Reversed division: each element becomes X divided by the element. Zero elements become
    ''' HIGHEST_VAL, so with X = 6 the run 2, 0, 3 becomes 3, HIGHEST_VAL, 2.
    ''' </summary>
    Private Sub fxVCASAdiv(ByVal tok As String)
        Dim loop_i, len, start, idx, size, count As Integer
        Dim var1 As String
        Dim el, val As Double
        len = Fix(Stack(Z_STACK_REG))
        start = Fix(Stack(Y_STACK_REG))
        val = Stack(X_STACK_REG)
        start = Math.Max(0, start)
        Dim words() As String = tok.Split(New Char() {" "c})
        If words.GetUpperBound(0) > 0 Then
            var1 = words(1)
            idx = objVarArrs.FindVar(var1)
            If idx > 0 Then
                size = objVarArrs.GetArrSize(var1)
                start = Math.Min(start, size)
                count = 0
                For loop_i = 0 To len - 1
                    count += 1
                    el = objVarArrs.QRecall(idx, start)
                    If el <> 0 Then
                        objVarArrs.QStore(idx, start, val / el)
                    Else
                        objVarArrs.QStore(idx, start, HIGHEST_VAL)
                    End If
                    start += 1
                    If start > size Then
                        Enter(count)
                        Return
                    End If
                Next
                Enter(count)
            ElseIf idx = 0 Then
                sErrMessage = "Variable " & words(1) & " does not exist  in command VCASA/"
            End If
        Else
            sErrMessage = "Variable(s) missing in command VCASA/"
        End If
    End Sub

    ''' <summary>
    ''' Applies the expression held in the Alpha register to each element of an array. Y holds the
    ''' count and X the start index. Each element is pushed with Enter, Calc evaluates Alpha, and
    ''' the result is written back.
    ''' </summary>
    Private Sub fxVCAfx(ByVal tok As String)
        Dim loop_i, len, start, idx, size, count As Integer
        Dim var1 As String
        Dim el As Double
        len = Fix(Stack(Y_STACK_REG))
        start = Fix(Stack(X_STACK_REG))
        start = Math.Max(0, start)
        Dim words() As String = tok.Split(New Char() {" "c})
        ' Both a name and a non-blank Alpha expression are needed; the Else branch reports which
        ' one is absent.
        If words.GetUpperBound(0) > 0 And Alpha.Trim.Length > 0 Then
            var1 = words(1)
            idx = objVarArrs.FindVar(var1)
            If idx > 0 Then
                size = objVarArrs.GetArrSize(var1)
                start = Math.Min(start, size)
                count = 0
                For loop_i = 0 To len - 1
                    count += 1
                    el = objVarArrs.QRecall(idx, start)
                    Enter(el)
                    Try
                        el = Calc(Alpha)
                        ' Calc reports failures through sErrMessage. The message is cleared here
                        ' so the error stays with this element and the next one is still
                        ' evaluated.
                        If sErrMessage.Length = 0 Then
                            objVarArrs.QStore(idx, start, el)
                        Else
                            sErrMessage = ""
                            Console.WriteLine("Runtime error in command VCAfx.")
                            objVarArrs.QStore(idx, start, HIGHEST_VAL)
                        End If
                    Catch
                        Console.WriteLine("Runtime error in command VCAfx.")
                        objVarArrs.QStore(idx, start, HIGHEST_VAL)
                    End Try
                    start += 1
                    If start > size Then
                        Enter(count)
                        Return
                    End If
                Next
                Enter(count)
            ElseIf idx = 0 Then
                sErrMessage = "Variable " & words(1) & " does not exist  in command VCAfx"
            End If
        Else
            If Alpha.Trim.Length = 0 Then
                sErrMessage = "Alpha register is empty in command VCAfx"
            Else
                sErrMessage = "Variable(s) missing in command VCAfx"
            End If
        End If
    End Sub
    ''' <summary>
    ''' Prints a range of memory registers encoded in X as low.high. The integer part is the low
    ''' register and the fractional part times SCALE, truncated, is the high register.
    ''' </summary>
    Private Sub ViewMemRegisters()
        Dim low, high, Loop_i As Double
        ' Decimal keeps the fraction exact when the integer part is subtracted, so the high bound
        ' is not thrown off by binary rounding before scaling.
        Dim ReadFltPart As Decimal = Stack(X_STACK_REG)
        Dim ReadIntPart As Decimal = Fix(ReadFltPart)
        ReadFltPart -= ReadIntPart
        low = ReadIntPart
        high = Fix(SCALE * ReadFltPart)
        ' Reversed bounds are swapped, then clamped to 0..MAX_MEM, so any X value prints a valid
        ' range.
        If low > high Then
            Loop_i = low
            low = high
            high = Loop_i
        End If
        If low < 0 Then low = 0
        If high > MAX_MEM Then high = MAX_MEM
        For Loop_i = low To high
            Console.WriteLine("Mem({0}) = {1}", Loop_i, Output(GetMem(Loop_i), ""))
        Next
    End Sub

    ''' <summary>
    ''' Copies memory registers X through Y into the array variable, starting at array index Z. It
    ''' stops when the array is full and pushes how many values were copied.
    ''' </summary>
    Protected Sub Mem2ArrVar(ByVal varName As String)
        varName = varName.ToUpper
        Dim idx, loop_i, low, high, start As Integer
        idx = objVarArrs.FindVar(varName)
        low = Fix(Stack(X_STACK_REG))
        high = Fix(Stack(Y_STACK_REG))
        start = Fix(Stack(Z_STACK_REG))
        ' An unknown array pushes 0 along with the error, so a count is always on the stack
        ' afterwards.
        If idx < 1 Then
            sErrMessage = "Invalid named variable In Mem2ArrVar"
            Enter(0)
            Return
        End If
        If low < 0 Then low = 0
        If high > MAX_MEM Then high = MAX_MEM
        ' idx was only needed to check that the name exists; from here on it is the array write
        ' position.
        idx = start
        Dim size As Integer = objVarArrs.GetSize(varName)
        For loop_i = low To high
            objVarArrs.Store(varName, idx, GetMem(loop_i))
            idx += 1
            If idx > size Then Exit For
        Next
        ' idx - start is the number stored. Example: start 2, registers 5 to 7 and a large enough
        ' array give idx 5, so 3 is pushed.
        Enter(idx - start)
    End Sub

    ''' <summary>
    ''' Copies array elements starting at index Z into memory registers X through Y and pushes how
    ''' many were copied. Bounds given in reverse order are swapped first.
    ''' </summary>
    Protected Sub ArrVar2Mem(ByVal varName As String)
        varName = varName.ToUpper
        Dim idx, loop_i, low, high, start As Integer
        idx = objVarArrs.FindVar(varName)
        If idx < 1 Then
            sErrMessage = "Invalid named variable In ArrVar2Mem"
            Enter(0)
            Return
        End If
        low = Fix(Stack(X_STACK_REG))
        high = Fix(Stack(Y_STACK_REG))
        start = Fix(Stack(Z_STACK_REG))
        If low > high Then
            loop_i = low
            low = high
            high = loop_i
        End If
        If low < 0 Then low = 0
        If high > MAX_MEM Then high = MAX_MEM
        idx = start
        Dim size As Integer = objVarArrs.GetSize(varName)
        For loop_i = low To high
            SetMem(loop_i, objVarArrs.Recall(varName, idx))
            idx += 1
            ' Copying ends when the array runs out, even if registers remain in the range.
            If idx > size Then Exit For
        Next
        Enter(idx - start)
    End Sub

    ''' <summary>
    ''' Loads numbers from a text file into memory registers starting at the address in X, then
    ''' pushes how many were loaded. A line may hold one number or several separated by commas, and
    ''' fields that are not numeric are skipped without counting.
    ''' </summary>
    Public Sub ReadMem(ByVal sFilename As String)
        If My.Computer.FileSystem.FileExists(sFilename) Then
            Dim address, loop_i, loop_k, count As Integer
            Dim sInput As String
            Dim array_input() As String
            Dim oSR As New StreamReader(sFilename)
            address = Fix(Stack(X_STACK_REG))
            count = 0
            Try
                While oSR.EndOfStream = False
                    sInput = oSR.ReadLine.Trim
                    If sInput.Length > 0 Then
                        ' A line without a comma is taken as one value; a non-numeric line is
                        ' silently ignored.
                        If sInput.IndexOf(",") < 0 Then
                            If IsNumeric(sInput) Then
                                SetMem(address, ParseDbl(sInput))
                                address += 1
                                count += 1
                            End If
                        Else
                            array_input = sInput.Split(","c)
                            loop_k = array_input.GetUpperBound(0) + 1
                            For loop_i = 0 To loop_k - 1
                                ' When a comma field would land above MAX_MEM, the rest of the
                                ' file is dropped and the count so far is still pushed.
                                If address <= MAX_MEM Then
                                    If IsNumeric(array_input(loop_i)) Then
                                        SetMem(address, ParseDbl(array_input(loop_i).Trim))
                                        address += 1
                                        count += 1
                                    End If
                                Else
                                    Console.WriteLine("Extra input data In ReadMem is ignored.")
                                    Exit While
                                End If
                            Next loop_i
                        End If
                    End If
                End While
                oSR.Close()
                Enter(count)
            Catch
                oSR.Close()
                sErrMessage = "Error reading numbers from file " & sFilename & " In READMEM command"

            End Try
        Else
            sErrMessage = "Cannot open file " & sFilename & " In READMEM command"
        End If
    End Sub

    ''' <summary>
    ''' Writes memory registers to a text file, Z values per line separated by commas. X holds the
    ''' first address and Y the number of values; the number written is pushed.
    ''' </summary>
    Public Sub WriteMem(ByVal sFilename As String)
        Try
            Dim address, loop_j, loop_k, count, group As Integer
            Dim oSW As New StreamWriter(sFilename)
            ' Absolute values are used, so negative stack entries still give a usable address,
            ' count and group size; a group of 0 becomes 1.
            address = Math.Abs(Fix(Stack(X_STACK_REG)))
            count = Math.Abs(Fix(Stack(Y_STACK_REG)))
            group = Math.Abs(Fix(Stack(Z_STACK_REG)))
            group = Math.Max(1, group)
            loop_k = 0
            loop_j = 1
            While count > 0
                If address <= MAX_MEM Then
                    ' loop_j is the position within the current line. Example: group 3 and count 7
                    ' write "a,b,c" and "d,e,f" as lines, then "g," with no line ending.
                    If loop_j < group Then
                        oSW.Write(GetMem(address) & ",")
                        loop_j += 1
                    Else
                        oSW.WriteLine(CStr(GetMem(address)))
                        loop_j = 1
                    End If
                    address += 1
                    loop_k += 1
                    count -= 1
                Else
                    Console.WriteLine("Reached maximum memory register index in WriteMem.")
                    Exit While
                End If
            End While
            oSW.Close()
            Enter(loop_k)
        Catch
            sErrMessage = "Cannot open file " & sFilename & " In WRITEMEM command"
        End Try
    End Sub
    ''' <summary>
    ''' Swaps the case of ASCII letters only. Other characters, accented letters included, are
    ''' copied unchanged. The argument is not modified even though it is passed ByRef.
    ''' </summary>
    Private Function SwapCase(ByRef s As String) As String
        Dim len, loop_i As Integer
        Dim ch As String
        len = s.Length
        Dim result As String = ""
        For loop_i = 0 To len - 1
            ch = s.Substring(loop_i, 1)
            If ch >= "A" And ch <= "Z" Then
                result += ch.ToLower
            ElseIf ch >= "a" And ch <= "z" Then
                result += ch.ToUpper
            Else
                result += ch
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Saves all flags into a text variable as a string of MAX_FLAGS + 1 characters, "1" for set
    ''' and "0" for clear, with flag 0 first.
    ''' </summary>
    Private Sub fxStoreFlags(ByVal sVarname As String)
        Dim flags1 As String
        Dim Loop_i As Integer
        Dim SaveAlpha As String = Alpha
        flags1 = ""
        For Loop_i = 0 To MAX_FLAGS
            flags1 &= If(Flags(Loop_i), "1", "0")
        Next
        ' StoAlphaVarValue always stores whatever is in Alpha, so the flag string is placed there
        ' briefly and the user's Alpha is restored afterwards.
        Alpha = flags1
        StoAlphaVarValue(sVarname)
        Alpha = SaveAlpha
    End Sub

    ''' <summary>
    ''' Restores every flag from a text variable written by fxStoreFlags. A character "1" sets a
    ''' flag and any other character clears it.
    ''' </summary>
    Private Sub fxRecallFlags(ByVal sVarname As String)
        Dim flags2 As String
        Dim Loop_i As Integer
        Dim SaveAlpha As String = Alpha
        RclAlphaVarValue(sVarname)
        ' A missing variable sets the error and leaves Alpha as it was, so no flag changes.
        If sErrMessage.Length > 0 Then Return
        flags2 = Alpha
        For Loop_i = 0 To MAX_FLAGS
            ' The string must be at least MAX_FLAGS + 1 characters long, as fxStoreFlags writes
            ' it; a shorter one makes Substring throw.
            Flags(Loop_i) = flags2.Substring(Loop_i, 1) = "1"
        Next
        Alpha = SaveAlpha
    End Sub
    ''' <summary>
    ''' Lists the program labels with their 1-based positions, the same numbering FindLbl uses when
    ''' it reports a found label.
    ''' </summary>
    Public Sub ShowLabels()
        Dim Loop_i As Integer
        For Loop_i = 1 To LblsCount
            Console.WriteLine(Loop_i & "  " & sLbls(Loop_i))
        Next
    End Sub
End Class 'ProgRPNCalc
