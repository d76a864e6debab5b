Imports Xunit

Public Class ProgramFlowTests
    <Fact>
    Public Sub SubroutineTestAndLoopRun()
        ' Sums 1..4 in R2 through a subroutine, looping until R1 reaches 4.
        Dim out = Run("LBL MAIN", "0", "STO 1", "STO 2", "LBL A", "GSB ADD", "4", "RCL 1", "X<Y?", "GTO A",
                      "RCL 2", "END", "LBL ADD", "1", "STO+ 1", "RCL 1", "STO+ 2", "RTN")
        ' X<Y? compares R1 in X with 4 in Y, so the jump back repeats while R1 < 4, and ADD runs
        ' four times before RCL 2.
        Assert.Equal(10, Reg(out, "X"))
    End Sub

    <Fact>
    Public Sub LoadChecksFindLaterDuplicatesAndJumpsWithoutSpace()
        Dim out = Run("LBL MAIN", "GTO A", "END", "LBL B", "2", "END", "LBL C", "3", "END", "LBL A", "4", "END", "LBL A", "5", "END")
        ' Counting from 1, the second LBL A is the program's 13th line; the duplicate stops the
        ' run before any stack is printed, so no X: appears.
        Assert.Contains("Duplicate label A at line 13", out)
        Assert.DoesNotContain("X:", out)
        ' GTO10, with no space, still reaches LBL 10.
        Assert.Equal(5, Reg(Run("LBL MAIN", "1", "GTO10", "END", "LBL 10", "5", "END"), "X"))
    End Sub

    <Fact>
    Public Sub RegisterTestsWithOrEqualRun()
        ' 5 >= R50 runs 100; 100 <= R50 fails and skips 200; Y?>= (Y 5) runs 300.
        Dim out = Run("LBL MAIN", "5", "STO 50", "CLST", "5", "X?>=50", "100", "X?<=50", "200", "Y?>=50", "300", "END")
        Assert.Equal(300, Reg(out, "X"))
        Assert.Equal(100, Reg(out, "Y"))
        ' Z and T hold 5 too: Z?>= and T?<= both hold.
        out = Run("LBL MAIN", "5", "STO 50", "ENTER", "ENTER", "ENTER", "Z?>=50", "100", "T?<=50", "200", "END")
        Assert.Equal({100.0, 200}, {Reg(out, "Y"), Reg(out, "X")})
    End Sub

    <Fact>
    Public Sub LoopCountersAndBackwardJumps()
        ' R1 = 5: DSL and DSLIND (through R3) run the body the same number of times.
        Dim body = {"LBL MAIN", "5", "STO 1", "0", "STO 2", "1", "STO 3", "LBL A", "1", "STO+ 2", "", "GTO A", "RCL 2", "END"}
        For Each counter In {"DSL 1", "DSLIND 3", "DSL41 1", "DSLIND41 3"}
            ' Index 10 is the empty slot after STO+ 2, so each counter sits between the body and
            ' GTO A; with R1 = 5, every form must let the body run six times.
            body(10) = counter
            Assert.Equal(6, Reg(Run(body), "X"))
        Next
        Dim out = Run("LBL MAIN", "0", "STO 1", "1", "STO+ 1", "RCL 1", "3", "X<=Y?", "GTO E", "JUMP -6", "LBL E", "RCL 1", "END")
        ' JUMP -6 counts back from its own line to the 1 before STO+ 1, and X<=Y? holds once 3 <=
        ' R1, so the loop ends with R1 at 3.
        Assert.Equal(3, Reg(out, "X"))
    End Sub

    <Fact>
    Public Sub IndirectFlagCommandsAndGroupTestFromAlpha()
        Dim out = Run("LBL MAIN", "7", "STO 20", "SFIND 20", "FS? 7", "100", "FC?IND 20", "200",
                      "CFIND 20", "FC?IND 20", "300", "SF 3", "SF 5", """101", "3", "GFTEST?", "400", "END")
        ' SFIND 20 and CFIND 20 set and clear flag 7, the number in R20, so FS? 7 runs the 100,
        ' the first FC?IND skips the 200 and the second runs the 300; with 101 in alpha, 3 in X
        ' and flags 3 and 5 set, GFTEST? runs the 400.
        Assert.Equal(400, Reg(out, "X"))
        Assert.Equal(3, Reg(out, "Y"))
        Assert.Equal(300, Reg(out, "Z"))
        Assert.Equal(100, Reg(out, "T"))
        ' Flags recalled from a variable never stored: an error, not a crash.
        Assert.Contains("Invalid named variable", Run("LBL MAIN", "SF 3", "RCLFLGS NOPE", "END"))
    End Sub

    <Fact>
    Public Sub LabelPromptAsksAgainAfterBadInput()
        Dim out = RunWithInput("abc" & vbLf & "2" & vbLf, "LBL A", "1", "END", "LBL B", "2", "END")
        ' The answer abc is refused and the label is asked for again, so the 2 that follows runs
        ' B.
        Assert.Equal(2, Reg(out, "X"))
        ' Input that ends after a refused answer runs nothing, so no stack is printed.
        Assert.DoesNotContain("X:", RunWithInput("abc" & vbLf, "LBL A", "1", "END"))
    End Sub

    <Fact>
    Public Sub LabelsCalledThroughAlphaReturnToTheCaller()
        Dim out = Run("LBL MAIN", "1", """GSB SUB", "XEQ", "2", "END", "LBL SUB", "10", "+", "RTN")
        ' XEQ runs the GSB SUB text in alpha: 1 + 10 = 11 returns to MAIN, and the 2 lifts it to
        ' Y.
        Assert.Equal(11, Reg(out, "Y"))
        Assert.Equal(2, Reg(out, "X"))
        out = Run("LBL MAIN", """GSB F", "1E-8", "0", "1", "INTEG", "7", "END", "LBL F", "X^2", "RTN")
        ' Exactly one stack is printed: running F for INTEG adds none of its own.
        Assert.Equal(1, out.Split({"X:"}, StringSplitOptions.None).Length - 1)
        Assert.Equal(7, Reg(out, "X"))
        Assert.Equal(1 / 3, Reg(out, "Y"), 9)
        ' A label that uses GSB, called by XEQ from a subroutine: flag and return address survive.
        out = Run("LBL MAIN", "SF 4", "GSB S", "FS? 4", "99", "END", "LBL S", """GSB F", "3", "XEQ", "RTN",
                  "LBL F", "CF 4", "GSB G", "RTN", "LBL G", "1", "+", "RTN")
        ' G turns the 3 into 4, left in Y; 99 shows only if flag 4 is still set back in MAIN after
        ' F's CF 4.
        Assert.Equal(99, Reg(out, "X"))
        Assert.Equal(4, Reg(out, "Y"))
    End Sub

    <Fact>
    Public Sub ErrorHandlerSurvivesALabelRunThroughAlpha()
        Dim out = Run("LBL MAIN", "ONERRGOTO H1", "1", "0", "/", "END", "LBL H1", "ONERRGOTO H2", "3", """GSB CUBE", "XEQ",
                      "0", "/", """NEXT", "AVIEW", "99", "END", "LBL H2", "42", "END", "LBL CUBE", "ENTER", "ENTER", "*", "*", "RTN")
        Assert.DoesNotContain("NEXT", out)
        Assert.Equal(42, Reg(out, "X"))
        ' CUBE leaves 27, and the division by 0 after it must reach the H2 set before the call, so
        ' NEXT is never shown, 42 lands in X and 27 stays in Z.
        Assert.Equal(27, Reg(out, "Z"))
    End Sub
End Class
