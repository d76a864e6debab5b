Imports System.IO
Imports Xunit

Public Class RegressionSolveTests
    <Fact>
    Public Sub RegressionJobGoesOnAtTheNextLine()
        Directory.CreateDirectory(WorkDir)
        File.WriteAllLines(Path.Combine(WorkDir, "XY.CSV"), {"1,2", "2,3.4", "3,4.2", "4,4.8", "5,5.2"})
        ' y = a + b ln x fitted by least squares: b 1.99766, a 2.00725.
        Dim out = Run("LBL MAIN", """XY.CSV", "100", "READDATA2", "100", "LOGXLR", "7", "END")
        Assert.Equal(7, Reg(out, "X"))
        Assert.Equal(1.99765798, Reg(out, "Y"), 7)
        Assert.Equal(2.00724578, Reg(out, "Z"), 7)
    End Sub

    <Fact>
    Public Sub LogTransformRefusesAColumnHoldingZero()
        File.WriteAllLines(Path.Combine(WorkDir, "Z2.CSV"), {"1,5", "0,6", "2,8"})
        File.WriteAllLines(Path.Combine(WorkDir, "Z3.CSV"), {"1,5,3", "0,6,4", "2,8,9"})
        ' Flag 1 (log refused) from both, and the X columns scaled as they are: 1 maps to 1.5.
        Dim out = Run("LBL MAIN", """Z2.CSV", "100", "READDATA2", "101", "0", "1", "NORMDATA2", "STO 1",
                      """Z3.CSV", "200", "READDATA3", "201", "0", "0", "1", "NORMDATA3", "RCL 1", "RCL 102", "RCL 202", "END")
        Assert.Equal({1.0, 1, 1.5, 1.5}, {Reg(out, "T"), Reg(out, "Z"), Reg(out, "Y"), Reg(out, "X")})
    End Sub

    <Fact>
    Public Sub StatisticsFileSavedByNameIsReadFromAlpha()
        File.Delete(Path.Combine(WorkDir, "ST2.TXT"))
        Run("LBL MAIN", "2", "1", "S+", "4", "2", "S+", "SAVESTAT ST2.TXT", "END")
        Dim out = Run("LBL MAIN", """ST2.TXT", "GETSTAT", "MEAN", "END")
        Assert.Equal(1.5, Reg(out, "X"))
        Assert.Equal(3, Reg(out, "Y"))
    End Sub

    <Fact>
    Public Sub IntegrationJob()
        Assert.Equal(Math.E - 1, Reg(Run("LBL MAIN", """EXP", "7", "1E-12", "1", "0", "GAUSSKRONQUAD", "END"), "X"), 12)
        Assert.Equal(8 / 3, Reg(Run("LBL MAIN", """X^2", "7", "1E-12", "2", "0", "GAUSSKRONQUAD2", "END"), "X"), 12)
        ' One Gauss node, and the tabulated panels (tolerance 0) from a = 1 down to b = 0.
        Assert.Equal(1 / 3, Reg(Run("LBL MAIN", """X^2", "1", "1E-12", "1", "0", "GAUSSKRONQUAD", "END"), "X"), 12)
        Assert.Equal(1 - Math.E, Reg(Run("LBL MAIN", """EXP", "7", "0", "0", "1", "GAUSSKRONQUAD", "END"), "X"), 9)
        ' Bounds in reverse order are swapped.
        Assert.Equal(1 / 3, Reg(Run("LBL MAIN", """X^2", "1E-12", "5", "0", "1", "GAUSSLEGQUAD", "END"), "X"), 5)
        ' A wide interval: the Legendre roots are still found in (-1, 1).
        Dim out = Run("LBL MAIN", """X^2", "1E-12", "5", "1000", "0", "GAUSSLEGQUAD", "END")
        Assert.DoesNotContain("Error", out)
        Assert.Equal(1, Reg(out, "X") / (1000.0 ^ 3 / 3), 4)
    End Sub

    <Fact>
    Public Sub SolvingJob()
        Dim out = Run("LBL MAIN", """X^2 2 -", "1E-10", "50", "3", "SOLVEOST", "END")
        Assert.Equal(Math.Sqrt(2), Reg(out, "X"), 12)
        Assert.InRange(Reg(out, "Y"), 1, 10)
        ' SCAN with a named f(x): roots -1 and 1 and the minimum at 0, counted in M(20).
        out = Run("LBL MAIN", """X^2 1 -", "ASTO FX", "CLA", "20", "1E-10", "COPYSTACK", "1E-8", "0.1", "-2", "2", "SCAN FX",
                  "RCL 20", "RCL 21", "RCL 27", "END")
        Assert.Equal({3.0, -1, 1}, {Reg(out, "Z"), Reg(out, "Y"), Reg(out, "X")})
        Assert.Contains("Missing expression for f(x) in SCAN command", Run("LBL MAIN", "CLA", "SCAN", "END"))
    End Sub

    <Fact>
    Public Sub SolversAtExactRootsAndBadBrackets()
        ' An iterate that is exactly a root, and a root at the bracket's lower end.
        Assert.Equal(0.7390851332, Reg(Run("LBL MAIN", """ENTER COS X<>Y -", "1E-12", "50", "1", "SOLVEOST", "END"), "X"), 10)
        Assert.Equal(2, Reg(Run("LBL MAIN", """X^2 4 -", "1E-10", "2", "5", "SOLVEBIN", "END"), "X"))
        ' The same sign at both ends: a message, and the program's stack is still shown.
        Dim out = Run("LBL MAIN", """X^2 2 +", "1E-12", "0", "3", "SOLVEBIN", "42", "END")
        Assert.Contains("same the function sign", out)
        Assert.Equal(42, Reg(out, "X"))
    End Sub
End Class
