Partial Public Class ProgRPNCalc
    Inherits RPNCalc

    ''' <summary>
    ''' Runs one trimmed program line. Each command is matched by prefix in a single If chain, so a
    ''' longer prefix must be tested before any shorter prefix it starts with. Most failures are
    ''' reported through sErrMessage rather than thrown, and execution then moves on to the next
    ''' line.
    ''' </summary>
    Private Sub ExecPrgmLine(tok As String) 'note: tok is already trimmed 
        Dim i, j, k, AlphaLen, LastDoubleQuote As Integer
        Dim x, y As Double
        Dim sArg, s1, s2 As String
        Dim sResults() As String
        ' Every branch that jumps sets this to False so that the final increment is skipped. Test
        ' branches leave it True and add to PrgmPtr instead, so a skip of 1 passes over exactly
        ' one line.
        bUpdatePrgmPtr = True
        ' This check must stay ahead of the comment branch, because tok(0) there would fail on an
        ' empty string.
        If tok.Trim = "" Then
            'empty line, nothing to execute
        ElseIf tok.StartsWith("GTOIND") Then
            'GTO instructions
            'GTOIND nn
            sArg = tok.Substring(6).Trim
            Try
                ' The argument names a memory register. The value stored in that register is the
                ' label number. Any exception from parsing or reading the register ends up in the
                ' Catch as a generic GTOIND error.
                i = ParseInt(sArg) 'Memory register address holding a label
                i = GetMem(i)
                ' The range test is applied to the label number read from the register, not to the
                ' register address that was typed.
                If i >= 0 And i <= MAX_MEM Then
                    i = FindLbl(i)
                    ' A result above 0 means the label was found. In that case the jump replaces
                    ' the normal advance.
                    If i > 0 Then
                        PrgmPtr = LblsIndex(i) 'jump to line after the label
                        bUpdatePrgmPtr = False
                    Else
                        sErrMessage = "Label Not found In GTOIND command"
                    End If
                Else
                    sErrMessage = "Invalid indirection register In GTOIND command"
                End If
            Catch
                'invalid label
                sErrMessage = "Error In GTOIND command"
            End Try
        ElseIf tok.StartsWith("GTO") Then
            'GTOnn, GTO nn or GTOlabelname
            'assume that the instruction is GTO_labelname
            sArg = tok.Substring(3).Trim
            'ALTERNATIVELY
            ''GTO_nn  where nn=0...MAX_LABELS
            ''                nn = actual label name (string of at most 4 characters )
            i = FindLbl(sArg)
            PrgmPtr = LblsIndex(i) 'jump to line after the label
            bUpdatePrgmPtr = False
        ElseIf tok.StartsWith("GSBIND") Then
            'GSBIND nn
            sArg = tok.Substring(6).Trim
            Try
                i = ParseInt(sArg) 'Memory register address holding a label
                i = GetMem(i)
                If i >= 0 And i <= MAX_MEM Then
                    i = FindLbl(i)
                    If i > 0 Then
                        ' Each subroutine depth owns one local-variable set, and LSTO and LRCL
                        ' address it by RtnCount. Going deeper than any earlier call adds a new
                        ' set. Returning to a depth already used clears that set and resizes it to
                        ' INIT_MAX_LOCAL_VARS entries, so locals left by an earlier call at this
                        ' depth are not seen.
                        RtnCount += 1
                        If RtnCount > NumLocalVars Then
                            objLocalVars.AddVar(RtnCount, INIT_MAX_LOCAL_VARS)
                            NumLocalVars += 1
                        Else
                            objLocalVars.Reset(RtnCount)
                            objLocalVars.Resize(RtnCount, INIT_MAX_LOCAL_VARS)
                        End If
                        ' The return address is the line after this call, so RTN resumes there and
                        ' not on the call itself.
                        RtnPtrs(RtnCount) = PrgmPtr + 1
                        ' A subroutine call lands one line past LblsIndex(i), while GTO lands on
                        ' LblsIndex(i) itself.
                        PrgmPtr = LblsIndex(i) + 1

                        bUpdatePrgmPtr = False
                    Else
                        sErrMessage = "Label Not found In GSBIND command"
                    End If
                Else
                    sErrMessage = "Invalid indirection register In GSBIND command"
                End If
            Catch
                'invalid label
                sErrMessage = "Error In GSBIND command"
            End Try
        ElseIf tok.StartsWith("GSB") Then
            'GSBnn,  GSB nn, GOSUBnn or GOSUBlabelname
            'assume that the instruction is GOSUBlabelname
            sArg = tok.Substring(3).Trim
            'ALTERNATIVE
            ''GOSUB_nn  where nn=0...MAX_LABELS
            ''                nn = actual label name (string of at most 4 characters )
            i = FindLbl(sArg)
            RtnCount += 1
            ' This stores the same return address as GSBIND, but objLocalVars is not touched here.
            RtnPtrs(RtnCount) = PrgmPtr + 1
            PrgmPtr = LblsIndex(i) + 1
            bUpdatePrgmPtr = False
        ElseIf tok = "RTN" Then
            ' With no pending return address, RTN ends the program in the same way as END.
            If RtnCount > 0 Then
                ' The stored line is used exactly as saved, because bUpdatePrgmPtr is cleared
                ' below.
                PrgmPtr = RtnPtrs(RtnCount)
                RtnCount -= 1
                bUpdatePrgmPtr = False
            Else
                bStop = True
            End If
        ElseIf tok.StartsWith("XEQ") Then
            'XEQ [actual name of a program | actual name of a text variable having ag program name]
            'alternatively:  XEQ_[actual name of a program | actual name of a text variable having ag program name]"
            sArg = tok.Substring(3).Trim
            ' Alpha is saved before RclAlphaVarValue and ExecAlphaSub run, and it is put back once
            ' ExecAlphaSub returns. Whatever the called routine leaves in Alpha is discarded. With
            ' no name after XEQ, the current Alpha is what ExecAlphaSub sees.
            s1 = Alpha
            If sArg.Length > 0 Then RclAlphaVarValue(sArg)
            ExecAlphaSub()
            Alpha = s1
        ElseIf tok = "CLA" Then
            Alpha = ""
        ElseIf "!@#$%".IndexOf(tok(0)) > -1 Or tok.StartsWith("C ") Or tok.StartsWith("REM ") Then
            'comment found . comments are allowed only if they appear at the start of the line of code
        ElseIf tok.StartsWith("'") Or tok.StartsWith("""") Then
            ' A leading double quote is rewritten as a single quote so that both quote styles
            ' share the code below. One trailing quote of either kind is dropped. For example,
            ' 'HELLO' and "HELLO" both give Alpha = HELLO, and 'HELLO gives HELLO as well.
            If tok.StartsWith("""") Then tok = "'" & tok.Substring(1)
            Alpha = tok.Substring(1)
            i = Alpha.LastIndexOf("'")
            LastDoubleQuote = Alpha.LastIndexOf("""")
            AlphaLen = Alpha.Length
            If i = AlphaLen - 1 Or LastDoubleQuote = AlphaLen - 1 Then Alpha = Alpha.Substring(0, AlphaLen - 1)
        ElseIf tok.StartsWith("|-") Then
            ' This appends to Alpha instead of replacing it, and applies the same trailing-quote
            ' rule. With Alpha = "AB", the line |-CD' leaves "ABCD".
            Alpha &= tok.Substring(2)
            i = Alpha.LastIndexOf("'")
            LastDoubleQuote = Alpha.LastIndexOf("""")
            AlphaLen = Alpha.Length
            If i = AlphaLen - 1 Or LastDoubleQuote = AlphaLen - 1 Then Alpha = Alpha.Substring(0, AlphaLen - 1)
        ElseIf tok.StartsWith("VIEW") Then
            If tok = "VIEWX" Or tok = "VIEW" Then
                Console.WriteLine("X: " & Output(Stack(X_STACK_REG), ""))
            ElseIf tok = "VIEWY" Then
                Console.WriteLine("Y: " & Output(Stack(Y_STACK_REG), ""))
            ElseIf tok = "VIEWZ" Then
                Console.WriteLine("Z: " & Output(Stack(Z_STACK_REG), ""))
            ElseIf tok = "VIEWT" Then
                Console.WriteLine("T: " & Output(Stack(T_STACK_REG), ""))
            ElseIf tok.StartsWith("VIEWMEM") Then
                sArg = tok.Substring(7).Trim
                i = ParseInt(sArg)
                Console.WriteLine("Mem({0}) = {1}", i, Output(GetMem(i), ""))
            ElseIf tok = "VIEWREGS" Then
                ViewMemRegisters()
            ElseIf tok.StartsWith("VIEWVAR") Then
                'VIEWVAR t  [actual variable name, where t may have length = 0]
                'VIEWVAR_t  [actual variable name, where t may have length = 0]
                sArg = tok.Substring(7).Trim
                If sArg.Length = 0 Then sArg = Alpha
                Console.WriteLine("Var['{0}'] = {1}", sArg, Output(RclVarValue(sArg), ""))
            ElseIf tok.StartsWith("VIEWDT") Then 'VIEWDT name
                sArg = tok.Substring(6).Trim
                ViewDate(sArg)
            ElseIf tok.StartsWith("VIEWD") Then
                sArg = tok.Substring(5).Trim
                ViewDate(sArg)
            End If
        ElseIf tok.StartsWith("AVIEW") Then
            If tok.StartsWith("AVIEW2") Then 'AVIEW2 name
                sArg = tok.Substring(6).Trim
                If sArg.Length = 0 Then
                    Console.WriteLine(Alpha)
                Else
                    i = FindAlphaVar(sArg)
                    If i > 0 Then
                        sArg = AlphaVarsValues(i)
                        Console.WriteLine(sArg)
                    Else
                        Console.WriteLine("Missing text variable " & sArg)
                    End If
                End If
                Console.WriteLine("Press Enter to resume ...")
                sArg = Console.ReadLine
            Else
                'AVIEW name
                sArg = tok.Substring(5).Trim
                If sArg.Length = 0 Then
                    Console.WriteLine(Alpha)
                Else
                    i = FindAlphaVar(sArg)
                    If i > 0 Then
                        sArg = AlphaVarsValues(i)
                        Console.WriteLine(sArg)
                    Else
                        Console.WriteLine("Missing text variable " & sArg)
                    End If
                End If
            End If
        ElseIf tok.StartsWith("X") And EndsWith(tok, "Y?", i) Then 'X=Y?3  X=Y? makes sharp we want token i.e. tok.Substring(0, i))
            ' These tests follow the "do if true" rule. When the comparison holds, the next line
            ' runs. When it fails, lines are skipped.
            If tok.StartsWith("X=Y?") Then
                'X=Y?3, X=Y? makes sharp
                If Stack(X_STACK_REG) <> Stack(Y_STACK_REG) Then PrgmPtr += i 'jump i - 1 lines to the next test case            
            ElseIf tok.StartsWith("X!=Y?") OrElse tok.StartsWith("X<>Y?") Then
                'X!=Y?3, X<>Y?3, X!=Y? makes sharp, X<>Y? makes sharp
                If Stack(X_STACK_REG) = Stack(Y_STACK_REG) Then PrgmPtr += i 'jump i - 1 lines to the next test case            
            ElseIf tok.StartsWith("X>Y?") Then
                'X>Y?3 or X>Y? makes sharp
                If Stack(X_STACK_REG) <= Stack(Y_STACK_REG) Then PrgmPtr += i 'jump i - 1 lines to the next test case           
            ElseIf tok.StartsWith("X>=Y?") Then
                'X>=Y?3 or X>=Y? makes sharp
                If Stack(X_STACK_REG) < Stack(Y_STACK_REG) Then PrgmPtr += i 'jump i - 1 lines to the next test case           
            ElseIf tok.StartsWith("X<Y?") Then
                'X<Y?3 or X<Y? makes sharp
                If Stack(X_STACK_REG) >= Stack(Y_STACK_REG) Then PrgmPtr += i 'jump i - 1 lines to the next test case            
            ElseIf tok.StartsWith("X<=Y?") Then
                'X<=Y?3 or X<=Y? makes sharp
                If Stack(X_STACK_REG) > Stack(Y_STACK_REG) Then PrgmPtr += i 'jump i - 1 lines to the next test case 
            Else
                sErrMessage = "Invalid X_X?n test"
            End If
        ElseIf tok.StartsWith("X") And EndsWith(tok, "0?", i) Then 'x=0?3  X=0? makes sharp we want token i.e. tok.Substring(0, i))
            If tok.StartsWith("X=0?") Then
                'X=0?3, X=0? makes sharp
                If Stack(X_STACK_REG) <> 0 Then PrgmPtr += i 'jump i - 1 lines to the next test case
            ElseIf tok.StartsWith("X!=0?") OrElse tok.StartsWith("X<>0?") Then
                'X!=0?3, X<>0?3, X!=0? makes sharp, X<>0? makes sharp
                If Stack(X_STACK_REG) = 0 Then PrgmPtr += i 'jump i - 1 lines to the next test case
            ElseIf tok.StartsWith("X>0?") Then
                'X>0?3 or X>0? makes sharp
                If Stack(X_STACK_REG) <= 0 Then PrgmPtr += i 'jump i - 1 lines to the next test case
            ElseIf tok.StartsWith("X>=0?") Then
                'X>=0?3 or X>=0? makes sharp
                If Stack(X_STACK_REG) < 0 Then PrgmPtr += i 'jump i - 1 lines to the next test case               
            ElseIf tok.StartsWith("X<0?") Then
                'X<0?3 or X<0? makes sharp
                If Stack(X_STACK_REG) >= 0 Then PrgmPtr += i 'jump i - 1 lines to the next test case
            ElseIf tok.StartsWith("X<=0?") Then
                'X<=0?3 or X<=0? makes sharp
                If Stack(X_STACK_REG) > 0 Then PrgmPtr += i 'jump i - 1 lines to the next test case            
            Else
                sErrMessage = "Invalid X_0?n test"
            End If

        ElseIf tok.StartsWith("X?") Then
            If tok.StartsWith("X?=") Then 'X?=nn
                'compare contents of memory register indicated in nn with the X register
                sArg = tok.Substring(3).Trim 'X?=nn where nn=0 .. MAX_MEM
                i = ParseInt(sArg)
                If Stack(X_STACK_REG) <> GetMem(i) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("X?<>") OrElse tok.StartsWith("X?!=") Then
                'X?<>nn  reg(nn) contents <> X register value. nn=0 .. MAX_MEM
                'contents of memory register indicated in nn with the X register
                sArg = tok.Substring(4).Trim 'X?<>nn where nn=0..MAX_MEM
                i = ParseInt(sArg)
                If Stack(X_STACK_REG) = GetMem(i) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("X?>") AndAlso Not tok.StartsWith("X?>=") Then
                'X?>nn  X register value > reg(nn) contents. nn=0 .. MAX_MEM
                'contents of memory register indicated in nn with the X register
                sArg = tok.Substring(3).Trim 'X?>nn where nn=0..MAX_MEM
                i = ParseInt(sArg)               
                If Stack(X_STACK_REG) <= GetMem(i) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("X?>=") Then
                'X?>=nn  X register value >= reg(nn) contents. nn=0 .. MAX_MEM
                'contents of memory register indicated in nn with the X register
                sArg = tok.Substring(4).Trim 'X?>=nn where nn=0..MAX_MEM
                i = ParseInt(sArg)                
                If Stack(X_STACK_REG) < GetMem(i) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("X?<") AndAlso Not tok.StartsWith("X?<=") Then
                'X?<nn  X register value < reg(nn) contents. nn=0 .. MAX_MEM
                'contents of memory register indicated in nn with the X register
                sArg = tok.Substring(3).Trim 'X?<nn where nn=0..MAX_MEM
                i = ParseInt(sArg)                
                If Stack(X_STACK_REG) >= GetMem(i) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("X?<=") Then
                'X?<=nn  X register value <= reg(nn) contents. nn=0 .. MAX_MEM
                'contents of memory register indicated in nn with the X register
                sArg = tok.Substring(4).Trim 'X?<=nn where nn=0..MAX_MEM
                i = ParseInt(sArg)                
                If Stack(X_STACK_REG) > GetMem(i) Then PrgmPtr += 1 'jump 1 line to the next test case
            Else
                sErrMessage = "Invalid X? test"
            End If
        ElseIf tok.StartsWith("Y?") Then
            If tok.StartsWith("Y?=") Then
                'compare contents of memory register indicated in nn with the Y register
                sArg = tok.Substring(3).Trim 'Y?=nn where nn=0..MAX_MEM
                i = ParseInt(sArg)
                If Stack(Y_STACK_REG) <> GetMem(i) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("Y?<>") OrElse tok.StartsWith("Y?!=") Then
                'compare contents of memory register indicated in nn with the Y register
                sArg = tok.Substring(4).Trim 'Y?<>nn where nn=0..MAX_MEM
                i = ParseInt(sArg)
                If Stack(Y_STACK_REG) = GetMem(i) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("Y?>") AndAlso Not tok.StartsWith("Y?>=") Then
                'compare contents of memory register indicated in nn with the Y register
                sArg = tok.Substring(3).Trim 'Y?>nn where nn=0..MAX_MEM
                i = ParseInt(sArg)
                If Stack(Y_STACK_REG) <= GetMem(i) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("Y?>=") Then
                'compare contents of memory register indicated in nn with the Y register
                sArg = tok.Substring(4).Trim 'Y?>=nn where nn=0..MAX_MEM
                i = ParseInt(sArg)
                If Stack(Y_STACK_REG) < GetMem(i) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("Y?<") AndAlso Not tok.StartsWith("Y?<=") Then
                'compare contents of memory register indicated in nn with the Y register
                sArg = tok.Substring(3).Trim 'Y?<nn where nn=0..MAX_MEM
                i = ParseInt(sArg)
                If Stack(Y_STACK_REG) >= GetMem(i) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("Y?<=") Then
                'compare contents of memory register indicated in nn with the Y register
                sArg = tok.Substring(4).Trim 'Y?<=nn where nn=0..MAX_MEM
                i = ParseInt(sArg)
                If Stack(Y_STACK_REG) > GetMem(i) Then PrgmPtr += 1 'jump 1 line to the next test case
            Else
                sErrMessage = "Invalid Y? test"
            End If
        ElseIf tok.StartsWith("Z?") Then
            If tok.StartsWith("Z?=") Then
                'compare contents of memory register indicated in nn with the Z register
                sArg = tok.Substring(3).Trim
                i = ParseInt(sArg) 'Z?=nn
                If Stack(Z_STACK_REG) <> GetMem(i) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("Z?<>") OrElse tok.StartsWith("Z?!=") Then
                'compare contents of memory register indicated in nn with the Z register
                sArg = tok.Substring(4).Trim 'Z?<>nn where nn=0..MAX_MEM
                i = ParseInt(sArg) 
                If Stack(Z_STACK_REG) = GetMem(i) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("Z?>") AndAlso Not tok.StartsWith("Z?>=") Then
                'compare contents of memory register indicated in nn with the Z register
                sArg = tok.Substring(3).Trim 'Z?>nn where nn=0..MAX_MEM
                i = ParseInt(sArg) 
                If Stack(Z_STACK_REG) <= GetMem(i) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("Z?>=") Then
                'compare contents of memory register indicated in nn with the Z register
                sArg = tok.Substring(4).Trim 'Z?>=nn where nn=0..MAX_MEM
                i = ParseInt(sArg) 
                If Stack(Z_STACK_REG) < GetMem(i) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("Z?<") AndAlso Not tok.StartsWith("Z?<=") Then
                'compare contents of memory register indicated in nn with the Z register
                sArg = tok.Substring(3).Trim 'Z?<nn where nn=0..MAX_MEM
                i = ParseInt(sArg) 
                If Stack(Z_STACK_REG) >= GetMem(i) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("Z?<=") Then
                'compare contents of memory register indicated in nn with the Z register
                sArg = tok.Substring(4).Trim 'Z?<=nn where nn=0..MAX_MEM
                i = ParseInt(sArg) 
                If Stack(Z_STACK_REG) > GetMem(i) Then PrgmPtr += 1 'jump 1 line to the next test case
            Else
                sErrMessage = "Invalid Z? test"
            End If
        ElseIf tok.StartsWith("T?") Then
            If tok.StartsWith("T?=") Then
                'compare contents of memory register indicated in nn with the T register
                sArg = tok.Substring(3).Trim 'T?=nn where nn=0..MAX_MEM
                i = ParseInt(sArg) 
                If Stack(T_STACK_REG) <> GetMem(i) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("T?<>") OrElse tok.StartsWith("T?!=") Then
                'compare contents of memory register indicated in nn with the T register
                sArg = tok.Substring(4).Trim 'T?<>nn where nn=0..MAX_MEM
                i = ParseInt(sArg)
                If Stack(T_STACK_REG) = GetMem(i) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("T?>") AndAlso Not tok.StartsWith("T?>=") Then
                'compare contents of memory register indicated in nn with the T register
                sArg = tok.Substring(3).Trim 'T?>nn where nn=0..MAX_MEM
                i = ParseInt(sArg) 
                If Stack(T_STACK_REG) <= GetMem(i) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("T?>=") Then
                'compare contents of memory register indicated in nn with the T register
                sArg = tok.Substring(4).Trim 'T?>=nn where nn=0..MAX_MEM
                i = ParseInt(sArg) 
                If Stack(T_STACK_REG) < GetMem(i) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("T?<") AndAlso Not tok.StartsWith("T?<=") Then
                'compare contents of memory register indicated in nn with the T register
                sArg = tok.Substring(3).Trim 'T?<nn where nn=0..MAX_MEM
                i = ParseInt(sArg) 
                If Stack(T_STACK_REG) >= GetMem(i) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("T?<=") Then
                'compare contents of memory register indicated in nn with the T register
                sArg = tok.Substring(4).Trim 'T?<=nn where nn=0..MAX_MEM
                i = ParseInt(sArg) 
                If Stack(T_STACK_REG) > GetMem(i) Then PrgmPtr += 1 'jump 1 line to the next test case
            Else
                sErrMessage = "Invalid T? test"
            End If
        ElseIf tok.StartsWith("IS_") Then
            ' Each IS_ helper decides from its own inputs. A False result skips the next line.
            If tok = "IS_BETWEEN" Then
                'IS_BETWEEN mem_reg_a, mem_reg_b, mem_reg_c   When executing the command: exec A@x B@y; RPN equation 
                If Not IsBetween() Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok = "IS_WITHIN" Then
                'IS_WITHIN mem_reg_a, mem_reg_b, {x,y}
                If Not IsWithin() Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok = "IS_OUTSIDE" Then
                'IS_OUTSIDE mem_reg_a, mem_reg_b, {x,y}
                If Not IsOutside() Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok = "IS_WITHOUT" Then
                'IS_WITHOUT mem_reg_a, mem_reg_b, mem_reg_c
                If Not IsWithout() Then PrgmPtr += 1 'jump 1 line to the next test case
            Else
                sErrMessage = "Invalid IS_ test command"
            End If
        ElseIf tok.StartsWith("DSE") Then
            'Note: DSE nn and DSEIND nn  can be considered the same; since Mem register content (the value) returned by GetMe() can be 0 .. 99999, 100000 - 999999 etc
            'The returned valueis not restricted  0 .. MAX_MEM, so if you specify 123456789123, the returned value will still be accepted
            If tok.StartsWith("DSEIND41") Then
                sArg = tok.Substring(8).Trim
                ' Unlike the comparison tests, the DSE family skips when its helper returns True.
                If DseInd41(sArg) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("DSE41") Then
                sArg = tok.Substring(5).Trim
                If Dse41(sArg) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("DSEIND") Then
                sArg = tok.Substring(6).Trim
                If DseInd(sArg) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("DSE") Then
                sArg = tok.Substring(3).Trim
                If Dse(sArg) Then PrgmPtr += 1 'jump 1 line to the next test case                
            Else
                sErrMessage = "Invalid type Of DSE command"
            End If
        ElseIf tok.StartsWith("DSL") Then
            'Note: DSL nn and DSLIND nn  can be considered the same; since Mem register content (the value) returned by GetMe() can be 0 .. 99999, 100000 - 999999 etc
            'The returned valueis not restricted  0 .. MAX_MEM, so if you specify 123456789123, the returned value will still be accepted
            If tok.StartsWith("DSLIND41") Then
                sArg = tok.Substring(8).Trim
                If DslInd41(sArg) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("DSLIND") Then
                sArg = tok.Substring(6).Trim
                If DslInd(sArg) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("DSL41") Then
                sArg = tok.Substring(5).Trim
                If Dsl41(sArg) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("DSL") Then
                sArg = tok.Substring(3).Trim
                If Dsl(sArg) Then PrgmPtr += 1 'jump 1 line to the next test case                
            Else
                sErrMessage = "Invalid type Of DSL command"
            End If
        ElseIf tok.StartsWith("FOR") Then
            'ForNext loop
            'FORCL  recalls starting, stopping and step values of a ForNext loop from memory
            '       FORAL 2,3,4,5  ' the ALPHA register content  (2,3,4,5) x y z t 
            ' ALTERNATIVELY:
            '   FORCL 2,3,4,5  ' x y z t values
            If tok.StartsWith("FORCL") Then
                'FORCL variable  the loop control variable        
                sArg = tok.Substring(5).Trim
                If sArg.Length = 0 Then sArg = Alpha
                ' The value returned by ForRcl is entered onto the stack.
                Enter(ForRcl(sArg))
            ElseIf tok.StartsWith("FORSET") Then
                '   FORSETXY 10, 100, 1  x y z t values
                '   FORSETALPHA      'contents of Alpha stack  (10, 100, 1,*)
                sArg = tok.Substring(6).Trim ' variable
                If sArg.Length = 0 Then sArg = Alpha
                ' X, Y and Z are passed to ForSet in that order, and the stack is left unchanged.
                ForSet(sArg, Stack(X_STACK_REG), Stack(Y_STACK_REG), Stack(Z_STACK_REG))
            ElseIf tok.StartsWith("FOR") Then
                'FORACaseSensetiveUniqueVariableNAME   loop iteration
                sArg = tok.Substring(3).Trim
                If sArg.Length = 0 Then sArg = Alpha
                ' The loop body continues while ForLoop returns True. False skips one line.
                If Not ForLoop(sArg) Then PrgmPtr += 1 'jump 1 line to the next test case
            Else
                sErrMessage = "Invalid type Of FORxx command"
            End If
        ElseIf tok.StartsWith("ISG") Then
            'Note: ISG nn and ISGIND nn  can be considered the same; since Mem register content (the value) returned by GetMe() can be 0 .. 99999, 100000 - 999999 etc
            'The returned valueis not restricted  0 .. MAX_MEM, so if you specify 123456789123, the returned value will still be accepted
            If tok.StartsWith("ISGIND41") Then
                sArg = tok.Substring(8).Trim
                If IsgInd41(sArg) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("ISG41") Then
                sArg = tok.Substring(5).Trim
                If Isg41(sArg) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("ISGIND") Then
                sArg = tok.Substring(6).Trim
                If IsgInd(sArg) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("ISG") Then
                sArg = tok.Substring(3).Trim
                If Isg(sArg) Then PrgmPtr += 1 'jump 1 line to the next test case                
            Else
                sErrMessage = "Invalid type Of ISG command"
            End If
        ElseIf tok.StartsWith("FLIP") Then
            'FLIP n
            sArg = tok.Substring(4).Trim
            i = ParseInt(sArg)
            ' Both bounds are inclusive, so Flags must have at least MAX_FLAGS + 1 entries.
            If i >= 0 And i <= MAX_FLAGS Then
                Flags(i) = Not Flags(i)
            Else
                sErrMessage = "Invalid index In the FLIP command"
            End If
        ElseIf tok.StartsWith("JUMP") Then
            If tok = "JUMPX" Then
                ' Fix truncates toward zero. X = 2.7 gives 2, and X = -2.7 gives -2.
                i = Fix(Stack(X_STACK_REG))
                JumpSteps(i)
            ElseIf tok = "JUMPY" Then
                i = Fix(Stack(Y_STACK_REG))
                JumpSteps(i)
            ElseIf tok = "JUMPZ" Then
                i = Fix(Stack(Z_STACK_REG))
                JumpSteps(i)
            ElseIf tok = "JUMPT" Then
                i = Fix(Stack(T_STACK_REG))
                JumpSteps(i)
            ElseIf tok.StartsWith("JUMPIND") Then 
                'JUMPIND nn
                Try
                    sArg = tok.Substring(7).Trim
                    i = ParseInt(sArg)                    
                    ' The stored register value is passed on as the step count. Failures in
                    ' parsing or reading the register land in the Catch.
                    JumpSteps(GetMem(i))
                Catch
                    sErrMessage = "Error In the JUMPIND command"
                End Try
            Else
                'JUMP nn
                Try
                    sArg = tok.Substring(4).Trim
                    i = ParseInt(sArg)                    
                    JumpSteps(i)
                Catch
                    sErrMessage = "Error In the JUMP command"
                End Try
            End If
        ElseIf tok.StartsWith("FS?") And tok.IndexOf("IND") > 2 Then
            'FS?index_variable   flag number = index_variable
            'FS?IND index_variable
            'FS?C index_variable  'skips two lines if the flag is set; otherwise only one line is skipped. Meaning execute the next 2 rpn token lines, while deleting the rpn equation register 
            '   FS?S index_variable  same as FS and FS so it does not matter whether we use Set Or Clear to Set the flag
            If tok.StartsWith("FS?C IND") Then
                sArg = tok.Substring(8).Trim
                ' FS?C adds 2 instead of 1. Together with the final increment, this passes over
                ' two lines when the flag is not set.
                If Not IsFlagSetThenClear(sArg, True) Then PrgmPtr += 2 'jump 2 lines to the next test case
            ElseIf tok.StartsWith("FS?CIND") Then
                sArg = tok.Substring(7).Trim
                If Not IsFlagSetThenClear(sArg, True) Then PrgmPtr += 2 'jump 2 lines to the next test case
            ElseIf tok.StartsWith("FS?S IND") Then
                sArg = tok.Substring(8).Trim
                ' The other FS? forms skip a single line. The True argument tells the helper that
                ' sArg names the register holding the flag number.
                If Not IsFlagSetThenSet(sArg, True) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("FS?SIND") Then
                sArg = tok.Substring(7).Trim
                If Not IsFlagSetThenSet(sArg, True) Then PrgmPtr += 1 'jump 1 line to the next test case

            ElseIf tok.StartsWith("FS?FLIP IND") Then
                sArg = tok.Substring(11).Trim
                If Not IsFlagSetThenFlip(sArg, True) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("FS?FLIPIND") Then
                sArg = tok.Substring(10).Trim
                If Not IsFlagSetThenFlip(sArg, True) Then PrgmPtr += 1 'jump 1 line to the next test case

            ElseIf tok.StartsWith("FS? IND") Then
                sArg = tok.Substring(7).Trim
                If Not IsFlagSet(sArg, True) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("FS?IND") Then
                sArg = tok.Substring(6).Trim
                If Not IsFlagSet(sArg, True) Then PrgmPtr += 1 'jump 1 line to the next test case

            Else
                sErrMessage = "Invalid indirect flag Set test"
            End If
        ElseIf tok.StartsWith("FC?") And tok.IndexOf("IND") > 2 Then
            'FS?index_variable   flag number = index_variable
            'FS?IND index_variable
            'FS?S index_variable
            'FS?F index_variable  'skips two lines if the flag is set; otherwise only one line is skipped. Meaning execute the next 2 rpn token lines, while deleting the rpn equation register 
            If tok.StartsWith("FC?C IND") Then
                sArg = tok.Substring(8).Trim
                If Not IsFlagClearThenClear(sArg, True) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("FC?CIND") Then
                sArg = tok.Substring(7).Trim
                If Not IsFlagClearThenClear(sArg, True) Then PrgmPtr += 1 'jump 1 line to the next test case

            ElseIf tok.StartsWith("FC?S IND") Then
                sArg = tok.Substring(8).Trim
                If Not IsFlagClearThenSet(sArg, True) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("FC?SIND") Then
                sArg = tok.Substring(7).Trim
                If Not IsFlagClearThenSet(sArg, True) Then PrgmPtr += 1 'jump 1 line to the next test case

            ElseIf tok.StartsWith("FC?FLIP IND") Then
                sArg = tok.Substring(11).Trim
                If Not IsFlagClearThenFlip(sArg, True) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("FC?FLIPIND") Then
                sArg = tok.Substring(10).Trim
                If Not IsFlagClearThenFlip(sArg, True) Then PrgmPtr += 1 'jump 1 line to the next test case

            ElseIf tok.StartsWith("FC? IND") Then
                sArg = tok.Substring(7).Trim
                If Not IsFlagClear(sArg, True) Then PrgmPtr += 1 'jump 1 line to the next test case
            ElseIf tok.StartsWith("FC?IND") Then
                sArg = tok.Substring(6).Trim
                If Not IsFlagClear(sArg, True) Then PrgmPtr += 1 'jump 1 line to the next test case

            Else
                sErrMessage = "Invalid indirect flag clear test"
            End If
        ElseIf tok.StartsWith("FS?") Then
            'FS?index_variable   flag number = index_variable
            'FS?IND index_variable
            'FS?S index_variable
            'FS?F index_variable  'skips two lines if the flag is set; otherwise only one line is skipped. Meaning execute the next 2 rpn token lines, while deleting the rpn equation register 
            If tok.StartsWith("FS?C") Then
                ' FS?C is the only direct flag test that skips two lines. False as the second
                ' argument means sArg is the flag number itself.
                sArg = tok.Substring(4).Trim
                If Not IsFlagSetThenClear(sArg, False) Then PrgmPtr += 2 'jump 2 lines to the next test case
            ElseIf tok.StartsWith("FS?S") Then
                sArg = tok.Substring(4).Trim
                If Not IsFlagSetThenSet(sArg, False) Then PrgmPtr += 1 'jump 1 line to the next test case

            ElseIf tok.StartsWith("FS?FLIP") Then
                sArg = tok.Substring(7).Trim
                If Not IsFlagSetThenFlip(sArg, False) Then PrgmPtr += 1 'jump 1 line to the next test case

            ElseIf tok.StartsWith("FS?") Then
                sArg = tok.Substring(3).Trim
                If Not IsFlagSet(sArg, False) Then PrgmPtr += 1 'jump 1 line to the next test case
            Else
                sErrMessage = "Invalid Flag Set test"
            End If
        ElseIf tok.StartsWith("FC?") Then
            ' The FC? forms skip one line when the helper returns False, which includes FC?C.
            If tok.StartsWith("FC?C") Then
                sArg = tok.Substring(4).Trim
                If Not IsFlagClearThenClear(sArg, False) Then PrgmPtr += 1 'jump 1 line to the next test case

            ElseIf tok.StartsWith("FC?S") Then
                sArg = tok.Substring(4).Trim
                If Not IsFlagClearThenSet(sArg, False) Then PrgmPtr += 1 'jump 1 line to the next test case

            ElseIf tok.StartsWith("FC?FLIP") Then
                sArg = tok.Substring(7).Trim
                If Not IsFlagClearThenFlip(sArg, False) Then PrgmPtr += 1 'jump 1 line to the next test case

            ElseIf tok.StartsWith("FC?") Then
                sArg = tok.Substring(3).Trim
                If Not IsFlagClear(sArg, False) Then PrgmPtr += 1 'jump 1 line to the next test case
            Else
                sErrMessage = "Invalid flag clear test"
            End If
        ElseIf tok.StartsWith("GFTEST?") Then ' GFTEST?S and GFTEST?C, GFTEST?filpstate
            ' The X register contains the group of flags to test
            ' GotoNextLineIfFlagOrFlagGroupClearSkipNext n="X register content"  group size       
            ' GotoNextLineIfFlagOrFlagGroupClearSkipNext =group% number of flags to test
            '   if flags are set, continue otherwise jump to the next line
            'GotoNextLineIfFlagOrFlagGroupSetSkipNext n="X register content"  group size           
            'GotoNextLineIfFlagOrFlagGroupSetSkipNext =group number of flags to test  (<5)
            '   if flags are not set, continue otherwise jump to the next line
            If tok.StartsWith("GFTEST?S") Then
                ' The X register contains the group of flags to test
                ' GFTEST?S=group%  
                sArg = tok.Substring(8).Trim
                If sArg.Length = 0 Then sArg = Alpha
                If sArg.Length > 0 Then
                    ' Fix and Math.Abs are applied in this order, so the fraction is dropped
                    ' before the sign.
                    i = Math.Abs(Fix(Stack(X_STACK_REG)))
                    If Not fxGroupFlagTestSet(i, sArg) Then PrgmPtr += 1 'jump 1 line To the Next test case                    
                Else
                    sErrMessage = "Missing argument incommand  GFTEST?S"
                End If
            ElseIf tok.StartsWith("GFTEST?C") Then
                'GFTEST?C=group number of flags to test
                sArg = tok.Substring(8).Trim
                If sArg.Length = 0 Then sArg = Alpha
                If sArg.Length > 0 Then
                    i = Math.Abs(Fix(Stack(X_STACK_REG)))
                    If Not fxGroupFlagTestClear(i, sArg) Then PrgmPtr += 1 'jump 1 line To the Next test case
                Else
                    sErrMessage = "Missing argument incommand  GFTEST?C"
                End If
            ElseIf tok.StartsWith("GFTEST?FLIP") Then
                'GFTEST?FLIP=group number of flags to test
                sArg = tok.Substring("GFTEST?FLIP".Length).Trim
                If sArg.Length = 0 Then sArg = Alpha
                If sArg.Length > 0 Then
                    i = Math.Abs(Fix(Stack(X_STACK_REG)))
                    If Not fxGroupFlagTestFlip(i, sArg) Then PrgmPtr += 1 'jump 1 line To the Next test case
                Else
                    sErrMessage = "Missing argument incommand  GFTEST?FLIP"
                End If
            Else
                ' The X register contains the group of flags to test
                'GFTEST?group_number   group_number is the number of flags to test
                sArg = tok.Substring(7).Trim
                If sArg.Length = 0 Then sArg = Alpha
                If sArg.Length > 0 Then
                    i = Math.Abs(Fix(Stack(X_STACK_REG)))
                    If Not fxGroupFlagTest(i, sArg) Then PrgmPtr += 1 'jump 1 line To the Next test case
                Else
                    sErrMessage = "Missing argument incommand  GFTEST?"
                End If
            End If

        ElseIf tok.StartsWith("LBL") Then
            'do nothing just jump over it
        ElseIf tok = "PROMPT" Then
            ' Alpha is used as the prompt, with one trailing space added if missing. A numeric
            ' reply is entered onto the stack. Any other reply replaces Alpha.
            s1 = Alpha
            If Not s1.EndsWith(" ") Then s1 &= " "
            Console.Write(s1)
            s1 = Console.ReadLine
            If IsNumeric(s1) Then
                Enter(ParseDbl(s1))
            Else
                Alpha = s1
            End If
        ElseIf tok = "-X-" Then 'weird tokens 
            Console.WriteLine(Output(Stack(X_STACK_REG), ""))
            ' Thread.Sleep takes milliseconds, so 2000 is two seconds.
            System.Threading.Thread.Sleep(2000) 'rest for 2 seconds
        ElseIf tok.StartsWith("PSE") Then
            Try
                If tok.Length = 3 Then
                    ' With no argument, X truncated gives the pause in milliseconds. X = 1500.9
                    ' pauses 1500 ms.
                    System.Threading.Thread.Sleep(CLng(Fix(Stack(X_STACK_REG))))
                Else
                    System.Threading.Thread.Sleep(Long.Parse(tok.Substring(3).Trim))
                End If
            Catch
                Console.WriteLine("Warning! Problem With pause duration value. Pausing For 2 seconds.")
                System.Threading.Thread.Sleep(2000)
            End Try
        ElseIf tok = "STOP" Or tok = "R/S" Then
            ShowStack()
            Console.WriteLine("Press Enter To Resume program execution ..")
            s1 = Console.ReadLine
            ' Spaces are removed before the numeric test, so a reply of "1 000" enters 1000. A
            ' non-numeric reply leaves the stack as it was.
            s1 = s1.Replace(" ", "")
            If IsNumeric(s1) Then
                ' The string is converted to Double by implicit VB conversion, which follows the
                ' current culture.
                x = s1
                Enter(x)
            End If
        ElseIf tok.StartsWith("VSTO") Then
            ' The operator forms must come before the bare VSTO branch, which matches all of them.
            If tok.StartsWith("VSTO+") Then
                'VSTO+variable_name  'add a value to a variable with the specified name
                'this is equivalent to do:
                '       x = x + 5; 'this is a direct way of doing 
                '       VSTOX variable_name indirectly
                sArg = tok.Substring(5).Trim
                ' An empty name means Alpha holds the variable name. Many commands below follow
                ' the same rule.
                If sArg.Length = 0 Then sArg = Alpha
                ' X is read but not consumed, so the stack is unchanged.
                StoVarValue(sArg, RclVarValue(sArg) + Stack(X_STACK_REG))
            ElseIf tok.StartsWith("VSTO-") Then
                'VSTO-variable_name  'subtract a value to a variable with the specified name
                'this is equivalent to do:
                '       x = x + 5; 'this is a direct way of doing 
                '       VSTOX variable_name indirectly
                sArg = tok.Substring(5).Trim
                If sArg.Length = 0 Then sArg = Alpha
                StoVarValue(sArg, RclVarValue(sArg) - Stack(X_STACK_REG))
            ElseIf tok.StartsWith("VSTO*") Then
                'VSTO*variable_name  'multiply by a value to a variable with the specified name
                'this is equivalent to do:
                '       x = x + 5; 'this is a direct way of doing 
                '       VSTOX variable_name indirectly
                sArg = tok.Substring(5).Trim
                If sArg.Length = 0 Then sArg = Alpha
                StoVarValue(sArg, RclVarValue(sArg) * Stack(X_STACK_REG))
            ElseIf tok.StartsWith("VSTO-") Then
                'VSTO/variable_name  'divide by a value to a variable with the specified name
                'this is equivalent to do:
                '       x = x + 5; 'this is a direct way of doing 
                '       VSTOX variable_name indirectly
                sArg = tok.Substring(5).Trim
                If sArg.Length = 0 Then sArg = Alpha
                StoVarValue(sArg, RclVarValue(sArg) / Stack(X_STACK_REG))
            ElseIf tok.StartsWith("VSTO/") Then
                'Safe divisions
                'VSTO/variable_name  'divide by a value to a variable with the specified name
                'this is equivalent to do:
                '       x = x + 5; 'this is a direct way of doing 
                '       VSTOX variable_name indirectly
                sArg = tok.Substring(5).Trim
                If sArg.Length = 0 Then sArg = Alpha
                x = Stack(X_STACK_REG)
                ' A zero divisor is reported, and the variable keeps its value.
                If x = 0 Then
                    sErrMessage = "division by zero In VSTO/ command"
                Else
                    StoVarValue(sArg, RclVarValue(sArg) / Stack(X_STACK_REG))                    
                End If
            ElseIf tok.StartsWith("VSTO") Then
                'VSTO variable_name
                'this is equivalent to do:
                '       x = x + 5; 'this is a direct way of doing 
                '       VSTOX variable_name indirectly
                sArg = tok.Substring(4).Trim
                If sArg.Length = 0 Then sArg = Alpha
                StoVarValue(sArg, Stack(X_STACK_REG))
            Else
                sErrMessage = "Invalid VSTO command"
            End If
        ElseIf tok.StartsWith("VRCL") Then
            ' The +, -, * and / forms change X in place and do not enter anything. Only the bare
            ' VRCL calls Enter.
            If tok.StartsWith("VRCL+") Then
                'VRCL+variable_name  'Add the contents of a variable with the specified name to the X register
                'this is equivalent to do:
                '       x = x + mem(5); 'this is a direct way of doing x = x + MEM(5) 
                '       VRCL+MEM(5)  'is he exact equivalent of this command; 
                'equivalently the same applies for x,y,z,t registers:  
                '       X + y   is the same as x @+ y
                '       z * t   is the same as z @* t
                sArg = tok.Substring(5).Trim
                If sArg.Length = 0 Then sArg = Alpha
                x = RclVarValue(sArg)
                Stack(X_STACK_REG) += x
            ElseIf tok.StartsWith("VRCL-") Then
                'VRCL-variable_name  'subtract the contents of a variable with the specified name from the X register
                'this is equivalent to do:
                '       x = x - mem(1);     this is a direct way of doing x = x - MEM(1) 
                '       VRCL-MEM(1)   is the exact equivalent of this command
                'equivalently the same applies for x,y,z,t registers:  
                '       X - y   is the same as x @- y
                '       z / t   is the same as z @/ t
                sArg = tok.Substring(5).Trim
                If sArg.Length = 0 Then sArg = Alpha
                x = RclVarValue(sArg)
                Stack(X_STACK_REG) -= x
            ElseIf tok.StartsWith("VRCL*") Then
                'VRCL*variable_name  'multiply the contents of a variable with the specified name with the X register
                'this is equivalent to do:
                '       x = x + mem(1); 'this is a direct way of doing x = x + MEM(1) indirectly
                '       VRCL+MEM(1)   is the exact equivalent of this command
                'equivalently the same applies for x,y,z,t registers:  
                '       X + y   is the same as x @+ y
                '       z * t   is the same as z @* t
                sArg = tok.Substring(5).Trim
                If sArg.Length = 0 Then sArg = Alpha
                x = RclVarValue(sArg)
                Stack(X_STACK_REG) *= x
            ElseIf tok.StartsWith("VRCL/") Then
                'VRCL/variable_name  'divide the contents of a variable with the specified name with the X register
                'this is equivalent to do:
                '       x = x + mem(1); 'this is a direct way of doing x = x + MEM(1) indirectly
                '       VRCL+MEM(1)   is the exact equivalent of this command
                'equivalently the same applies for x,y,z,t registers:  
                '       X + y   is the same as x @+ y
                '       z * t   is the same as z @* t
                sArg = tok.Substring(5).Trim
                If sArg.Length = 0 Then sArg = Alpha
                x = RclVarValue(sArg)
                ' A zero variable is reported instead of dividing, and X stays as it was.
                If x <> 0 Then
                    Stack(X_STACK_REG) /= x
                Else
                    sErrMessage = "Divide by zero In VRCL/ command"
                End If
            ElseIf tok.StartsWith("VRCL") Then
                'VRCLnn  Recalls a variable with the specified name in X register without eliminating the contents of the x, y, z and t registers (as it happens by default upon  execution Of any arithmetic operation).
                'this is equivalent to do:
                '       x = MEM(1); 'this is a direct way of doing x = x + MEM(1) indirectly
                '       VRCL+MEM(1)  is the exact equivalent of this command
                '       thus we use VRCL in order to avoid the stack drop that happens during @+, @-, @*, @/, so no enter Is needed
                sArg = tok.Substring(4).Trim
                If sArg.Length = 0 Then sArg = Alpha
                Enter(RclVarValue(sArg))                
            Else
                sErrMessage = "Invalid VRCL command"
            End If
        ElseIf tok = "ONERROFF" Then
            ' ONERROFF turns off both error modes. ONERRRESUME and ONERRGOTO each set only their
            ' own flag.
            bOnErrResumeNext = False
            bOnErrGoto = False
        ElseIf tok = "ONERRRESUME" Then
            bOnErrResumeNext = True
        ElseIf tok.StartsWith("ONERRGOTO") Then
            ' Offset 10 skips "ONERRGOTO" plus one separator character. "ONERRGOTO A1" yields the
            ' label "A1".
            sArg = tok.Substring(10).Trim
            i = FindLbl(sArg)
            If i > 0 Then
                ' Only the handler's line is recorded here. No jump happens now.
                ErrHandlingLine = LblsIndex(i)
                bOnErrGoto = True
            Else
                sErrMessage = "Invalid label For the Error handler"
            End If
        ElseIf tok = "ATOX" Then
            ' Alpha must pass IsNumeric first, so non-numeric text is reported instead of being
            ' entered.
            If IsNumeric(Alpha) Then
                Enter(ParseDbl(Alpha))
            Else
                sErrMessage = "Cannot convert contents Of the Alpha register To a number"
            End If
        ElseIf tok.StartsWith("VCA") Then
            'Vector Component Arithmetic
            'applies a statistical operation to  alpha registers, that are called profusely components of the vector.
            'e.g. VCA+  XVEC,X YVEC,Y   adds  a value contained in the X statistical register and the X value into the YVEC variable,Y
            If tok.IndexOf("VCA+") >= 0 Then
                fxVCAadd(tok)
            ElseIf tok.IndexOf("VCA-") >= 0 Then
                fxVCAsubt(tok)
            ElseIf tok.IndexOf("VCA*") >= 0 Then
                fxVCAmult(tok)
            ElseIf tok.IndexOf("VCA/") >= 0 Then
                fxVCAdiv(tok)
            ElseIf tok.IndexOf("VCAS+") >= 0 Then
                fxVCASadd(tok)
            ElseIf tok.IndexOf("VCAS-") >= 0 Then
                fxVCASsubt(tok)
            ElseIf tok.IndexOf("VCASA-") >= 0 Then
                fxVCASAsubt(tok)
            ElseIf tok.IndexOf("VCAS*") >= 0 Then
                fxVCASmult(tok)
            ElseIf tok.IndexOf("VCAS/") >= 0 Then
                fxVCASdiv(tok)
            ElseIf tok.IndexOf("VCASA/") >= 0 Then
                fxVCASAdiv(tok)
            ElseIf tok.IndexOf("VCAFX") >= 0 Then
                fxVCAfx(tok)
            Else
                sErrMessage = "Invalid VCAxxx command"
            End If
        ElseIf tok.StartsWith("ASTO") Then
            'ASTO variable_name
            'does not overwites the X register
            'Typically used to store the current content of the ALPHA register into the specified variable.            
            sArg = tok.Substring(4).Trim
            ' The name is taken only from the token. Unlike most commands, there is no fallback to
            ' Alpha.
            StoAlphaVarValue(sArg)
        ElseIf tok.StartsWith("ARCL") Then
            If tok.StartsWith("ARCLS+") Then
                'ARCLS+variable_name  'append a variable with the specified name to the current contents of the ALPHA register
                'if x = "my_string" then   x="my_string variable_name"   note the space betwen "my_string" and variable_name
                sArg = tok.Substring(6).Trim
                Alpha &= " " & GetAlphaVarValue(sArg)
            ElseIf tok.StartsWith("ARCLS-") Then
                'ARCLS-variable_name  'append a variable with the specified name to the current contents of the ALPHA register
                'if x = "my_string" then   x="my_string variable_name"   note the space betwen "my_string" and variable_name
                sArg = tok.Substring(6).Trim
                Alpha = GetAlphaVarValue(sArg) & " " & Alpha
            ElseIf tok.StartsWith("ARCL+") Then
                'ARCL+variable_name  'append a variable with the specified name to the current contents of the ALPHA register
                'if x = "my_string" then   x="my_string variable_name"   note the absence Of space betwen "my_string" and variable_name
                sArg = tok.Substring(5).Trim
                Alpha &= GetAlphaVarValue(sArg)
            ElseIf tok.StartsWith("ARCL-") Then
                'ARCL-variable_name  'append a variable with the specified name to the current contents of the ALPHA register
                'if x = "my_string" then   x="my_string variable_name"   note the absence Of space betwen "my_string" and variable_name
                sArg = tok.Substring(5).Trim
                Alpha = GetAlphaVarValue(sArg) & Alpha 'prepend            
            ElseIf tok = "ARCLX" Then
                'values are appended without preceeding or postceeding extra spaces
                Alpha &= CStr(Stack(X_STACK_REG))
            ElseIf tok = "ARCLY" Then
                'values are appended without preceeding or postceeding extra spaces
                Alpha &= CStr(Stack(Y_STACK_REG))
            ElseIf tok = "ARCLZ" Then
                'values are appended without preceeding or postceeding extra spaces
                Alpha &= CStr(Stack(Z_STACK_REG))
            ElseIf tok = "ARCLT" Then
                'values are appended without preceeding or postceeding extra spaces
                Alpha &= CStr(Stack(T_STACK_REG))
            ElseIf tok = "ARCLIX" Then
                'values are appended as integers without preceeding or postceeding extra spaces
                Alpha &= CStr(Fix(Stack(X_STACK_REG)))
            ElseIf tok = "ARCLIY" Then
                'values are appended as integers without preceeding or postceeding extra spaces
                Alpha &= CStr(Fix(Stack(Y_STACK_REG)))
            ElseIf tok = "ARCLIZ" Then
                'values are appended as integers without preceeding or postceeding extra spaces
                Alpha &= CStr(Fix(Stack(Z_STACK_REG)))
            ElseIf tok = "ARCLIT" Then
                'values are appended as integers without preceeding or postceeding extra spaces
                Alpha &= CStr(Fix(Stack(T_STACK_REG)))
            ElseIf tok.StartsWith("ARCL") Then
                'ARCLvariable_name  'append a variable with the specified name to the current contents of the ALPHA register
                'values are appended without preceeding or postceeding extra spaces
                sArg = tok.Substring(4).Trim
                RclAlphaVarValue(sArg)
            Else
                sErrMessage = "Invalid ARCL comand"
            End If
        ElseIf tok.IndexOf("->") > -1 Then
            If tok = "X->A" Then
                Alpha &= CStr(Stack(X_STACK_REG))
            ElseIf tok = "Y->A" Then
                Alpha &= CStr(Stack(Y_STACK_REG))
            ElseIf tok = "Z->A" Then
                Alpha &= CStr(Stack(Z_STACK_REG))
            ElseIf tok = "T->A" Then
                Alpha &= CStr(Stack(T_STACK_REG))
            ElseIf tok = "IX->A" Then
                Alpha &= CStr(Fix(Stack(X_STACK_REG)))
            ElseIf tok = "IY->A" Then
                Alpha &= CStr(Fix(Stack(Y_STACK_REG)))
            ElseIf tok = "IZ->A" Then
                Alpha &= CStr(Fix(Stack(Z_STACK_REG)))
            ElseIf tok = "IT->A" Then
                Alpha &= CStr(Fix(Stack(T_STACK_REG)))
            Else
                sErrMessage = "Error In appending To Alpha register"
            End If
        ElseIf tok = "ISPRIME" Then
            'ISPRIME   IF_x_is_prime Then prgm_pointer += 1
            If Not IsPrime(Fix(Stack(X_STACK_REG))) Then PrgmPtr += 1
        ElseIf tok = "ISODD" Then
            'ISODD   IF_x_is_odd Then prgm_pointer += 1
            i = Fix(Stack(X_STACK_REG)) 'x
            If i Mod 2 <> 0 Then PrgmPtr += 1
        ElseIf tok = "ISEVEN" Then
            'ISODD   IF_x_is_even Then prgm_pointer += 1
            i = Fix(Stack(X_STACK_REG)) 'x
            If i Mod 2 = 0 Then PrgmPtr += 1
        ElseIf tok = "READDATA2" Then
            ReadData2()
        ElseIf tok = "READDATA3" Then
            ReadData3()
        ElseIf tok = "NORMDATA2" Then
            ' Z truncated is the first argument. X > 0 and Y > 0 are passed as True/False
            ' switches.
            NormalizeData2(Fix(Stack(Z_STACK_REG)), Stack(X_STACK_REG) > 0, Stack(Y_STACK_REG) > 0)
        ElseIf tok = "NORMDATA3" Then
            ' T truncated is the first argument. X, Y and Z are tested against zero as switches.
            NormalizeData3(Fix(Stack(T_STACK_REG)), Stack(X_STACK_REG) > 0, Stack(Y_STACK_REG) > 0, Stack(Z_STACK_REG) > 0)
        ElseIf tok = "SIGMA+T" Or tok = "S+T" Then
            fxSigmaAddFromMem(Alpha)
        ElseIf tok = "LR" Then
            ExecLR()
        ElseIf tok = "BESTLR" Then
            ExecBestLR()
        ElseIf tok = "BESTLRPWRS" Then
            ' BackupStack runs before X and Y are overwritten. Only these registers change, and
            ' nothing is entered.
            BackupStack()
            Stack(Y_STACK_REG) = BestYPower
            Stack(X_STACK_REG) = BestXPower
        ElseIf tok = "MLR" Then
            ExecMLR()
        ElseIf tok = "BESTMLR" Then
            ExecBestMLR()
        ElseIf tok = "BESTMLRPWRS" Then
            ' Z, Y and X receive the best powers. T is kept.
            BackupStack()
            Stack(Z_STACK_REG) = BestZPower
            Stack(Y_STACK_REG) = BestYPower
            Stack(X_STACK_REG) = BestXPower

        ElseIf tok = "POWERLR" Then
            ExecPowerLR() 'y = x^a
        ElseIf tok = "LOGXLR" Then
            ExecLogxLR() 'y = a + b*lnx
        ElseIf tok = "LOGYLR" Then
            ExecLogyLR() 'y = b*exp(a*x) 

        ElseIf tok = "POWERMLR" Then
            ExecPowerMLR()
        ElseIf tok = "QUADFIT" Then
            ExecQuadFit()
        ElseIf tok.StartsWith("READMEM") Then
            sArg = tok.Substring(7).Trim
            If sArg.Length = 0 Then sArg = Alpha
            ReadMem(sArg)
        ElseIf tok.StartsWith("WRITEMEM") Then
            sArg = tok.Substring(8).Trim
            If sArg.Length = 0 Then sArg = Alpha
            WriteMem(sArg)
        ElseIf tok = "END" Or tok = "QUIT" Or tok = "EXIT" Then
            ' END, QUIT and EXIT all stop the program in the same way as a top-level RTN.
            bStop = True
        ElseIf tok = "AINPUT" Then
            'AINPUT
            Console.WriteLine(Alpha)
            ' The old Alpha is printed as the prompt and then replaced by the reply.
            Alpha = Console.ReadLine
        ElseIf tok.StartsWith("ARCOPY") Then
            'ARCOPY TEMP, X   'copy list X into TEMP before sorting X.
            'if TEMP already exists, it will be replaced.
            'if TEMP is omitted then the sorted list is stored in Alpha (clobbered)
            'ALTERNATIVELY, instead of using the parameters in comma form, use the Alpha register
            'Example: if, Alpha to contain "TEMP, X" then, executing the command "ARCOPY"
            '   will sort the list  X and will copy the unsorted list into TEMP
            sArg = tok.Substring(6).Trim
            ' Names taken from Alpha are trimmed and uppercased. Names taken from the token are
            ' used as written.
            s1 = Alpha.Trim.ToUpper
            If sArg.Length = 0 Then
                'alpha possibly contains the variable name pair
                If s1.Length = 0 Then
                    sErrMessage = "Missing two variable names In ARCOPY command"
                End If
                sArg = s1
                ' Alpha must hold exactly two comma-separated names, so the upper bound must be 1.
                ' For example, "TEMP, X" gives CopyVar("TEMP", "X").
                sResults = sArg.Split(",")
                i = sResults.GetUpperBound(0)
                If i = 1 Then
                    objVarArrs.CopyVar(sResults(0).Trim, sResults(1).Trim)
                Else
                    sErrMessage = "Missing variable name In ARCOPY command"
                End If
            Else
                'contents of Alpha will contain the component variable names of the ARCOPY command
                'alpha possibly contains the variable name pair
                If sArg.StartsWith(",") Then
                    sArg = sArg.Substring(1).Trim
                    objVarArrs.CopyVar(s1, sArg)
                ElseIf sArg.IndexOf(",") < 0 Then
                    objVarArrs.CopyVar(sArg, s1)
                ElseIf sArg.IndexOf(",") > 0 Then
                    ' Only the first two comma-separated fields are used.
                    sResults = sArg.Split(",")
                    objVarArrs.CopyVar(sResults(0).Trim, sResults(1).Trim)
                Else
                    sErrMessage = "Missing variable name In ARCOPY command"
                End If
            End If

        ElseIf tok.StartsWith("ARNEW") Then
            ' The ARNEW variants are tested before the bare ARNEW branch, which would match all of
            ' them.
            If tok.StartsWith("ARNEWSEQ") Then
                'Adds an array init to sequence Of variables x, x+1, x+2, ....                
                'Note: n is the number of elements in the array, [a,b] the range of values, and x0 as the initial x sequence value
                'Example:
                'ARNEWSEQ 1, 2, 3, 5  X, n, [a,b], x = 1, 2 ; Elements =3, Range = 3..5 ; array's values = 3, 4, 5 (i.e. x, x + 1, x + 2)
                sArg = tok.Substring(8).Trim
                If sArg.Length = 0 Then sArg = Alpha ' NamePairs
                ' X truncated gives the element count, and Y and Z are passed on unchanged.
                objVarArrs.AddVar(sArg, Fix(Stack(X_STACK_REG)), Stack(Y_STACK_REG), Stack(Z_STACK_REG))
            ElseIf tok.StartsWith("ARNEWRND") Then
                'ARNEW_[unique name] 2, 3, 4, 5  X, n, [a,b] ; 2 3 4 5  x, t, n, m
                'ARNEWRND 1, 2, 3, 5  X, n, [a,b]; Elements =3, Range = 3..5 ; array's values = random numbers
                sArg = tok.Substring(8).Trim
                If sArg.Length = 0 Then sArg = Alpha
                objVarArrs.AddVar(sArg, Fix(Stack(X_STACK_REG)), True, False, Stack(Y_STACK_REG), Stack(Z_STACK_REG))
            ElseIf tok.StartsWith("ARNEWINTRND") Then
                'ARNEW_[unique name] 2, 3, 4, 5  X, n, [a,b] ; 2 3 4 5  x, t, n, m
                'ARNEWINTRND 1, 2, 3, 5  X, n, [a,b]; Elements =3, Range = 3..5 ; array's values = random numbers
                sArg = tok.Substring(11).Trim
                If sArg.Length = 0 Then sArg = Alpha
                ' The bounds go through CLng, which rounds half to even: Y = 2.5 becomes 2. Both
                ' bounds are included, as in ARFILLINTRND.
                objVarArrs.AddVar(sArg, Fix(Stack(X_STACK_REG)), True, True, CLng(Stack(Y_STACK_REG)), CLng(Stack(Z_STACK_REG)))
            ElseIf tok.StartsWith("ARNEWNORMRND") Then
                'ARNEWNORMRND 2, 3, 4, 5  X, n, [a,b] ; 2 3 4 5  x, t, n, m
                'ARNEWNORMRND 1, 2, 3, 5  X, n, [a,b]; Elements =3, Range = 3..5 ; array's values = random numbers
                sArg = tok.Substring(12).Trim
                If sArg.Length = 0 Then sArg = Alpha
                objVarArrs.AddVar(sArg, Fix(Stack(X_STACK_REG)), False, False, Stack(Y_STACK_REG), Stack(Z_STACK_REG))
            ElseIf tok.StartsWith("ARNEWINTNORMRND") Then
                'ARNEWINTNORMRND 2, 3, 4, 5  X, n, [a,b] ; 2 3 4 5  x, t, n, m
                'ARNEWINTNORMRND 1, 2, 3, 5  X, n, [a,b]; Elements =3, Range = 3..5 ; array's values = random numbers
                sArg = tok.Substring(15).Trim
                If sArg.Length = 0 Then sArg = Alpha
                objVarArrs.AddVar(sArg, Fix(Stack(X_STACK_REG)), False, True, Stack(Y_STACK_REG), Stack(Z_STACK_REG))
            ElseIf tok.StartsWith("ARNEW") Then
                'Example:
                'ARNEW_myArr 3  'Declare x an array Of three 
                'ARNEW_myArr 3  ' elements and init
                'equivalently: 
                'for ndx = 1 to 3
                '   myArr[ndx] = ndx 
                'next
                sArg = tok.Substring(5).Trim
                If sArg.Length = 0 Then sArg = Alpha
                ' Only X is used here. X truncated gives the size.
                objVarArrs.AddVar(sArg, Fix(Stack(X_STACK_REG)))
            End If
        ElseIf tok.StartsWith("ARGETSIZE") Then
            sArg = tok.Substring(9).Trim
            If sArg.Length = 0 Then sArg = Alpha
            Enter(objVarArrs.GetSize(sArg))
        ElseIf tok.StartsWith("ARFILL") Then
            If tok.StartsWith("ARFILLSEQ") Then
                'Adds an array init to sequence Of variables x, x+d, x+2d, ....                
                'ARFILLSEQ x, interval
                'ARFILLSEQVNAME 1, 2  'array name in alpha, will fill with values 1, 3, 5, 7 (i.e. x, x + 2, x + 4, x+6)
                sArg = tok.Substring(9).Trim
                If sArg.Length = 0 Then sArg = Alpha ' NamePairs
                ' X truncated and Y are passed to Fill.
                objVarArrs.Fill(sArg, Fix(Stack(X_STACK_REG)), Stack(Y_STACK_REG))
            ElseIf tok.StartsWith("ARFILLRND") Then
                'ARFILLRND 2, 3, 4, 5  X, n, [a,b] ; 2 3 4 t , n, array_name = "5"
                'ARFILLRND 1, 2, 3, 5  X, n, [a,b]; Elements =3, Range = 3..5 ; array's values = random numbers
                sArg = tok.Substring(9).Trim
                If sArg.Length = 0 Then sArg = Alpha
                objVarArrs.Fill(sArg, True, False, Stack(X_STACK_REG), Stack(Y_STACK_REG))
            ElseIf tok.StartsWith("ARFILLINTRND") Then
                'ARFILLINTRND 2, 3, 4, 5  X, n, [a,b] ; 2 3 4 t , n, array_name = "5"
                'ARFILLINTRND 1, 2, 3, 5  X, n, [a,b]; Elements =3, Range = 3..5 ; array's values = random numbers
                sArg = tok.Substring(12).Trim
                If sArg.Length = 0 Then sArg = Alpha
                ' CLng rounds half to even, so X = 3.5 becomes 4.
                objVarArrs.Fill(sArg, True, True, CLng(Stack(X_STACK_REG)), CLng(Stack(Y_STACK_REG)))
            ElseIf tok.StartsWith("ARFILLNORMRND") Then
                'ARFILLNORMRND 2, 3, 4, 5  X, n, [a,b] ; 2 3 4 t , n, array_name = "5"
                'ARFILLNORMRND 1, 2, 3, 5  X, n, [a,b]; Elements =3, Range = 3..5 ; array's values = random numbers
                sArg = tok.Substring(13).Trim
                If sArg.Length = 0 Then sArg = Alpha
                objVarArrs.Fill(sArg, False, False, Stack(X_STACK_REG), Stack(Y_STACK_REG))
            End If
        ElseIf tok.StartsWith("ARDEL") Then
            'Removes an instance of a vector From the vector database.
            'ARDEL name
            sArg = tok.Substring(5).Trim
            If sArg.Length = 0 Then sArg = Alpha
            objVarArrs.RemoveVar(sArg)
        ElseIf tok.StartsWith("ARSWAP") Then
            'Swaps two arrays and their store/recall start indexes
            sArg = tok.Substring(6).Trim
            If sArg.Length = 0 Then sArg = Alpha
            ' Names are split on single spaces, and the first two fields are used. Any error text
            ' set by SwapVars is copied into sErrMessage.
            sResults = sArg.Split(" ")
            If sResults.GetUpperBound(0) > 0 Then
                objVarArrs.SwapVars(sResults(0), sResults(1))
                sArg = objVarArrs.GetErrorMessage
                If sArg.Length > 0 Then sErrMessage = sArg
            Else
                sErrMessage = "Missing array name(s) In command ARSWAP"
            End If
        ElseIf tok.EndsWith("IDX") Or tok.EndsWith("DIX") Then
            ' The tokens here are matched exactly, so each Substring below is empty and the array
            ' name always comes from Alpha.
            If tok = "RIDX" Then
                'Sets an array's RecallIndex from the X register
                sArg = tok.Substring(4).Trim
                If sArg.Length = 0 Then sArg = Alpha
                ' X truncated gives the index, or the increment in the + forms.
                i = Fix(Stack(X_STACK_REG))
                objVarArrs.SetRecallIndex(sArg, i)
            ElseIf tok = "SIDX" Then
                'Sets an array's StoreIndex from the X register
                sArg = tok.Substring(4).Trim
                If sArg.Length = 0 Then sArg = Alpha
                i = Fix(Stack(X_STACK_REG))
                objVarArrs.SetStoreIndex(sArg, i)
            ElseIf tok = "+RIDX" Then
                'This lets the program set Array's RecallIndex counter to the desired element. Eg: X <> [arr]
                sArg = tok.Substring(5).Trim
                If sArg.Length = 0 Then sArg = Alpha
                i = Fix(Stack(X_STACK_REG))
                objVarArrs.IncRecallIndex(sArg, i)
            ElseIf tok = "+SIDX" Then
                'Increases and Array's RecallIndex Or StoreIndex by the amount N given to (eg: RRC+ X adds the vaue of X to the [RecallIdex], STO+ 3 adds to [StoredIndex])
                sArg = tok.Substring(5).Trim
                If sArg.Length = 0 Then sArg = Alpha
                i = Fix(Stack(X_STACK_REG))
                objVarArrs.IncStoreIndex(sArg, i)
            ElseIf tok = "GETRDIX" Then
                'This lets the program set Array's RecallIndex counter to the desired element. Eg: X <> [arr]
                sArg = tok.Substring(7).Trim
                If sArg.Length = 0 Then sArg = Alpha
                i = Fix(Stack(X_STACK_REG))
                Enter(objVarArrs.GetRecallIndex(sArg))
            ElseIf tok = "GETSDIX" Then
                'The Program can read the Array's StoreIndex pointer [to get current pointer]
                sArg = tok.Substring(7).Trim
                If sArg.Length = 0 Then sArg = Alpha
                i = Fix(Stack(X_STACK_REG))
                Enter(objVarArrs.GetStoreIndex(sArg))
            Else
                sErrMessage = "Error In IDX command"
            End If
        ElseIf tok.StartsWith("RST") Then
            ' "RSTO " with its space must come before the operator forms. The whole token and the
            ' command name are passed to the helper, which reads the index itself.
            If tok.StartsWith("RSTO ") Or tok = "RSTO" Then
                'store the value of the x register into the memory register(s) as indirectly referred by value in the m[]
                'for example, if  Mem_array m [ 3 ] ,  then
                'RSTO [ 2 ]  if mem reg 3 = 15 then executing RSTO 2  will store X to Mem [15]
                '                if mem reg 3 = 23456789123 then executing RSTO 2  will store X to Mem [23456789123]
                'alternatively remove space between RSTO and the argument k, and also enclose k into square brackes [k]
                'i.e. use RSTO[k] instead of RSTOk
                ''RSTO [2]  (nn= 0..MAX_Mem') register number to store.                
                fxRSTOcom(tok, "RSTO")
            ElseIf tok.StartsWith("RST+") Then
                'RST+ k
                fxRSTOUpdateIndex(tok, "RST+")
            ElseIf tok.StartsWith("RST-") Then
                'RST- k
                fxRSTOUpdateIndex(tok, "RST-")
            ElseIf tok.StartsWith("RST$") Then
                'RST$ k
                fxRSTOUpdateIndex(tok, "RST$")
            ElseIf tok.StartsWith("RSTO+") Then
                'add the value k  to the contents at the memory register m[k]
                'RSTO+[ k ]   
                fxRSTOcom(tok, "RSTO+")                
            ElseIf tok.StartsWith("RSTO-") Then
                'subtract the value k  to the contents at the memory register m[k]
                'RSTO-[ k ]   
                fxRSTOcom(tok, "RSTO-")                
            ElseIf tok.StartsWith("RSTO*") Then
                'multiply by the value k  to the contents at the memory register m[k]
                'RSTO*[ k ]   
                fxRSTOcom(tok, "RSTO*")                
            ElseIf tok.StartsWith("RSTO/") Then
                'divide by the value k  to the contents at the memory register m[k]
                'RSTO/[ k ]   
                fxRSTOcom(tok, "RSTO/")               
            Else
                sErrMessage = "Invalid RSTO command"
            End If
        ElseIf tok.StartsWith("RRC") Then
            ' The arithmetic forms take a space after the operator, or no operand at all.
            If tok.StartsWith("RRCL+ ") Or tok = "RRCL+" Then
                'RRCL+ k    'recall the arr[k] register contents, increment arr().RecallIndex by 1
                fxRRCLcom(tok, "RRCL+")               
            ElseIf tok.StartsWith("RRCL- ") Or tok = "RRCL-" Then
                fxRRCLcom(tok, "RRCL-")                
            ElseIf tok.StartsWith("RRCL* ") Or tok = "RRCL*" Then
                fxRRCLcom(tok, "RRCL*")               
            ElseIf tok.StartsWith("RRCL/ ") Or tok = "RRCL/" Then
                fxRRCLcom(tok, "RRCL/")               
            ElseIf tok.StartsWith("RRCL") Then
                'RRCL k    'same as RRC_k
                fxRRCLcom(tok, "RRCL")               
            ElseIf tok.StartsWith("RRC+") Then
                fxRRCLUpdateIndex(tok, "RRC+")
            ElseIf tok.StartsWith("RRC-") Then
                fxRRCLUpdateIndex(tok, "RRC-")
            ElseIf tok.StartsWith("RRC$") Then
                fxRRCLUpdateIndex(tok, "RRC$")
            Else
                sErrMessage = "Invalid RRCL command"
            End If
        ElseIf tok.StartsWith("LSTO") Then
            ' Local variables are stored in the set belonging to the current call depth
            ' (RtnCount), so each active subroutine level has its own values.
            If tok.StartsWith("LSTO ") Then
                'LSTO nn     'where nn is an integer, storing X content into the RtnLocalVars(nn) i.e. "local variable recursion matrix"
                sArg = tok.Substring(5).Trim
                i = ParseInt(sArg)
                ' X is written and not consumed.
                objLocalVars.Store(RtnCount, i, Stack(X_STACK_REG))
            ElseIf tok.StartsWith("LSTO+") Then
                'LSTO nn     'where nn is an integer, adding X content to the RtnLocalVars(nn) i.e. "local variable recursion matrix"
                sArg = tok.Substring(5).Trim
                i = ParseInt(sArg)
                objLocalVars.StorePlus(RtnCount, i, Stack(X_STACK_REG))
            ElseIf tok.StartsWith("LSTO-") Then
                'LSTO nn     'where nn is an integer, adding X content to the RtnLocalVars(nn) i.e. "local variable recursion matrix"
                sArg = tok.Substring(5).Trim
                i = ParseInt(sArg)
                objLocalVars.StoreMinus(RtnCount, i, Stack(X_STACK_REG))
            ElseIf tok.StartsWith("LSTO*") Then
                'LSTO nn     'where nn is an integer, adding X content to the RtnLocalVars(nn) i.e. "local variable recursion matrix"
                sArg = tok.Substring(5).Trim
                i = ParseInt(sArg)
                objLocalVars.StoreMult(RtnCount, i, Stack(X_STACK_REG))
            ElseIf tok.StartsWith("LSTO/") Then
                'LSTO nn     'where nn is an integer, adding X content to the RtnLocalVars(nn) i.e. "local variable recursion matrix"
                sArg = tok.Substring(5).Trim
                i = ParseInt(sArg)
                objLocalVars.StoreDiv(RtnCount, i, Stack(X_STACK_REG))
            Else
                sErrMessage = "Invalid LSTO command"
            End If
        ElseIf tok.StartsWith("LRCL") Then
            If tok.StartsWith("LRCL+ ") Then
                'LRCL nn     'where nn is an integer, recalls nn locals variable & stores it in the x register
                sArg = tok.Substring(6).Trim
                i = ParseInt(sArg)
                ' The arithmetic forms combine X in place with the local variable of the current
                ' depth.
                Stack(X_STACK_REG) += objLocalVars.Recall(RtnCount, i)
            ElseIf tok.StartsWith("LRCL- ") Then
                'LRCL nn     'where nn is an integer, recalls nn locals variable & stores it in the x register
                sArg = tok.Substring(6).Trim
                i = ParseInt(sArg)
                Stack(X_STACK_REG) -= objLocalVars.Recall(RtnCount, i)
            ElseIf tok.StartsWith("LRCL* ") Then
                'LRCL nn     'where nn is an integer, recalls nn locals variable & stores it in the x register
                sArg = tok.Substring(6).Trim
                i = ParseInt(sArg)
                Stack(X_STACK_REG) *= objLocalVars.Recall(RtnCount, i)
            ElseIf tok.StartsWith("LRCL/ ") Then
                'LRCL nn     'where nn is an integer, recalls nn locals variable & stores it in the x register
                sArg = tok.Substring(6).Trim
                i = ParseInt(sArg)
                x = objLocalVars.Recall(RtnCount, i)
                ' A zero local is reported instead of dividing, and X stays unchanged.
                If x <> 0 Then
                    Stack(X_STACK_REG) /= x
                Else
                    sErrMessage = "Division by zero In the LRCL command"
                End If
            ElseIf tok.StartsWith("LRCL ") Then
                'LRCL nn     'where nn is an integer
                sArg = tok.Substring(5).Trim
                i = ParseInt(sArg)                
                ' Only the bare form enters a value onto the stack.
                Enter(objLocalVars.Recall(RtnCount, i)) 'recalls nn locals variable & stores it in the x register
            Else
                sErrMessage = "Invalid LRCL command"
            End If
        ElseIf tok.StartsWith("ARRESET") Then
            'ARRESET  'Resets an array's counters (rewinds its store/recall pointers)
            sArg = tok.Substring("ARRESET".Length).Trim
            If sArg.Length = 0 Then
                sArg = Alpha
            Else
                ' With an argument present, the name is the field after the first space. "ARRESET
                ' A" resets "A".
                sResults = tok.Split(" ")
                sArg = sResults(1)
            End If
            objVarArrs.Reset(sArg)
        ElseIf tok.StartsWith("ARVAR2MEM") Then
            sArg = tok.Substring("ARVAR2MEM".Length).Trim
            ' Alpha is put back only when ArrVar2Mem returns normally. After an exception, Alpha
            ' stays as ArrVar2Mem left it.
            s1 = Alpha
            If sArg.Length = 0 Then sArg = Alpha
            Try
                ArrVar2Mem(sArg)
                Alpha = s1
            Catch
                sErrMessage = "Error In executing the command ARVAR2MEM"
            End Try
        ElseIf tok.StartsWith("MEM2ARVAR") Then
            sArg = tok.Substring("MEM2ARVAR".Length).Trim
            If sArg.Length = 0 Then sArg = Alpha
            Try
                Mem2ArrVar(sArg)
            Catch
                sErrMessage = "Error In executing the command MEM2ARVAR"
            End Try

        ElseIf tok.StartsWith("READ1VAR ") Then
            ' Arguments are separated by single spaces. READ1VAR needs at least 3 fields, counting
            ' the command itself, and each nVARS form needs n + 2.
            sResults = tok.Split(" ")
            If sResults.GetUpperBound(0) > 1 Then
                Enter(objVarArrs.Read1Var(sResults(1), sResults(2)))
            Else
                sErrMessage = "Missing argument In command READ1VAR"
            End If
        ElseIf tok.StartsWith("READ2VARS ") Then
            sResults = tok.Split(" ")
            If sResults.GetUpperBound(0) > 2 Then
                Enter(objVarArrs.Read2Vars(sResults(1), sResults(2), sResults(3)))
            Else
                sErrMessage = "Missing argument In command READ2ARS"
            End If
        ElseIf tok.StartsWith("READ3VARS ") Then
            sResults = tok.Split(" ")
            If sResults.GetUpperBound(0) > 3 Then
                Enter(objVarArrs.Read3Vars(sResults(1), sResults(2), sResults(3), sResults(4)))
            Else
                sErrMessage = "Missing argument In command READ3ARS"
            End If
        ElseIf tok.StartsWith("READ4VARS ") Then
            sResults = tok.Split(" ")
            If sResults.GetUpperBound(0) > 4 Then
                Enter(objVarArrs.Read4Vars(sResults(1), sResults(2), sResults(3), sResults(4), sResults(5)))
            Else
                sErrMessage = "Missing argument In command READ4ARS"
            End If
        ElseIf tok.StartsWith("READNVARS ") Then
            sResults = tok.Split(" ")
            'READNVARS arr,arr1,arr2,arr3
            i = 0 - 2
            For Each s1 In sResults
                i += 1
            Next
            i -= 1
            If i > 0 Then
                ' The whole split array is passed along with sResults(1), so ReadNVars sees the
                ' command field as well.
                Enter(objVarArrs.ReadNVars(sResults(1), i, sResults))
            Else
                sErrMessage = "Missing variable names In command READNVARS"
            End If
        ElseIf tok.StartsWith("WRITE1VAR ") Then
            'WRITE1VAR asetpoint1 20
            'push a new value into the set point array
            sResults = tok.Split(" ")
            If sResults.GetUpperBound(0) > 1 Then
                Enter(objVarArrs.Write1Var(sResults(1), sResults(2)))
            Else
                sErrMessage = "Missing argument In command WRITE1VAR"
            End If
        ElseIf tok.StartsWith("WRITE2VARS ") Then
            sResults = tok.Split(" ")
            If sResults.GetUpperBound(0) > 2 Then
                Enter(objVarArrs.Write2Vars(sResults(1), sResults(2), sResults(3)))
            Else
                sErrMessage = "Missing argument In command WRITE2VARS"
            End If
        ElseIf tok.StartsWith("WRITE3VARS ") Then
            sResults = tok.Split(" ")
            If sResults.GetUpperBound(0) > 3 Then
                Enter(objVarArrs.Write3Vars(sResults(1), sResults(2), sResults(3), sResults(4)))
            Else
                sErrMessage = "Missing argument In command WRITE3VARS"
            End If
        ElseIf tok.StartsWith("WRITE4VARS ") Then
            sResults = tok.Split(" ")
            If sResults.GetUpperBound(0) > 4 Then
                Enter(objVarArrs.Write4Vars(sResults(1), sResults(2), sResults(3), sResults(4), sResults(5)))
            Else
                sErrMessage = "Missing argument In command WRITE4VARS"
            End If
        ElseIf tok.StartsWith("WRITENVARS ") Then
            'WRITENVARS arr,arr1,arr2,arr3
            sResults = tok.Split(" ")
            i = 0 - 2  'minus the space and minus 1 for the variable name = 1 + 1 = 2
            For Each s1 In sResults
                i += 1
            Next
            ' As with READNVARS, 5 fields give i = 2. At least 4 fields are needed for i > 0.
            i -= 1
            If i > 0 Then
                Enter(objVarArrs.WriteNVars(sResults(1), i, sResults))
            Else
                sErrMessage = "Missing varaible names In command WRITENVARS"
            End If
        ElseIf tok.StartsWith("SAVESTAT") Then
            sArg = tok.Substring(8).Trim
            If sArg.Length = 0 Then sArg = Alpha
            SaveStatRegisters(sArg)
        ElseIf tok.StartsWith("GETSTAT") Then
            sArg = tok.Substring(7).Trim
            If sArg.Length = 0 Then sArg = Alpha
            GetStatRegisters(sArg)
        ElseIf tok.StartsWith("MERGESTAT") Then
            sArg = tok.Substring(9).Trim
            If sArg.Length = 0 Then sArg = Alpha
            MergeStatRegisters(sArg)
        ElseIf tok = "INTEG" Then
            fxIntegrate()
        ElseIf tok.EndsWith("QUAD") Or tok = "GAUSSKRONQUAD2" Then
            ' Each quadrature name is matched exactly. Any other token ending in QUAD is an error.
            If tok = "GAUSSLEGQUAD" Then
                fxGaussLegendreQuadrature()
            ElseIf tok = "GAUSSLAGQUAD" Then
                fxGaussLaguerreQuadrature()
            ElseIf tok = "GAUSSHERQUAD" Then
                fxGaussHermiteQuadrature()
            ElseIf tok = "GAUSSCHEBQUAD" Then
                fxGaussChebyshevQuadrature()
            ElseIf tok = "GAUSSKRONQUAD" Then
                fxGaussKronrodQuadrature()
            ElseIf tok = "GAUSSKRONQUAD2" Then
                fxGaussKronrodQuadrature2()
            Else
                sErrMessage = "Error in a QUAD type of command"
            End If
        ElseIf tok.StartsWith("SOLVE") Then
            'SOLVE or SOLVERAR     'Secant root finding method
            'SOLVEBIN              'Bisection root finding method
            'SOLVEHAL              'Halley"s Derivative free or derivative root finding method
            'SOLVEOST              'Ostrowskiy"sDerivative free root finding method
            If tok = "SOLVEBIN" Then
                fxSolveBisection()
            ElseIf tok = "SOLVEHAL" Then
                fxSolveHalley()
            ElseIf tok = "SOLVEOST" Then
                fxSolveOstrowski()
            ElseIf tok = "SOLVE" Then
                fxSolve()
            Else
                sErrMessage = "Invalid SOLVE command"
            End If
        ElseIf tok.StartsWith("SCAN") Then
            'SCAN                'Activates the Scan computation And sets the computation times to 1000
            'SCAN_[realNumber]   'Activates the Scan computation And sets the computation times to [realNumber]
            'SCAN_["the name of the resource that contains the f(x)"]
            'USE the contents of the text variable (string type variable)  not the name of the variablenamed variable
            'SCAN_[variable_name]
            sArg = tok.Substring(4).Trim
            ' The argument is the name of a text variable. Its value, not the name, becomes the
            ' f(x) expression in Alpha. With no argument, the current Alpha is used.
            If sArg.Length > 0 Then Alpha = GetAlphaVarValue(sArg)
            If Alpha.Length = 0 Then sErrMessage = "Missing expression for f(x) in SCAN command"
            'pair  [0...1000] f(x)  per scanned coordinate
            If Alpha.Length > 0 Then fxScan()
        ElseIf tok.StartsWith("SF") Then
            ' There are 9 Classic HP RPN flags (1 - 9), plus the LCD-like 1 TONE, 2 TONE, 3 TON, AlphaCase Sensitive Variable name (4 TONES simultaneously possible), Scan Invocations  
            'SFIND
            'SF Flags: 0..63 - not 0 to 55 "(0 to 55 for HP-42S programmable calculator)"
            If tok.StartsWith("SFIND ") Then
                sArg = tok.Substring(5).Trim 'z(n)? where nn=0..MAX_MEM
                i = System.Math.Abs(ParseInt(sArg))
                i = Math.Abs(GetMem(i))
                If i <= MAX_FLAGS Then

                    Flags(i) = True
                Else
                    sErrMessage = "Invalid indrect address In command SFIND"
                End If
            ElseIf tok.StartsWith("SF ") Then
                'SD n
                'Available available Flags: 0..55 is Set. 
                sArg = tok.Substring(2).Trim
                ' Math.Abs makes -3 address flag 3, so only the upper bound is checked.
                i = System.Math.Abs(ParseInt(sArg))
                ' The upper bound is inclusive, as in FLIP.
                If i <= MAX_FLAGS Then
                    Flags(i) = True
                Else
                    sErrMessage = "Invalid flag index In command SF"
                End If
            Else
                sErrMessage = "Invalid type Of SF command"
            End If
        ElseIf tok.StartsWith("CF") Then
            If tok.StartsWith("CFIND ") Then
                'CFIND
                sArg = tok.Substring(5).Trim 'z(n)? where nn=0..MAX_MEM
                i = System.Math.Abs(ParseInt(sArg))
                i = Math.Abs(GetMem(i))
                If i <= MAX_FLAGS Then
                    Flags(i) = False
                Else
                    sErrMessage = "Invalid indrect address In command CFIND"
                End If
            ElseIf tok.StartsWith("CF ") Then
                'CD n
                'Available available Flags: 0..63 is clear
                sArg = tok.Substring(2).Trim
                i = System.Math.Abs(ParseInt(sArg))
                ' The same absolute-value and inclusive-bound rules apply as for SF.
                If i <= MAX_FLAGS Then
                    Flags(i) = False
                Else
                    sErrMessage = "Invalid flag index In command CF"
                End If
            Else
                sErrMessage = "Invalid type Of CF command"
            End If
        ElseIf tok = "CLRFLGS" Then
            ClearFlags()
        ElseIf tok.StartsWith("STOFLGS") Then
            sArg = tok.Substring(7).Trim
            ' An empty name falls back to Alpha, as in RCLFLGS.
            If sArg.Length = 0 Then sArg = Alpha
            fxStoreFlags(sArg)
        ElseIf tok.StartsWith("RCLFLGS") Then
            sArg = tok.Substring(7).Trim
            If sArg.Length = 0 Then sArg = Alpha
            fxRecallFlags(sArg)
        ElseIf tok.StartsWith("DATA") Then
            If tok.StartsWith("DATAS") Then
                'DATAS
                sArg = tok.Substring(5).Trim
                fxAddStatData(sArg)
            ElseIf tok.StartsWith("DATAM") Then
                'DATAM n    n=0 n=MAX_MEM
                sArg = tok.Substring(5)
                fxAddMemData(sArg)
            ElseIf tok.StartsWith("DATAR") Then
                sArg = tok.Substring(5).Trim
                fxAddVarData(sArg)
            Else
                sErrMessage = "Invalid DATA statement"
            End If
        ElseIf tok.StartsWith("SORT") Then
            If tok.StartsWith("SORTARA") Then
                'SORTARA newArr      array newArr is bubble sorted in ascending order 
                'if newArr does not exist it is created. 
                '  If a previous instance of newArr existed  the new arr "overwrites"  on top of it
                'SORTAR is a non-protected sort,
                'SORTARP would indicate that a protected sort is taking place.(NOT USED HERE NO NEED FOR SORTARP)
                sArg = tok.Substring(7).Trim
                ' An empty argument means Alpha names the array. A False result from the sort is
                ' reported as a bad name.
                If sArg.Length = 0 Then
                    If Not objVarArrs.SortAscending(Alpha) Then sErrMessage = "Invalid name Of array In SORTARA command"
                Else
                    If Not objVarArrs.SortAscending(sArg) Then sErrMessage = "Invalid name Of array In SORTARA command"
                End If
            ElseIf tok.StartsWith("SORTARD") Then
                'SORTARD newArr      array newArr is bubble sorted in ascending order 
                'if newArr does not exist it is created. 
                '  If a previous instance of newArr existed  the new arr "overwrites"  on top of it
                'SORTARD is a non-protected sort,
                'SORTARDP would indicate that a protected sort is taking place.(NOT USED HERE NO NEED FOR SORTARDP)
                sArg = tok.Substring(7).Trim
                If sArg.Length = 0 Then
                    If Not objVarArrs.SortDescending(Alpha) Then sErrMessage = "Invalid name Of array In SORTARD command"
                Else
                    If Not objVarArrs.SortDescending(sArg) Then sErrMessage = "Invalid name Of array In SORTARD command"
                End If
            ElseIf tok = "SORTA" Then
                fxSortMemAscending()
            ElseIf tok = "SORTD" Then
                fxSortMemDescending()
            Else
                sErrMessage = "Undefined type Of SORT command"
            End If
        ElseIf tok.IndexOf("SEARCH") > -1 Then
            If tok.StartsWith("SEARCHA") Then
                BackupStack()
                sArg = tok.Substring("SEARCHA".Length).Trim
                If sArg.Length = 0 Then sArg = Alpha
                ' The arguments are X, Y truncated, Z and T truncated, in that order. BackupStack
                ' runs first because Enter changes the stack.
                Enter(objVarArrs.Search(sArg, Stack(X_STACK_REG), Fix(Stack(Y_STACK_REG)), Stack(Z_STACK_REG), Fix(Stack(T_STACK_REG))))
            ElseIf tok.StartsWith("CSEARCHA") Then
                BackupStack()
                sArg = tok.Substring("CSEARCHA".Length).Trim
                If sArg.Length = 0 Then sArg = Alpha
                Enter(objVarArrs.CircularSearch(sArg, Stack(X_STACK_REG), Fix(Stack(Y_STACK_REG)), Stack(Z_STACK_REG), Fix(Stack(T_STACK_REG))))
            ElseIf tok.StartsWith("MSEARCHA") Then
                BackupStack()
                sArg = tok.Substring("MSEARCHA".Length).Trim
                If sArg.Length = 0 Then sArg = Alpha
                Enter(objVarArrs.MiddleFirstSearch(sArg, Stack(X_STACK_REG), Stack(Y_STACK_REG), Fix(Stack(Z_STACK_REG))))
            ElseIf tok.StartsWith("HSEARCHA") Then
                'HSEARCH HR2 7 5 1 1  ' array Of sorted numbers t z y x 
                BackupStack()
                sArg = tok.Substring("HSEARCHA".Length).Trim
                If sArg.Length = 0 Then sArg = Alpha
                j = objVarArrs.HeuristicSearch(sArg, i, Stack(X_STACK_REG), Fix(Stack(Y_STACK_REG)), Fix(Stack(Z_STACK_REG)), Stack(T_STACK_REG))
                Enter(i)
                Enter(j)
            ElseIf tok.StartsWith("BINSEARCHA") Then
                BackupStack()
                sArg = tok.Substring("BINSEARCHA".Length).Trim
                If sArg.Length = 0 Then sArg = Alpha
                ' k is entered last, after j and i.
                k = objVarArrs.BinarySearch(sArg, Stack(X_STACK_REG), Stack(Y_STACK_REG), i, j)
                Enter(j)
                Enter(i)
                Enter(k)
            ElseIf tok = "SEARCH" Then
                Enter(Search(Stack(X_STACK_REG), Fix(Stack(Y_STACK_REG)), Stack(Z_STACK_REG), Fix(Stack(T_STACK_REG))))
            ElseIf tok = "CSEARCH" Then
                Enter(CircularSearch(Stack(X_STACK_REG), Fix(Stack(Y_STACK_REG)), Stack(Z_STACK_REG), Fix(Stack(T_STACK_REG))))
            ElseIf tok = "MSEARCH" Then
                Enter(MiddleFirstSearch(Stack(X_STACK_REG), Stack(Y_STACK_REG), Fix(Stack(Z_STACK_REG))))
            ElseIf tok = "HSEARCH" Then
                i = HeuristicSearch(Stack(X_STACK_REG), j, Fix(Stack(Y_STACK_REG)), Fix(Stack(Z_STACK_REG)), Stack(T_STACK_REG))
                Enter(j)
                Enter(i)
            End If
        ElseIf tok.StartsWith("RESIZE") Then
            'RESIZE        'resizes array
            'This command will require array name to be placed in the ALPHA register.

            'command syntax:   Description: 
            'RESIZE_variable  1 is optional                                 
            ' variable can be ALPHA register contents, 
            ' 1  = TOS (top Of stack X register)
            'RESIZE solo       'O:Len=5 reg=[0,0,0,0,0]   Solo: Len=6  reg=[0,5,4,3,2,1]
            'RESIZE_t 1        'O:Len=20 reg=[0,5,4,3,2,1] Solo: Len=1 reg=[1]   
            sArg = tok.Substring(6).Trim
            If sArg.Length = 0 Then sArg = Alpha
            objVarArrs.Resize(sArg, Fix(Stack(X_STACK_REG)))
        ElseIf tok = "NOSTACK" Then
            bShowStack = False
        ElseIf tok.StartsWith("FRMT") Then
            ' The format is uppercased. An empty format falls back to DisplayFormat.
            sArg = tok.Substring(4).ToUpper.Trim
            If sArg.Length = 0 Then sArg = DisplayFormat
            Try
                Alpha &= Output(Stack(X_STACK_REG), sArg)
            Catch
                Alpha &= CStr(Stack(X_STACK_REG))
                Console.WriteLine("Formatting failed In FRMT command. Appended unformatted X register To ALpha register.")
            End Try
        ElseIf tok.StartsWith("PRT") Then
            If tok.StartsWith("PRTX") Then
                ' The whole token is passed on, so fxPrtStackReg reads any format that follows the
                ' register letter.
                fxPrtStackReg(Stack(X_STACK_REG), tok, "X")
            ElseIf tok.StartsWith("PRTY") Then
                fxPrtStackReg(Stack(Y_STACK_REG), tok, "Y")
            ElseIf tok.StartsWith("PRTZ") Then
                fxPrtStackReg(Stack(Z_STACK_REG), tok, "Z")
            ElseIf tok.StartsWith("PRTT") Then
                fxPrtStackReg(Stack(T_STACK_REG), tok, "T")

            ElseIf tok.StartsWith("PRTSTK") Then
                ' A bare PRTSTK takes its format from Alpha.
                If tok.Length = 6 Then
                    fxPrtxStack(Alpha) ' dump the type of format that is contained in the ALPHA register
                Else
                    'PRTSTK"ffffffff"
                    fxPrtxStack(tok.Substring(6).Trim) 'just in case there two or more spaces between PRTSTK and "ffffffff"
                End If
            End If
        ElseIf tok.StartsWith("EXIST") Then
            If tok = "EXISTARRNAME" Then
                ' The result is written to the flag numbered by X truncated. The name being
                ' checked is taken from Alpha.
                i = Fix(Stack(X_STACK_REG))
                Flags(i) = objVarArrs.DoesArrNameExist(Alpha)
            ElseIf tok = "EXISTALPHAVAR" Then
                i = Fix(Stack(X_STACK_REG))
                Flags(i) = DoesAlphaVarExist(Alpha)
            Else
                sErrMessage = "Ivalid type Of EXIST command"
            End If
        ElseIf tok.IndexOf("$") >= 0 Then
            If tok = "LEFT$" Then
                ' X gives the number of characters kept. Alpha "HELLO" with X = 2 becomes "HE". An
                ' empty Alpha is left alone.
                If Alpha.Length > 0 Then Alpha = Alpha.Substring(0, Fix(Math.Abs(Stack(X_STACK_REG))))
            ElseIf tok = "RIGHT$" Then
                i = Fix(Math.Abs(Stack(X_STACK_REG)))
                ' This keeps the last i characters. "HELLO" with X = 3 becomes "LLO".
                If Alpha.Length > 0 Then Alpha = Alpha.Substring(Alpha.Length - i, i)

            ElseIf tok = "MID$" Then
                ' Y is a 1-based start and X a length. "HELLO" with Y = 2 and X = 3 becomes "ELL".
                If Alpha.Length > 0 Then Alpha = Alpha.Substring(Fix(Math.Abs(Stack(Y_STACK_REG))) - 1, Fix(Math.Abs(Stack(X_STACK_REG))))
            ElseIf tok = "TRIM$" Then
                If Alpha.Length > 0 Then Alpha = Alpha.Trim
            ElseIf tok = "UCASE$" Then
                If Alpha.Length > 0 Then Alpha = Alpha.ToUpper
            ElseIf tok = "LCASE$" Then
                If Alpha.Length > 0 Then Alpha = Alpha.ToLower
            ElseIf tok = "SWAPCASE$" Then
                If Alpha.Length > 0 Then Alpha = SwapCase(Alpha)

            ElseIf tok = "REV$" Then
                If Alpha.Length > 0 Then Alpha = StrReverse(Alpha)
            ElseIf tok.StartsWith("POS$") Then
                Try
                    sArg = tok.Substring(4).Trim
                    ' The argument names a text variable, and its value is searched for. The
                    ' entered position is 0-based, so "LL" in "HELLO" gives 2. An empty value or
                    ' empty Alpha gives -1.
                    s1 = GetAlphaVarValue(sArg) 'substr
                    If s1.Length > 0 AndAlso Alpha.Length > 0 Then
                        Enter(Alpha.IndexOf(s1)) ' position
                    Else
                        Enter(-1)
                    End If
                Catch
                    sErrMessage = "Error in command POS"
                End Try
            ElseIf tok.StartsWith("LASTPOS$") Then
                Try
                    ' The length plus 1 skips one separator character. "LASTPOS$ S" reads the name
                    ' "S".
                    sArg = tok.Substring("LASTPOS$".Length + 1).Trim
                    s1 = GetAlphaVarValue(sArg) 'substr
                    If s1.Length > 0 AndAlso Alpha.Length > 0 Then
                        Enter(Alpha.LastIndexOf(s1)) ' position
                    Else
                        Enter(-1)
                    End If
                Catch
                    sErrMessage = "Error in command LASTPOS"
                End Try
            ElseIf tok.StartsWith("REPLACE$") Then
                'REPLACE$ old_string,new_string     '"Hello World",H,h   'must use commas s1,s1.Replace(s1,s2)
                BackupStack()
                Try
                    sArg = tok.Substring("REPLACE$".Length).Trim
                    ' Two text-variable names are separated by a comma, and their values are the
                    ' old and new strings.
                    sResults = sArg.Split(",")
                    s1 = GetAlphaVarValue(sResults(0))
                    s2 = GetAlphaVarValue(sResults(1))
                    ' An empty old value is refused because String.Replace throws on an empty
                    ' search string.
                    If s1.Length > 0 Then
                        If Alpha.Length > 0 Then Alpha = Alpha.Replace(s1, s2)
                    Else
                        sErrMessage = "First argument in command REPLACE cannot be an empty string"
                    End If
                Catch
                    sErrMessage = "Error in command REPLACE"
                End Try
            ElseIf tok.StartsWith("FILTER$") Then
                'FILTER$ legal_chars
                sArg = tok.Substring("FILTER$".Length).Trim
                ' The argument names a text variable, and its value is the set of allowed
                ' characters.
                sArg = GetAlphaVarValue(sArg)
                If sArg.Length > 0 Then
                    Alpha = StrFilter(Alpha, sArg)
                Else
                    sErrMessage = "Missing argument in command FILTER"
                End If
            End If

        ElseIf tok = "DSP?" Then
            s1 = GetFormat()
            If s1.Length > 0 Then
                Console.WriteLine("Current display format is {0}", GetFormat())
                ' DisplayFormat is copied to Alpha only when a format is set.
                Alpha = DisplayFormat
            Else
                Console.WriteLine("The current display format is not set.")
            End If
        ElseIf tok.StartsWith("DSTO") Then
            'DSTO nn    'stores X,Y days apart (i.e. true date) in memory registers nn, nn+1
            'ALTERNATIVELY:
            'DSTO_nn   'stores X,Y days apart (i.e. true date) in memory registers nn, nn+1
            sArg = tok.Substring(4).Trim
            ' Y and X are passed to StoreDate in that order.
            StoreDate(sArg, Stack(Y_STACK_REG), Stack(X_STACK_REG))
        ElseIf tok.StartsWith("DRCL") Then
            'DRCL nn    'recalls X,Y days apart (i.e. true date) from memory registers nn, nn+1
            'ALTERNATIVELY:
            'DRCL_nn   'recalls X,Y days apart (i.e. true date) from memory registers nn, nn+1
            sArg = tok.Substring(4).Trim
            RecallDate(sArg, x, y)

            ' x is entered before y.
            Enter(x)
            Enter(y)
        ElseIf tok.StartsWith("ADDDT") Then
            'ADDDTdt_handle
            'Alpha has the properly formated true date value
            sArg = tok.Substring(5).Trim
            ' X is truncated toward zero, so 2.9 gives 2 and -2.9 gives -2. Alpha supplies the
            ' date text.
            AddDt(sArg, Math.Truncate(Stack(X_STACK_REG)), Alpha)
        ElseIf tok.StartsWith("DIFFDT") Then
            'DIFFDTdt_handle1 dt_handle2
            sArg = tok.Substring(6).Trim
            ' The two handles are separated by a single space. A missing second handle raises an
            ' index error, which the Catch reports.
            sResults = sArg.Split(" ")
            Try
                Enter(DiffDt(sResults(0), sResults(1), Alpha))
            Catch
                sErrMessage = "Missing variables in command DIFFDT"
            End Try
        Else
            ' Unknown commands are reported, but the final increment still moves to the next line.
            sErrMessage = "Undefined command line '" & tok & "'"
        End If
        ' This runs for every branch that did not take over PrgmPtr itself. Errors and unknown
        ' commands still advance one line. A test that added 1 ends up two lines further on, which
        ' passes over the following line.
        If bUpdatePrgmPtr Then PrgmPtr += 1
    End Sub

End Class
