Imports System.IO
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Runs a program file through the start, as a user does, and returns what it printed.
Public Module Runner
    Public ReadOnly WorkDir As String = Path.Combine(Path.GetTempPath(), "rpncalc-tests")

    Public Function Run(ParamArray lines() As String) As String
        Return RunWithInput("", lines)
    End Function

    Public Function RunWithInput(input As String, ParamArray lines() As String) As String
        Directory.CreateDirectory(WorkDir)
        Environment.CurrentDirectory = WorkDir
        Dim file = Path.Combine(WorkDir, "PROGRAM.TXT")
        System.IO.File.WriteAllLines(file, lines)
        Dim out As New StringWriter()
        Dim oldOut = Console.Out, oldIn = Console.In
        Console.SetOut(out)
        Console.SetIn(New StringReader(input))
        Try
            Start.Main(New String() {file})
        Finally
            Console.SetOut(oldOut)
            Console.SetIn(oldIn)
        End Try
        Return out.ToString()
    End Function

    ' The value of a stack register (X, Y, Z or T) in the last stack the run printed.
    Public Function Reg(output As String, name As String) As Double
        Dim value = output.Substring(output.LastIndexOf(vbLf & name & ": ") + name.Length + 3)
        Return Double.Parse(value.Split(ChrW(10))(0).Trim(), Globalization.CultureInfo.InvariantCulture)
    End Function
End Module
