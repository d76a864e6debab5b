Imports Xunit

Public Class StartTests
    <Fact>
    Public Sub RunsLabelMainAndPrintsTheStack()
        Dim out = Run("LBL MAIN", "3", "4", "+", "STO 5", "RCL 5", "2", "*", "END")
        Assert.Equal(14, Reg(out, "X"))
        Assert.Equal(7, Reg(out, "Y"))
    End Sub

    <Fact>
    Public Sub WithoutMainAsksForTheLabelByNumber()
        Dim out = RunWithInput("2" & vbLf, "LBL A", "1", "END", "LBL B", "2", "END")
        ' Without LBL MAIN the labels are listed by number, B as 2, and the answer 2 runs B and
        ' prints its stack.
        Assert.Contains("2  B", out)
        Assert.Equal(2, Reg(out, "X"))
    End Sub
End Class
