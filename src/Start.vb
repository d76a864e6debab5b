''' <summary>
''' Builds a ProgRPNCalc from the program path given as the first argument, then calls ExecLblMain
''' only if CanExecute returns True, and calls ExecProgramByLabelNumber when ExecLblMain returns
''' False.
''' </summary>
Public Module Start
    Sub Main(args As String())
        If args.Length = 0 Then
            Console.WriteLine("Usage: ConsoleRPNCalc1 PROGRAM.txt")
            Return
        End If
        Dim calc As New ProgRPNCalc(args(0))
        If Not calc.CanExecute() Then
            Console.WriteLine("The program cannot run.")
        ElseIf Not calc.ExecLblMain() Then
            calc.ExecProgramByLabelNumber()
        End If
    End Sub
End Module
