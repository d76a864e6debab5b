Imports Xunit

Public Class TextDisplayTests
    Private Shared Function Lines(out As String) As String()
        Return out.Replace(vbCr, "").Split(ChrW(10))
    End Function

    <Fact>
    Public Sub TextJob()
        ' Alpha starts empty: string commands before any text line do nothing.
        Dim out = Run("LBL MAIN", "3", "LEFT", "UCASE", "AVIEW", """world", "ASTO W", """hello", "ASTO H",
                      "ARCL+W", "AVIEW", """X", "ARCL-H", "AVIEW", """X", "ARCLS+H", "AVIEW", """X", "ARCLS-H", "UCASE", "AVIEW", "END")
        ' ARCL+ appends the variable to alpha and ARCL- puts it in front; the S forms add a space
        ' between, so X with hello becomes X hello or hello X.
        Assert.Equal({"", "helloworld", "helloX", "X hello", "HELLO X"}, Lines(out).Take(5).ToArray())
        ' PROMPT takes the typed 5 into X.
        Assert.Equal(5, Reg(RunWithInput("5" & vbLf, "LBL MAIN", "PROMPT", "END"), "X"))
    End Sub

    <Fact>
    Public Sub DisplayAndDateJob()
        Dim out = Run("LBL MAIN", "2024.0401", "0", "DSTO D2", """WEEK", "1", "ADDDT D2", "VIEWDT D2", "VIEWD D2",
                      "1.23456", "2.5", "3.75", "4.125", "PRTX F2", "PRTXF2", "END")
        Dim shown = Lines(out)
        ' ADDDT with WEEK and 1 moves the stored date seven days on, and VIEWDT and VIEWD must
        ' print the same line.
        Assert.StartsWith("04/08/2024", shown(0))
        Assert.Equal(shown(0), shown(1))
        ' 4.125 is exact in binary, so both forms printing 4.13 shows the tie rounding up; the
        ' space in PRTX F2 is optional.
        Assert.Equal({"4.13", "4.13"}, shown.Skip(2).Take(2).ToArray())
        ' A bare DSP and FIX without digits leave the format as it was.
        Assert.Contains("X: 2.000", Run("LBL MAIN", "FIX 3", "DSP", "FIX A", "2", "END"))
    End Sub

    <Fact>
    Public Sub RegisterRangesAndParityTests()
        Dim out = Run("LBL MAIN", "11", "STO 1", "22", "STO 2", "33", "STO 3", "44", "STO 4", "1.0003", "VIEWREGS",
                      "CLA", "7", "ISODD", "|-O7", "8", "ISODD", "|-O8", "AVIEW", "END")
        ' VIEWREGS 1.0003 lists R1 to R3 but not R4; alpha ends as O8 because the line after 7
        ' ISODD is skipped while the line after 8 ISODD runs.
        Assert.Equal({"Mem(1) = 11", "Mem(2) = 22", "Mem(3) = 33", "O8"}, Lines(out).Take(4).ToArray())
    End Sub

    <Fact>
    Public Sub VectorCommandsStepOneElementAPass()
        Dim out = Run("LBL MAIN", "1", "10", "5", "ARNEWSEQ A", "1", "100", "5", "ARNEWSEQ B", "3", "0", "0", "VCA+ A B",
                      "RRCL A 0", "RRCL A 1", "RRCL A 2", "RRCL A 3", "END")
        ' A holds 10 to 14 and B 100 to 104; adding three elements makes A(0) to A(2) 110, 112,
        ' 114, while A(3) keeps 13.
        Assert.Equal({110.0, 112, 114, 13}, {Reg(out, "T"), Reg(out, "Z"), Reg(out, "Y"), Reg(out, "X")})
        out = Run("LBL MAIN", "1", "10", "5", "ARNEWSEQ B", """X^2", "3", "1", "VCAFX B",
                  "RRCL B 1", "RRCL B 2", "RRCL B 3", "RRCL B 4", "END")
        ' VCAFX squares three elements from index 1, turning 11, 12, 13 into 121, 144, 169, while
        ' B(4) keeps 14.
        Assert.Equal({121.0, 144, 169, 14}, {Reg(out, "T"), Reg(out, "Z"), Reg(out, "Y"), Reg(out, "X")})
        ' The errors name the missing array, not the command.
        Assert.Contains("Variable NOPE does not exist", Run("LBL MAIN", "1", "1", "1", "ARNEWSEQ P", "1", "0", "0", "VCA/ P NOPE", "END"))
        Assert.Contains("Variable NOPE does not exist", Run("LBL MAIN", "1", "0", "0", "VCAS+ NOPE", "END"))
    End Sub
End Class
