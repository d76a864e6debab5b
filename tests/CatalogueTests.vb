Imports Xunit

Public Class CatalogueTests
    <Fact>
    Public Sub EveryFamilyOfNamesRunsFromAProgramLine()
        Dim out = Run("LBL MAIN", "6", "5", "1.5", "F_PDF", "STO 1", "0.975", "INVQ_CDF", "STO 2", """TURN LEFT AT THE MIDDLE", "AVIEW", "2", "LEFT", "AVIEW",
                      "77", "STO 5", "1", "2", "3", "4", "X<> 5", "RCL 5", "VIEWMEM 1", "VIEWMEM 2", "END")
        ' LEFT with 2 keeps the first two characters of alpha, so the second AVIEW shows TU;
        ' carriage returns are stripped so the check holds with either line ending.
        Assert.Contains("TURN LEFT AT THE MIDDLE" & vbLf & "TU" & vbLf, out.Replace(vbCr, ""))
        Assert.Contains("Mem(1) = 0.2657955190", out)
        Assert.Contains("Mem(2) = 1.960", out)
        ' X<> 5 trades the 4 in X for the 77 in R5, and RCL 5 pushes the 4 back, lifting 77 to Y
        ' and dropping the 1 off T.
        Assert.Equal(4, Reg(out, "X"))
        Assert.Equal(77, Reg(out, "Y"))
        Assert.Equal(3, Reg(out, "Z"))
        Assert.Equal(2, Reg(out, "T"))
        out = Run("LBL MAIN", "24", "LASTPRIME", "4.5", "LNGAMMA", "END")
        Assert.Equal(2.45373657084244, Reg(out, "X"), 12)
        ' LASTPRIME of 24 leaves 23, lifted to Y by the 4.5.
        Assert.Equal(23, Reg(out, "Y"))
    End Sub
End Class
