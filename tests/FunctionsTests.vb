Imports Xunit

Public Class FunctionsTests
    ''' <summary>
    ''' Each S+ takes x from X and y from Y, so x runs 1 to 6 while y runs 2.1 to 12.3.
    ''' </summary>
    Private Shared ReadOnly Points As String() = {"LBL MAIN", "2.1", "1", "S+", "3.9", "2", "S+", "6.2", "3", "S+",
                                                   "7.8", "4", "S+", "10.1", "5", "S+", "12.3", "6", "S+"}

    ''' <summary>
    ''' The points and the given lines share one MAIN label, closed by the appended END.
    ''' </summary>
    Private Shared Function WithPoints(ParamArray lines() As String) As String
        Return Run(Points.Concat(lines).Concat({"END"}).ToArray())
    End Function

    <Fact>
    Public Sub FunctionsJob()
        ' SQRT then X^2 must give back 2, and IERF must undo ERF at 0.5.
        Dim out = Run("LBL MAIN", "2", "SQRT", "X^2", "0.5", "ERF", "IERF", "END")
        Assert.Equal(0.5, Reg(out, "X"), 6)
        Assert.Equal(2, Reg(out, "Y"), 12)
        ' The first prime after 0, or after a negative number, is 2.
        out = Run("LBL MAIN", "0", "NEXTPRIME", "-5", "NEXTPRIME", "END")
        Assert.Equal({2.0, 2}, {Reg(out, "Y"), Reg(out, "X")})
    End Sub

    <Fact>
    Public Sub StatisticsJob()
        Dim out = WithPoints("LRXY")
        ' Least squares on the points: slope 35.6 / 17.5 = 2.034286 ends in X, intercept 7.0667 -
        ' 2.034286 * 3.5 = -0.053333 in Y.
        Assert.Equal(2.034286, Reg(out, "X"), 6)
        Assert.Equal(-0.053333, Reg(out, "Y"), 6)
        ' Deviation products about the means 2.5 and 4.5 sum to 6, and COV gives 6 / 4 = 1.5,
        ' dividing by the count rather than by count minus one.
        Assert.Equal(1.5, Reg(Run("LBL MAIN", "2", "1", "S+", "4", "2", "S+", "7", "3", "S+", "5", "4", "S+", "COV", "END"), "X"))
        ' Data added by DATAS drops the earlier fit, as S+ does: YHAT gives the no-fit value.
        Assert.Equal(2.0E+99, Reg(Run("LBL MAIN", "CLEARSIGMA", "DATAS 1,2,2,4,3,6.5", "LRXY", "DATAS 4,20", "5", "YHAT", "END"), "X"))
    End Sub

    <Fact>
    Public Sub SpecialFunctions()
        Dim out = Run("LBL MAIN", "2", "5", "IGAMMA", "0.5", "3", "IGAMMA", "0.5", "IERF", "END")
        Assert.Equal(0.9595723, Reg(out, "T"), 6)
        Assert.Equal(0.9856941, Reg(out, "Y"), 6)
        ' The inverse error function of 0.5 is 0.476936.
        Assert.Equal(0.476936, Reg(out, "X"), 6)
        Assert.Equal(4.7439, Reg(Run("LBL MAIN", "2", "0.95", "IIGAMMA", "END"), "X"), 3)
        ' SUMPWRTOL drops its three operands: T (9) fills the stack.
        out = Run("LBL MAIN", "9", "1E-10", "1", "0.5", "SUMPWRTOL", "END")
        Assert.Equal(1, Reg(out, "X"), 7)
        Assert.Equal(9, Reg(out, "Y"))
    End Sub

    <Fact>
    Public Sub RegisterFillAndNegativeIndirectPointer()
        ' MFILLINTRND fills R1 to R4, the range that 1.0004 gives; STOIND 5 stores 7 through the
        ' pointer -20 held in R5, and RCLIND 5 reads it back, lifted to Z by the two recalls.
        Dim out = Run("LBL MAIN", "1.0004", "20", "10", "MFILLINTRND", "-20", "STO 5", "7", "STOIND 5", "CLST", "RCLIND 5", "RCL 1", "RCL 4", "END")
        Assert.Equal(7, Reg(out, "Z"))
        For Each r In {"X", "Y"}
            Assert.InRange(Reg(out, r), 10, 20)
            Assert.Equal(Math.Floor(Reg(out, r)), Reg(out, r))
        Next
    End Sub

    <Fact>
    Public Sub MemCopyAndMemSwapStartAtTheRegisterInTheFraction()
        ' R5-R7 = 11 22 33, then R1-R2 and R6-R7 swapped.
        Dim out = Run("LBL MAIN", "11", "STO 1", "22", "STO 2", "33", "STO 3", "3", "1.0005", "MEMCOPY", "2", "1.0006", "MEMSWAP",
                      "RCL 5", "RCL 6", "RCL 7", "RCL 1", "END")
        ' After the swap R6 holds 11, R7 22 and R1 22, so the four recalls read 11, 11, 22, 22
        ' from T down to X.
        Assert.Equal({11.0, 11, 22, 22}, {Reg(out, "T"), Reg(out, "Z"), Reg(out, "Y"), Reg(out, "X")})
    End Sub

    <Fact>
    Public Sub ConversionsKeepQuadrantAndCarrySixty()
        ' With x = -3 in X and y = 4 in Y, R->P gives radius 5 and angle atan2(4, -3) = 2.2143 in
        ' the second quadrant; HMS+ adds 1h20m and 0h40m, carrying 60 minutes into 2.0, and a
        ' third of an hour becomes 0.20.
        Dim out = Run("LBL MAIN", "4", "-3", "R->P", "1.2", "0.4", "HMS+", "0.33333333", "->HMS", "END")
        Assert.Equal(0.2, Reg(out, "X"), 10)
        Assert.Equal(2, Reg(out, "Y"), 10)
        Assert.Equal(5, Reg(out, "Z"), 10)
        Assert.Equal(2.2143, Reg(out, "T"), 4)
    End Sub

    <Fact>
    Public Sub NormalDistributionBelowZero()
        Dim out = Run("LBL MAIN", "-1", "Q_CDF", "-2.5", "Q_CDF", "END")
        ' Q_CDF gives the lower tail of the standard normal: 0.158655 below -1 and 0.0062097 below
        ' -2.5.
        Assert.Equal(0.158655, Reg(out, "Y"), 6)
        Assert.Equal(0.0062097, Reg(out, "X"), 6)
    End Sub

    <Fact>
    Public Sub ConfidenceIntervals()
        Dim out = WithPoints("0.95", "CISDEVX")
        ' The interval bounds come back upper in Z and lower in X.
        Assert.Equal(4.685, Reg(out, "Z"), 3)
        Assert.Equal(1.168, Reg(out, "X"), 3)
        out = WithPoints("LRXY", "0.95", "5", "CIYHAT")
        ' Both intervals centre on the fitted value at x = 5, 2.034286 * 5 - 0.053333 = 10.1181;
        ' CIYHATFIT gives the narrower one, half-width 0.2948 against 0.6175.
        Assert.Equal(10.7356, Reg(out, "Z"), 4)
        Assert.Equal(9.5006, Reg(out, "X"), 4)
        out = WithPoints("LRXY", "0.95", "5", "CIYHATFIT")
        Assert.Equal(10.4129, Reg(out, "Z"), 4)
        Assert.Equal(9.8233, Reg(out, "X"), 4)
    End Sub
End Class
