' Runs the stored program in sLines from its start or from a label, one line per loop pass. Lines
' whose first word is an RPN token go to ParseToken and other lines to ExecPrgmLine, both sharing
' PrgmPtr and the error flags. An error stops the run unless an On Error handler flag is set;
' afterwards the stack or the failing line is printed.
Partial Public Class ProgRPNCalc
    Inherits RPNCalc


    Public Sub ExecProgram(SelLbl As String)
        Dim sLine As String
        Dim sLineParts() As String
        ClearFlags()
        'Calling (sub-)Program in progress - Label SelLbl specifies the name of the called program (if empty the Program is executed at its beginning )
        If SelLbl = "" Then
            PrgmPtr = 0
        Else
            ' FindLbl's result is an index into LblsIndex, which holds the line number; only a
            ' result above zero counts as found.
            PrgmPtr = FindLbl(SelLbl.Trim.ToUpper)
            If PrgmPtr > 0 Then
                PrgmPtr = LblsIndex(PrgmPtr)
            Else
                Console.WriteLine("Label '" & SelLbl & "' is nonexistent.")
                Exit Sub
            End If
        End If
        RtnCount = 0
        bStop = False
        bErr = False
        ClearErrMessage()
        ErrHandlingLine = -1
        Do
            sLine = sLines(PrgmPtr).Trim
            sLineParts = sLine.Split(" "c)
            If IsAnRpnExprToken(sLineParts(0)) Then 'If line contains an RPN-Calculator mode function
                ParseToken(sLine)
                ' Only RPN lines are advanced here, so ExecPrgmLine must move PrgmPtr itself,
                ' including jumps.
                PrgmPtr += 1
            Else
                ExecPrgmLine(sLine)
            End If
            If sErrMessage.Length > 0 OrElse objVarArrs.GetErrorMessage.Length > 0 Then bErr = True
            If bErr Then
                ' With no handler, bErr stays True and ends the loop.
                If bOnErrGoto = False And bOnErrResumeNext = False Then
                    If sErrMessage.Length > 0 Then
                        Console.WriteLine("Error: " & sErrMessage & ".")
                    Else
                        Console.WriteLine("Error: " & objVarArrs.GetErrorMessage() & ".")
                    End If
                Else
                    Console.WriteLine("Program continues due to active error handler ... ")
                    ' ErrHandlingLine starts at -1 each run, so without a recorded target
                    ' execution continues from the current pointer.
                    If bOnErrGoto And ErrHandlingLine > -1 Then
                        PrgmPtr = ErrHandlingLine
                    End If
                    sErrMessage = ""
                    objVarArrs.ResetErrMessage()
                    bErr = False
                End If
            End If
        Loop While PrgmPtr < sLines.Length And bStop = False And bErr = False
        If bErr = False Then
            If bShowStack Then
                Console.WriteLine("-----------------------------------------------")
                ShowStack()
                Console.WriteLine("-----------------------------------------------")
            End If
            ' Resetting to True makes any suppression of the stack display last for a single run.
            bShowStack = True
        Else
            Console.WriteLine("Program had runtime Error at or related to the following line:")
            ' For RPN lines PrgmPtr was already incremented, so this may show the line after the
            ' failing one.
            Console.WriteLine(PrgmPtr & ": " & sLine)
            If sErrMessage.Length > 0 Then
                Console.WriteLine(sErrMessage & ".")
            Else
                Console.WriteLine(objVarArrs.GetErrorMessage() & ".")
            End If

        End If
    End Sub
    
End Class
