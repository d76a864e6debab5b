Imports Xunit

Public Class ArrayTests
    ' A = 10 12 14 16 18, named in Alpha.
    Private Shared ReadOnly NewA As String() = {"LBL MAIN", """A", "2", "10", "4", "ARNEWSEQ"}

    Private Shared Function RunOnA(ParamArray lines() As String) As String
        Return Run(NewA.Concat(lines).Concat({"END"}).ToArray())
    End Function

    <Fact>
    Public Sub ArraysJob()
        ' A(1) = 5, sorted: 5 10 14 16 18; 14 is then found at index 2.
        Dim out = RunOnA("5", "RSTO A 1", "SORTARA A", "RRCL A 0", "STO 1", "0", "0", "0", "14", "SEARCHA", "RCL 1")
        Assert.Equal(5, Reg(out, "X"))
        Assert.Equal(2, Reg(out, "Y"))
    End Sub

    <Fact>
    Public Sub PointerCommands()
        ' Bare RSTO+, RSTO and RRCL+ take the array from Alpha and the index from the stack.
        Dim out = RunOnA("1", "7", "RSTO", "CLST", "1", "RRCL+", "2", "RIDX", "GETRDIX")
        Assert.Equal(2, Reg(out, "X"))
        Assert.Equal(8, Reg(out, "Z"))
        Assert.Equal(17, Reg(RunOnA("1", "5", "RSTO+", "RRCL A 1"), "X"))
        Assert.Equal(4, Reg(RunOnA("ARGETSIZE"), "X"))
        Assert.Equal(1, Reg(RunOnA("1", "RESIZE A", "ARGETSIZE A"), "X"))
        ' DATAR on an existing array keeps its size.
        Assert.Equal(5, Reg(Run("LBL MAIN", """A", "9", "ARNEW", "5", "RSTO A 7", "DATAR A,0,1,2", "RRCL A 7", "END"), "X"))
    End Sub

    <Fact>
    Public Sub CopyAndSwap()
        Dim out = RunOnA("""B", "1", "1", "2", "ARNEWSEQ", "ARSWAP A B", "RRCL A 0", "RRCL B 0", """A", "ARCOPY , E", "RRCL E 2")
        Assert.Equal(1, Reg(out, "Z"))
        Assert.Equal(10, Reg(out, "Y"))
        Assert.Equal(3, Reg(out, "X"))
        ' A pair written without a space after the comma is two names.
        Assert.Equal(12, Reg(RunOnA("ARCOPY A,F", "RRCL F 1"), "X"))
        ' ARNEWINTRND includes its upper bound, as ARFILLINTRND does: 300 values from 1 to 5.
        out = Run("LBL MAIN", """R", "5", "1", "300", "ARNEWINTRND", "SORTARD R", "RRCL R 0", "SORTARA R", "RRCL R 0", "END")
        Assert.Equal(5, Reg(out, "Y"))
        Assert.Equal(1, Reg(out, "X"))
    End Sub

    <Fact>
    Public Sub NamesOfAnyCharactersOrLengthAndMissingNames()
        ' A name with characters coded below 47 ("-"), and one of 70 letters, are stored and found.
        For Each name In {"-1", New String("L"c, 70)}
            Assert.Equal(7, Reg(Run("LBL MAIN", """" & name, "3", "ARNEW", "7", "RSTO " & name & " 2", "RRCL " & name & " 2", "END"), "X"))
        Next
        Assert.Contains("Array 'NOPE' does not exist", Run("LBL MAIN", """NOPE", "1", "2", "ARFILLSEQ", "END"))
    End Sub

    <Fact>
    Public Sub SortAndSearch()
        Assert.Equal(18, Reg(RunOnA("SORTARD A", "RRCL A 0"), "X"))
        ' BINSEARCHA sorts a descending array ascending first: 16 at index 3.
        Assert.Equal(3, Reg(RunOnA("SORTARD A", "0", "16", "BINSEARCHA"), "X"))
        Dim out = Run("LBL MAIN", "DATAM 0,10,12,14,16,18", "0", "0", "-1", "16", "HSEARCH", "END")
        Assert.Equal(3, Reg(out, "X"))
        Assert.Equal(2, Reg(out, "Y"))
        Assert.Equal(10, Reg(RunOnA("0", "0", "1", "10", "CSEARCHA"), "Y"))
    End Sub
End Class
