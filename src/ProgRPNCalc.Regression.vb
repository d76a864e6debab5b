Imports System.IO
Imports System.Math

Partial Public Class ProgRPNCalc : Inherits RPNCalc

    Private Sub ReadData2() 'This read 2-column C1, C2 data in XY pairs from a CSV file into a storage block in the data memory for subsequent analysis.
        Dim sInputData As String 'Input line
        Dim sRawInput() As String 'Input values from comma-delimited file
        Dim DataAddr, BlockAddr, NF As Integer
        Dim oSR As StreamReader
        If My.Computer.FileSystem.FileExists(Alpha) Then 'Read this file.
            oSR = New StreamReader(Alpha)
            BlockAddr = CInt(Fix(Stack(X_STACK_REG))) 'Get storage address for the data block
            NF = 0 'Counts the input data values 
            ' Block layout used by every command here: [BlockAddr] holds the variables per
            ' pattern, [BlockAddr+1] holds the pattern count, and the patterns follow packed back
            ' to back.
            DataAddr = BlockAddr + 2 'Starting point for storing data (first two locations hold the number of variables in one pattern and the number of patterns)
            'Initiate reading from this file by skipping the header record if one exists.  Presently, no care for a header record.
            Do Until oSR.EndOfStream
                sInputData = oSR.ReadLine 'Get a new input line that has two values read from the file
                sRawInput = sInputData.Split(","c) 'Read this new input line from the file 
                ' Both cells are checked before either is written, so memory never holds half a
                ' pattern. Reading stops at the first pattern that does not fit.
                If IsIndexValid(DataAddr) And IsIndexValid(DataAddr + 1) Then 'Write the new X, Y values in the next available location in the data memory.
                    ' Each line needs at least two comma-separated fields, and fields after the
                    ' second are ignored. A header line is passed to ParseDbl like any other line.
                    SetMem(DataAddr, ParseDbl(sRawInput(0))) 'Entering the value of X in the next available location in the data memory.
                    SetMem(DataAddr + 1, ParseDbl(sRawInput(1))) 'Entering the value of Y in the next available location in the data memory.
                    DataAddr = DataAddr + 2 'Increasing the next index into the data storage 
                    NF = NF + 1 'Counts the input data values
                Else
                    Console.WriteLine("Extra input data in ReadData2 are ignored.")
                    Exit Do
                End If
            Loop
            ' The header is written after the loop, so NF counts only the patterns actually
            ' stored. A file with no lines gives a count of 0.
            SetMem(BlockAddr, 2) 'The first element of the data block is always the number of variables in one pattern.
            SetMem(BlockAddr + 1, NF) 'The second element is the number of data patterns, or input-output pairs.
            oSR.Close() 'Get ready to close the input file
            Enter(NF) 'enter the number of data patterns on the display
        Else
            sErrMessage = "Cannot open file " & Alpha & " in READDATA2 command"
        End If
    End Sub 'ReadData2

    ''' <summary>
    ''' Rewrites a two-column block in place: an optional natural log per column, then per-column
    ''' min-max scaling. A completion flag ends up in X.
    ''' </summary>
    Private Sub NormalizeData2(StartIdx As Integer, Optional bLogX As Boolean = False, Optional bLogY As Boolean = False)
        'Converts 2-column X, Y data into HP model Normalized Data Storage format where each row is a data pattern
        Dim IX, NF As Integer 'Index for the flattened array of input data, number of patterns
        Dim Mins(2), Maxs(2), Rngs(2) As Double
        Dim D(,) As Double 'Declares the array without establishing its size
        Dim bNegX, bNegY, ConstData As Boolean
        Dim iFlag As Integer
        'Initialize variables
        bNegX = False : bNegY = False 'Used to determine whether data has any negative or zero values (when needed for log transforms)
        ConstData = False 'Tested for a constant variable
        ' This is the flag left in X. 2 means everything ran as requested. 1 means a requested log
        ' was refused but scaling still ran on the raw values. 0 means a constant column stopped
        ' the run.
        iFlag = 2 'Assume everything will complete properly)
        ' StartIdx must point at the pattern-count cell of a block, which is BlockAddr + 1 in the
        ' layout ReadData2 writes. Patterns are then read from StartIdx + 1 onward, two values
        ' each.
        NF = GetMem(StartIdx) 'Get size of data table from the memory 
        ReDim D(NF, 2) 'Dimension the array to its right size with NF rows and 2 columns.
        IX = StartIdx
        For Row = 1 To NF
            For Col = 1 To 2 'Note that sometimes this routine will have to use an augmented vector with the intercept term or noise variable to set it to the ONE state.
                IX = IX + 1 'A pattern of the input variables is stored in a complete row, 2 columns, of the array D.
                D(Row, Col) = GetMem(IX) 'Each pattern is stored contiguously in memory, so this loads the data vector of input variables into the appropriate procedure variable
            Next
            ' Values at or below zero block a log transform. Every row is checked, so one such
            ' value refuses the log for the whole column.
            If D(Row, 1) <= 0 Then bNegX = True 'Check for any negative or zero data in X or Y if Log transforms are implied.
            If D(Row, 2) <= 0 Then bNegY = True
        Next
        'Transform the X data into logarithmic values if flagged
        If bLogX And Not bNegX Then
            For Row = 1 To NF
                D(Row, 1) = Log(D(Row, 1)) 'Take logarithm of the original value and replace it in the array
            Next
        ElseIf bLogX And bNegX Then
            Console.WriteLine("Cannot transform X data into logarithm values!")
            iFlag = 1
        End If
        'Transform the Y data into logarithmic values if flagged
        If bLogY And Not bNegY Then
            For Row = 1 To NF
                D(Row, 2) = Log(D(Row, 2)) 'Take logarithm of the original value and replace it in the array
            Next
        ElseIf bLogY And bNegY Then
            Console.WriteLine("Cannot transform Y data into logarithm values!")
            iFlag = 1
        End If
        'Now find the min and max values in each column of the array.
        For Col = 1 To 2 'Initialize
            Mins(Col) = HIGHEST_VAL 'Load the highest possible VB real number to represent the smallest value in this array column, C
            ' Double.MinValue is the most negative Double, not the smallest positive one, so any
            ' data value replaces it.
            Maxs(Col) = Double.MinValue 'Load the lowest possible VB real number to represent the largest value in the array column, C 
        Next
        'Find actual minimum and maximum values in the array column and enter them into the appropriate arrays per column
        For Row = 1 To NF 'Scan rows vertically 
            For Col = 1 To 2 'Scan the two elements in each row as two columns in order
                If D(Row, Col) < Mins(Col) Then Mins(Col) = D(Row, Col) 'Check for new smallest value
                If D(Row, Col) > Maxs(Col) Then Maxs(Col) = D(Row, Col) 'Check for new largest value
            Next
        Next
        'Get the ranges and check for non-variable columns in the input data
        For Col = 1 To 2
            Rngs(Col) = Maxs(Col) - Mins(Col) 'Get the range of this array column
            ' A zero range would make the scaling below divide by zero, so any constant column
            ' aborts the whole block. The test runs after the log step, so it checks the
            ' transformed values.
            If Rngs(Col) = 0 Then 'This column has no nonzero range so tests for a constant column.
                Select Case Col
                    Case 1
                        ConstData = True
                        Console.WriteLine("Variable X has the same value in each element.")
                    Case 2
                        ConstData = True
                        Console.WriteLine("Variable Y has the same value in each element.")
                End Select
            End If
        Next
        ' On this path nothing is written back, so the block keeps its original values, including
        ' any column whose log was computed.
        If ConstData Then
            sErrMessage = "Error in transforming data using command NORMDATA2"
            BackupStack()
            Enter(0)
        Else
            'Recalculate the value of each array element to its normalized value if the range of a column is not zero to avoid a divide by zero.
            For Row = 1 To NF
                For Col = 1 To 2
                    ' Maps each column onto the range 1 to 2. With min 3 and max 7, a value of 5
                    ' becomes 1 + 2/4 = 1.5. Values never fall below 1, so a later Log or negative
                    ' power applied to normalized data stays finite. Rngs cannot be zero here
                    ' because the branch above stops on any constant column.
                    D(Row, Col) = 1 + (D(Row, Col) - Mins(Col)) / Rngs(Col)
                Next
            Next Row
            'Reload the elements of the flattened vector, FI with the normalized data
            IX = StartIdx
            For Row = 1 To NF
                For Col = 1 To 2
                    IX = IX + 1
                    SetMem(IX, D(Row, Col))
                Next
            Next
            BackupStack()
            Enter(iFlag) 'Puts the completion flag in X.
        End If
    End Sub 'NormalizeData2
    'MultiCollinearity occurs with an approach where the X-matrix of independent variable values is singular with the determinant of Xtranspose * X being small. 
    'Note that variables X and Y or the data itself may be log-transformed but the coefficients estimated in the multi-linear regression may also be transformed
    'into the original variables.  

    'Reads a set of data with one dependent and two independent variables into a storage block from a CSV file to 
    'prepare for a multiple linear regression
    Private Sub ReadData3()
        Dim sInputData As String 'Input line
        Dim sRawInput() As String 'Input values from comma-delimited file
        Dim DataAddr, BlockAddr, NF As Integer
        Dim oSR As StreamReader
        If My.Computer.FileSystem.FileExists(Alpha) Then 'Read this file.
            oSR = New StreamReader(Alpha) 'Assign reader object to this file
            BlockAddr = CInt(Fix(Stack(X_STACK_REG))) 'Get storage address for the data block
            DataAddr = BlockAddr + 2 'Starting point for storing data (first two storage locations in the block store the number of variables and the number of data patterns)
            NF = 0
            'Initiate reading from this file by skipping the header record if one exists.  Stay with default name of field variables
            Do Until oSR.EndOfStream
                sInputData = oSR.ReadLine 'Get a new input line
                sRawInput = sInputData.Split(","c) 'Read this new input line from the file 
                'Reads the input line into its appropriate memory location
                If IsIndexValid(DataAddr) AndAlso IsIndexValid(DataAddr + 1) AndAlso IsIndexValid(DataAddr + 2) Then
                    ' Each line needs at least three fields. ExecMLR and ExecBestMLR fit the third
                    ' column against the first two.
                    SetMem(DataAddr, ParseDbl(sRawInput(0))) 'Entering the value of the dependent variable in the next location in the data memory for such values.
                    SetMem(DataAddr + 1, ParseDbl(sRawInput(1))) 'Value of X1
                    SetMem(DataAddr + 2, ParseDbl(sRawInput(2))) 'Value of X2
                    DataAddr = DataAddr + 3 'Increasing the next index to the data storage 
                    NF = NF + 1 'Counts the input data values   
                Else
                    Console.WriteLine("Extra input data in ReadData3 are ignored.")
                    Exit Do
                End If
            Loop
            ' The header is written after the loop, so the count covers only stored patterns. An
            ' empty file gives 0.
            SetMem(BlockAddr, 3) 'The first element of the data block is always the number of variables in one pattern.
            SetMem(BlockAddr + 1, NF) 'The second element is the number of data patterns, or input-output pairs.
            oSR.Close() 'Get ready to close the input file
            Enter(NF) 'enter the number of data patterns on the display
        Else
            sErrMessage = "Cannot open file " & Alpha & " in READDATA3 command"
        End If
    End Sub 'ReadData3

    'Normalizes a data file in block storage format into a normalized data file
    Private Sub NormalizeData3(StartIdx As Integer, Optional bLogX As Boolean = False, Optional bLogY As Boolean = False, Optional bLogZ As Boolean = False)
        'Converts 3-column X Y Z data into HP model Normalized Data Storage format where each row is a data pattern and the three variables are in order from left to right.
        Dim IX, NF As Integer 'Index for the flattened array of input data, number of patterns
        Dim Mins(3), Maxs(3), Rngs(3) As Double
        Dim D(,) As Double 'Declares the array to enable its dimensions to be set later
        Dim bNegX, bNegY, bNegZ, ConstData As Boolean
        Dim iFlag As Integer
        'Initialize variables
        bNegX = False : bNegY = False : bNegZ = False 'Assume the data has no negative or zero values
        ConstData = False 'Tested for a constant variable
        iFlag = 2 'Assume the calculation will end with no problems such as undefined logarithms.
        ' StartIdx must point at the pattern-count cell (BlockAddr + 1). Patterns are read from
        ' StartIdx + 1 onward, three values each.
        NF = GetMem(StartIdx) 'Get size of data table from the memory 
        ReDim D(NF, 3) 'Dimension the array to its right size with NF rows and 3 columns.
        'Tests for negative or zero data values in case a log transformation is indicated
        IX = StartIdx
        For Row = 1 To NF
            For Col = 1 To 3 'Note that sometimes this routine will have to use an augmented vector with the noise variable set to the ONE state.
                IX = IX + 1 'A pattern of the input variables is stored in a complete row, 3 columns, of the array D.
                D(Row, Col) = GetMem(IX) 'Each pattern is stored contiguously in memory, so this loads the data vector of input variables into the appropriate procedure variable
            Next
            If D(Row, 1) <= 0 Then bNegX = True
            If D(Row, 2) <= 0 Then bNegY = True
            If D(Row, 3) <= 0 Then bNegZ = True
        Next Row
        'Transform the X data into logarithmic values if flagged
        If bLogX And Not bNegX Then
            For Row = 1 To NF
                D(Row, 1) = Log(D(Row, 1)) 'Take logarithm of the original value and replace it in the array
            Next
        ElseIf bLogX And bNegX Then
            Console.WriteLine("Cannot transform X data into logarithm values!")
            iFlag = 1
        End If
        'Transform the Y data into logarithmic values if flagged
        If bLogY And Not bNegY Then
            For Row = 1 To NF
                D(Row, 2) = Log(D(Row, 2)) 'Take logarithm of the original value and replace it in the array
            Next
        ElseIf bLogY And bNegY Then
            Console.WriteLine("Cannot transform Y data into logarithm values!")
            iFlag = 1
        End If
        'Transform the Z data into logarithmic values if flagged
        If bLogZ And Not bNegZ Then
            For Row = 1 To NF
                D(Row, 3) = Log(D(Row, 3)) 'Take logarithm of the original value and replace it in the array
            Next
        ElseIf bLogZ And bNegZ Then
            Console.WriteLine("Cannot transform Z data into logarithm values!")
            iFlag = 1
        End If
        'Now find the min and max values in each column of the array.
        For Col = 1 To 3 'Initialize for each column in each row
            Mins(Col) = HIGHEST_VAL 'Load the highest possible VB real number to represent the smallest value in this array column, C
            Maxs(Col) = Double.MinValue 'Load the lowest possible VB real number to represent the largest value in the array column, C 
        Next
        'Find actual minimum and maximum values in the array column and enter them into the array per column
        For Row = 1 To NF
            For Col = 1 To 3
                If D(Row, Col) < Mins(Col) Then Mins(Col) = D(Row, Col) 'Check for new smallest value
                If D(Row, Col) > Maxs(Col) Then Maxs(Col) = D(Row, Col) 'Check for new largest value
            Next Col
        Next Row
        'Get the ranges and check for non-variable columns in the input data
        For Col = 1 To 3
            Rngs(Col) = Maxs(Col) - Mins(Col) 'Get the range of this array column
            If Rngs(Col) = 0 Then 'This column has no nonzero range so tests for a constant column.
                Select Case Col
                    Case 1
                        ConstData = True
                        Console.WriteLine("Variable X has the same value in each element.")
                    Case 2
                        ConstData = True
                        Console.WriteLine("Variable Y has the same value in each element.")
                    Case 3
                        ConstData = True
                        Console.WriteLine("Variable Z has the same value in each element.")
                End Select
            End If
        Next
        If ConstData Then
            sErrMessage = "Error in transforming data using command NORMDATA3"
            BackupStack()
            Enter(0)
        Else 'Normalize each row of the array, D and replace it in the original location of the original array in the memory storage block.
            'Recalculate the value of each array element to its normalized value if the range of a column is not zero to avoid a divide by zero.
            For Row = 1 To NF
                For Col = 1 To 3
                    ' Same mapping onto the range 1 to 2 as in NormalizeData2. With min 3 and max
                    ' 7, a value of 5 becomes 1.5.
                    D(Row, Col) = 1 + (D(Row, Col) - Mins(Col)) / Rngs(Col)
                Next
            Next Row
            'Reload the elements of the flattened vector FI with the normalized data
            IX = StartIdx
            For Row = 1 To NF
                For Col = 1 To 3
                    IX = IX + 1
                    SetMem(IX, D(Row, Col))
                Next
            Next
            BackupStack()
            Enter(iFlag) 'Puts the completion flag in X.
        End If
    End Sub 'NormalizeData3

    Private Sub ExecLR() 'slope, correlation coefficient (R^2), and intercept of a linear regression of a function y=a+c*x.  Adjusted correlation coefficient has same value for a simple linear regression.
        'The transform powers for X and Y are in tiers 1 and 2 of the stack, the address of the X-Y data block is in tier 3, and linearized regression results are in the top 4 levels of the stack.
        Dim Sx, Sxx, Sy, Syy, Sxy, Xbar, X2bar, Ybar, Y2bar, Xydiff, Xxdiff, Yydiff As Double 'defines intermediate variables for LR calculation
        Dim Slope, CorCoef2, YIntercept As Double 'defines variables to establish model
        Dim X, Y, NStat, XStat, YStat As Double 'defines variables to be read off a data file or from the memory, and the powers applied to X and Y.
        Dim DtaAddr1, NDta As Integer
        'first get the powers for the independent and dependent variables
        YStat = Stack(Y_STACK_REG) 'tier 2 holds the power to be applied to the Y data
        XStat = Stack(X_STACK_REG) 'tier 1 holds the power to be applied to the X data
        ' Stack inputs are the X exponent in tier 1, the Y exponent in tier 2 and the block
        ' address in tier 3. An exponent of 1 leaves the variable unchanged, 0 means natural log,
        ' and any other value is used as a power.
        DtaAddr1 = CInt(Fix(Stack(Z_STACK_REG))) 'tier 3 holds the address onwhere the X, Y data begins, which always is a real number
        'Verify that the data is a two-column storage table of X and Y values, i.e., the first element is the value 2 in numerical value.
        NStat = CInt(Fix(GetMem(DtaAddr1))) 'Coding 2 means two colums of X and Y data
        If NStat <> 2 Then
            sErrMessage = "Invalid data block for linearized regression"
        Else
            NDta = CInt(Fix(GetMem(DtaAddr1 + 1))) 'NDta is the number of data patterns with paired X-Y values.
            DtaAddr1 = DtaAddr1 + 2 'DtaAddr1 points to the next memory location after a header record
            Sx = 0 : Sxx = 0 : Sy = 0 : Syy = 0 : Sxy = 0 'clear summation variables
            Try
                For N = 1 To NDta
                    X = GetMem(DtaAddr1) 'Reads in X before incrementing memory pointer
                    Y = GetMem(DtaAddr1 + 1) 'Reads in Y before incrementing memory pointer
                    DtaAddr1 = DtaAddr1 + 2 'Changes pointer to next contiguous memory location
                    If (XStat = 1) Then 'Adjusts for the specified power
                    Else 'Takes a log if a zero value is specified as the exponent. Success depends on data.
                        ' A Double used as a condition is True for any nonzero value. An exponent
                        ' of exactly 0 therefore selects ln, not x^0 (which would make the column
                        ' a constant 1). A fractional power of a negative value gives NaN without
                        ' throwing, as does Log of a negative value, and Log of 0 gives negative
                        ' infinity.
                        If (XStat) Then
                            X = X ^ XStat
                        Else
                            X = Log(X)
                        End If
                    End If
                    If (YStat = 1) Then
                    Else
                        If (YStat) Then
                            Y = Y ^ YStat
                        Else
                            Y = Log(Y)
                        End If
                    End If
                    Sx = Sx + X : Sxx = Sxx + X * X : Sy = Sy + Y : Syy = Syy + Y * Y : Sxy = Sxy + X * Y 'advance summations
                Next 'next N loop for regression calculations
                ' These are corrected sums. With x = 1, 2, 3 and y = 2, 4, 6: Xxdiff = 14 - 36/3 =
                ' 2, Xydiff = 28 - 72/3 = 4, and Yydiff = 56 - 144/3 = 8.
                Xxdiff = Sxx - Sx * Sx / NDta
                Yydiff = Syy - Sy * Sy / NDta
                Xydiff = Sxy - Sx * Sy / NDta
                Xbar = Sx / NDta
                X2bar = Sxx / NDta
                Ybar = Sy / NDta
                Y2bar = Syy / 2.0
                ' For x = 1, 2, 3 and y = 2, 4, 6 this gives slope = 4/2 = 2, intercept = (12 -
                ' 2*6)/3 = 0 and R² = 16/2/8 = 1. Double division does not throw, so an empty
                ' block or a constant X leaves NaN or infinity here. Those values reach the stack
                ' without setting sErrMessage.
                Slope = Xydiff / Xxdiff
                YIntercept = (Sy - Slope * Sx) / NDta
                CorCoef2 = (Xydiff * Xydiff) / Xxdiff / Yydiff
                'Now enter the results into the stack, memory, and leave a copy in X.
                BackupStack() 'Backups the actual stack
                ' Tier 1 is copied to tier 4 before tier 1 is overwritten; reversing the order
                ' would lose it. The other input tiers are replaced by the results.
                Stack(T_STACK_REG) = Stack(X_STACK_REG) 'copies tier 1 into tier 4
                Stack(Z_STACK_REG) = CorCoef2 'enters correlation coefficient in tier 3
                Stack(Y_STACK_REG) = YIntercept 'enters intercept of the regression in tier 2
                Stack(X_STACK_REG) = Slope 'enters slope in tier 1
            Catch
                sErrMessage = "Math error in subroutine ExecLR"
            End Try
        End If
    End Sub 'ExecLR

    ''' <summary>
    ''' Fits every exponent pair in the grid and writes each trial to a CSV report. It leaves the
    ''' best fit on the stack and its model text in Alpha.
    ''' </summary>
    Private Sub ExecBestLR() 'Calculates and stores results of a best linear regression y=a+b*x and corresp. correlation coefficient from a 2-variable dataset
        'Get all data to define the locations of the data block for X  and Y variables
        Dim sngSx, sngX2, sngY, sngY2, sngXY, sngXbar, sngX2bar, sngYbar, sngY2bar As Double 'define summation engineering variables
        Dim momXY, momX2, momY2 As Double 'define scaled moment variables
        Dim Slope, CorCoef2, YIntercept As Double 'define model variables
        Dim X, Y, NStat As Double 'defines variables to be read off a data file or from the memory.
        Dim DtaAddr1, DtaAddr2, NDta As Integer
        Dim Xpower(16), Ypower(16), BestR2(16), BestSlope(16), BestIntcpt(16) As Double 'define arrays for x, y exponents and array to store R2 statistics for each exponent pair
        Dim BestSlp, BestInc, R2Best, CurrXP, CurrYP As Double 'Variables to hold current and best statistics
        Dim ReportName As String
        'The address of the X-Y data block is in X, and the best correlation coefficient, intercept and slope are left in the top levels of the stack.
        'The values of the X's and Y's are in the data memory and their first location is in the top of the stack.
        Xpower(0) = -4.0 : Xpower(1) = -3.5 : Xpower(2) = -3.0 : Xpower(3) = -2.5
        Xpower(4) = -2.0 : Xpower(5) = -1.5 : Xpower(6) = -1.0 : Xpower(7) = -0.5
        Xpower(8) = 0.0 : Xpower(9) = 0.5 : Xpower(10) = 1.0 : Xpower(11) = 1.5
        Xpower(12) = 2.0 : Xpower(13) = 2.5 : Xpower(14) = 3.0 : Xpower(15) = 3.5
        Xpower(16) = 4.0
        Ypower(0) = -4.0 : Ypower(1) = -3.5 : Ypower(2) = -3.0 : Ypower(3) = -2.5
        Ypower(4) = -2.0 : Ypower(5) = -1.5 : Ypower(6) = -1.0 : Ypower(7) = -0.5
        Ypower(8) = 0.0 : Ypower(9) = 0.5 : Ypower(10) = 1.0 : Ypower(11) = 1.5
        Ypower(12) = 2.0 : Ypower(13) = 2.5 : Ypower(14) = 3.0 : Ypower(15) = 3.5
        Ypower(16) = 4.0
        ' Any finite R² is at least 0, so the first valid trial replaces -1. NaN compares false,
        ' so a NaN trial never becomes the best.
        R2Best = -1.0 'initialize the best correlation coefficient holder
        ' Each run opens one new report file, named by GetNextStreamFile.
        ReportName = GetNextStreamFile("BestLR")
        Dim oSW As New StreamWriter(ReportName)
        DtaAddr1 = CInt(Fix(Stack(X_STACK_REG))) 'tier 1 holds the address onwhere the X, Y data begins, which always is a real number
        NStat = CInt(Fix(GetMem(DtaAddr1))) 'Coding 2 means two colums of X and Y data
        If NStat <> 2 Then
            sErrMessage = "Invalid data block for linearized regression"
            oSW.Close()
        Else
            DtaAddr2 = DtaAddr1 + 2 'DtaAddr2 points to the first data pattern after the header record
            NDta = CInt(Fix(GetMem(DtaAddr1 + 1)))
            oSW.WriteLine("R2,Ypower,Xpower,Intercept,Slope")
            ' M selects the Y exponent in the outer loop and K the X exponent in the inner loop,
            ' so CSV rows follow that order.
            For M = 0 To 16
                For K = 0 To 16
                    CurrXP = Xpower(K)
                    CurrYP = Ypower(M)
                    sngSx = 0 : sngX2 = 0 : sngY = 0 : sngY2 = 0 : sngXY = 0 'clear summation variables
                    ' Each trial must reset the pointer and clear the sums. Otherwise it would
                    ' read past the block and mix sums from the previous exponent pair.
                    DtaAddr1 = DtaAddr2 'Restart at the first data pattern
                    Try
                        For N = 1 To NDta
                            X = GetMem(DtaAddr1) 'Reads in X before incrementing memory pointer
                            Y = GetMem(DtaAddr1 + 1) 'Reads in Y before incrementing memory pointer
                            DtaAddr1 = DtaAddr1 + 2 'Changes pointer to next contiguous memory location
                            'Adjusts for the specified power
                            If (CurrXP = 1.0) Then 'No adjustment for unity exponent.
                            Else
                                If (CurrXP) Then X = X ^ CurrXP Else X = Log(X) 'TAKES A LOG IF A ZERO VALUE SPECIFIED AS EXPONENT FOR X.
                            End If
                            If (CurrYP = 1.0) Then
                            Else
                                If (CurrYP) Then Y = Y ^ CurrYP Else Y = Log(Y) 'TAKES A LOG IF A ZERO VALUE SPECIFIED AS EXPONENT FOR Y.
                            End If
                            sngSx = sngSx + X : sngX2 = sngX2 + X * X : sngY = sngY + Y : sngY2 = sngY2 + Y * Y : sngXY = sngXY + X * Y 'advance summations
                        Next N 'next N loop for regression calculations
                        sngXbar = sngSx / NDta : sngX2bar = sngX2 / NDta : sngYbar = sngY / NDta : sngY2bar = sngY2 / 2.0 'compute averages
                        momXY = sngXY - sngSx * sngY / NDta : momX2 = sngX2 - sngSx * sngSx / NDta : momY2 = sngY2 - sngY * sngY / NDta
                        Slope = momXY / momX2
                        YIntercept = (sngY - Slope * sngSx) / NDta
                        CorCoef2 = (momXY * momXY) / momX2 / momY2
                        ' Every completed trial is logged, including NaN results, before the best
                        ' test.
                        oSW.WriteLine(CorCoef2 & "," & CurrYP & "," & CurrXP & "," & YIntercept & "," & Slope) 'Store the results in the default searcg file
                        ' Strict greater-than keeps the first of several equal R² values in loop
                        ' order.
                        If (CorCoef2 > R2Best) Then 'check for best correlation coefficient to date
                            R2Best = CorCoef2 ' enter the best correlation coefficient
                            ' BestXPower and BestYPower are class fields and are written only
                            ' here. If no trial beats R2Best, the model text below uses whatever
                            ' values they held before.
                            BestXPower = CurrXP
                            BestYPower = CurrYP
                            BestSlp = Slope
                            BestInc = YIntercept
                        End If
                    Catch 'Trap math errors, likely caused by the data
                        ' A thrown error exits only the K loop. The remaining X exponents for this
                        ' Y exponent are skipped, and the search continues with the next Y
                        ' exponent.
                        Exit For 'break out of the loop over X powers after a runtime error
                    End Try
                Next K 'next K loop for regression calculations
            Next M 'next M loop for regression calculations
            oSW.Close() 'Close out the file
            Console.WriteLine("Data for best linearized regression models was written to file " & ReportName)
            'Now enter the results into the stack, memory, and leave a copy in X.
            If (BestYPower = 1.0) Then
                ReportName = "Y = a + c * "
            ElseIf (BestYPower = 0.0) Then
                ReportName = "ln(Y) = a + c * "
            ElseIf (BestYPower > 0.0) Then
                ReportName = "Y^" & BestYPower & " = a + c * "
            Else
                ReportName = "1/Y^" & System.Math.Abs(BestYPower) & " = a + c * "
            End If
            If (BestXPower = 1.0) Then
                ReportName = ReportName & "X"
            ElseIf (BestXPower = 0.0) Then
                ReportName = ReportName & "ln(X)"
            ElseIf (BestXPower > 0.0) Then
                ReportName = ReportName & "X^" & BestXPower
            Else
                ReportName = ReportName & "1/X^" & System.Math.Abs(BestXPower)
            End If
            BackupStack() 'Backups the actual stack
            ' Alpha, which names the input file for the READDATA commands, now holds the model
            ' text.
            Alpha = ReportName
            ' Tier 1 still holds the block address here. It moves to tier 4 before the slope
            ' overwrites tier 1.
            Stack(T_STACK_REG) = Stack(X_STACK_REG) 'copies tier 1 into tier 4
            Stack(Z_STACK_REG) = R2Best 'enters correlation coefficient in tier 3
            Stack(Y_STACK_REG) = BestInc 'enters intercept of the best regression in tier 2
            Stack(X_STACK_REG) = BestSlp 'enters slope of the best regression in tier 1
        End If
    End Sub 'ExecBestLR

    Private Sub ExecPowerLR()
        'Determine if we are working with the intercept and slope of a power function of the form y=aX^b
        'The transformation to apply is a log(y) = ln(a) + b * ln(x). Note that both the x and y coordinates on a data point have to be non-zero!
        'This procedure also calculates the result of a linear regression according to the linear regression algorithm below.
        'Fixed on 12-18-2018 to have ln(x)^ and ln(y)^2 in the summations for R^2 calculation.
        Dim sngSx, sngX2, sngY, sngY2, sngXY, sngXbar, sngX2bar, sngYbar, sngY2bar As Double 'define summation engineering variables
        Dim momXY, momX2, momY2 As Double 'define scaled moment variables
        Dim Slope, CorCoef2, YIntercept As Double 'define model variables
        Dim X, Y, NStat As Double 'defines variables to be read off a data file or from the memory.
        Dim DtaAddr1, NDta As Integer 'Pointers to the data block and number of data patterns
        'The address of the X-Y data block is in X, and the regression results are in the top 4 levels of the stack.
        'The values of the X's and Y's are in the data memory and their first location is in the top of the stack.
        'first get the indexes for the independent and dependent variables
        DtaAddr1 = CInt(Fix(Stack(X_STACK_REG))) 'tier 1 holds the address onwhere the X, Y data begins, which always is a real number
        ' CInt rounds to the nearest integer here, whereas the other commands truncate with Fix.
        ' Either way the result must be 2.
        NStat = CInt(GetMem(DtaAddr1)) 'Coding 2 means two colums of X and Y data
        If NStat <> 2 Then
            sErrMessage = "Wrong data block type in POWERLR command"
        Else 'Perform the calculations
            NDta = CInt(Fix(GetMem(DtaAddr1 + 1))) 'Get the number of data point pairs (XY coordinates)
            DtaAddr1 = DtaAddr1 + 2 'DtaAddr1 points to the next memory location after a header record
            sngSx = 0 : sngX2 = 0 : sngY = 0 : sngY2 = 0 : sngXY = 0 'clear summation variables
            Try
                For N = 1 To NDta
                    ' Both coordinates must be above zero. The fit is ln y = ln a + b ln x, so the
                    ' slope is b and the intercept is ln a, giving a = Exp(intercept). For y =
                    ' 2x^3 the slope is 3 and the intercept is about 0.693.
                    X = Log(GetMem(DtaAddr1)) 'Obtain and take log of X in the data array
                    Y = Log(GetMem(DtaAddr1 + 1)) 'Obtain and take log of Y in the data array
                    DtaAddr1 = DtaAddr1 + 2 'Update the data pointer
                    sngSx = sngSx + X : sngX2 = sngX2 + X * X : sngY = sngY + Y : sngY2 = sngY2 + Y * Y : sngXY = sngXY + X * Y 'advance summations
                Next N 'next N loop for regression calculations
                'Store the results of the linear regression data 
                momX2 = sngX2 - sngSx * sngSx / NDta
                momXY = sngXY - sngSx * sngY / NDta
                momY2 = sngY2 - sngY * sngY / NDta
                sngXbar = sngSx / NDta
                sngX2bar = sngX2 / NDta
                sngYbar = sngY / NDta
                sngY2bar = sngY2 / 2.0
                Slope = momXY / momX2
                YIntercept = (sngY - Slope * sngSx) / NDta 'We really need to track the average value of y as m and n increment for a specific polynomial.
                CorCoef2 = (momXY * momXY) / momX2 / momY2 'uses formulas from page 301 of Applied Regression Analysis, 1981, by Draper/Smith
                'Backup the stack contents and put results in the stack registers 1-4
                BackupStack()
                Stack(T_STACK_REG) = Stack(X_STACK_REG) 'copies tier 1 into tier 4
                Stack(Z_STACK_REG) = CorCoef2 'enters correlation coefficient in tier 3
                Stack(Y_STACK_REG) = YIntercept 'enters intercept of the regression in tier 2
                Stack(X_STACK_REG) = Slope 'enters slope in tier 1
            Catch
                sErrMessage = "Math error in POWERLR command" 'Catches all divide by zero errors
            End Try
        End If
    End Sub 'ExecPowerLR

    Private Sub ExecLogxLR()
        'Determine if we are working with the intercept and slope of a logarithmic function of the form y=a+b*ln(x).
        'Gives the same results as the example in Applied Regression Analysis, 3rd ed, page 75!!
        Dim sngSx, sngX2, sngY, sngY2, sngXY, sngXbar, sngX2bar, sngYbar, sngY2bar As Double 'define summation engineering variables
        Dim momXY, momX2, momY2 As Double 'define scaled moment variables
        Dim Slope, CorCoef2, YIntercept As Double 'define model variables
        Dim X, Y, NStat As Double 'defines variables to be read off a data file or from the memory.
        Dim DtaAddr1, NDta As Integer
        'The address of the block of X-Y data in ordered pairs is in X, and linearized regression results are in the top 4 levels of the stack.
        'The values of the X's and Y's are stored in contiguous memory locations in the data storage area in the computer and their first location is in the stack before running this program
        'first get the pointer for the X,Y data
        DtaAddr1 = CInt(Fix(Stack(X_STACK_REG))) 'Get the pointer to the X,Y data from the stack
        NStat = CInt(GetMem(DtaAddr1)) 'Test what type of data structure is at that memory location 
        If NStat <> 2 Then 'Check for invalid data block
            sErrMessage = "Wrong data block type in LOGXLR command"
        Else
            NDta = CInt(Fix(GetMem(DtaAddr1 + 1)))
            DtaAddr1 = DtaAddr1 + 2 'DtaAddr1 points to the next memory location after a header record
            sngSx = 0 : sngX2 = 0 : sngY = 0 : sngY2 = 0 : sngXY = 0 'clear summation variables
            Try
                For N = 1 To NDta
                    ' Only X is logged, so the fit is y = a + b ln x and the intercept is a
                    ' itself. X must be above zero.
                    X = Log(GetMem(DtaAddr1)) 'Read in X and take its natural logarithm before incrementing memory pointer
                    Y = GetMem(DtaAddr1 + 1) 'Read in Y before incrementing memory pointer
                    DtaAddr1 = DtaAddr1 + 2 'Changes pointer to next contiguous memory location
                    sngSx = sngSx + X : sngX2 = sngX2 + X * X : sngY = sngY + Y : sngY2 = sngY2 + Y * Y : sngXY = sngXY + X * Y 'advance summations
                Next 'next N loop for regression calculations
                'Store the results of the linear regression data 
                momX2 = sngX2 - sngSx * sngSx / NDta
                momXY = sngXY - sngSx * sngY / NDta
                momY2 = sngY2 - sngY * sngY / NDta
                sngXbar = sngSx / NDta
                sngX2bar = sngX2 / NDta
                sngYbar = sngY / NDta
                sngY2bar = sngY2 / 2.0
                Slope = momXY / momX2
                YIntercept = (sngY - Slope * sngSx) / NDta 'We really need to track the average value of y as m and n increment for a specific polynomial!
                CorCoef2 = (momXY * momXY) / momX2 / momY2 'uses formulas from page 301 of Applied Regression Analysis, 1981, by Draper/Smith
                'Backup the stack contents and put results in the stack registers 1-4
                BackupStack()
                Stack(T_STACK_REG) = Stack(X_STACK_REG) 'copies tier 1 into tier 4
                Stack(Z_STACK_REG) = CorCoef2 'enters correlation coefficient in tier 3
                Stack(Y_STACK_REG) = YIntercept 'enters intercept of the regression in tier 2
                Stack(X_STACK_REG) = Slope 'enters slope in tier 1
            Catch
                sErrMessage = "Math error in LOGXLR command" 'catches all divide by zero errors
            End Try
        End If
    End Sub 'ExecLogxLR

    Private Sub ExecLogyLR()
        'Determine if we are working with the intercept and slope of a logarithmic function of the form ln(y)=a+b*x.
        'This code yielded the exact results tabulated in Draper and Smith, Applied Regression Analysis, Example 1.2, page 75!  8-18-2018
        Dim sngSx, sngX2, sngY, sngY2, sngXY, sngXbar, sngX2bar, sngYbar, sngY2bar As Double 'define summation engineering variables
        Dim momXY, momX2, momY2 As Double 'define scaled moment variables
        Dim Slope, CorCoef2, YIntercept As Double 'define model variables
        Dim X, Y, NStat As Double 'defines variables to be read off a data file or from the memory.
        Dim DtaAddr1, NDta As Integer
        'The address of the block of X-Y data in ordered pairs is in X, and linearized regression results are in the top 4 levels of the stack.
        'The values of the X's and Y's are stored in contiguous memory locations in the data storage area in the computer and their first location is in the stack before running this program
        'first get the pointer for the X,Y data
        DtaAddr1 = CInt(Fix(Stack(X_STACK_REG))) 'Get the pointer to the X,Y data from the stack
        NStat = CInt(GetMem(DtaAddr1)) 'Test what type of data structure is at that memory location 
        If NStat <> 2 Then 'Check for invalid data block
            sErrMessage = "Wrong data block type in LOGYLR command"
        Else
            NDta = CInt(Fix(GetMem(DtaAddr1 + 1)))
            DtaAddr1 = DtaAddr1 + 2 'DtaAddr1 points to the next memory location after a header record
            sngSx = 0 : sngX2 = 0 : sngY = 0 : sngY2 = 0 : sngXY = 0 'clear summation variables
            Try
                For N = 1 To NDta
                    X = GetMem(DtaAddr1) 'Obtains X without taking the logarithm or changing its value
                    ' Only Y is logged, so the fit is ln y = a + b x, which means y = Exp(a) *
                    ' Exp(b x). Y must be above zero.
                    Y = Log(GetMem(DtaAddr1 + 1)) 'Reads in Y before incrementing memory pointer and takes its natural logarithm
                    DtaAddr1 = DtaAddr1 + 2 'Changes pointer to next contiguous memory location
                    sngSx = sngSx + X : sngX2 = sngX2 + X * X : sngY = sngY + Y : sngY2 = sngY2 + Y * Y : sngXY = sngXY + X * Y 'advance summations
                Next 'next N loop for regression calculations
                'Store the results of the linear regression data 
                momX2 = sngX2 - sngSx * sngSx / NDta
                momXY = sngXY - sngSx * sngY / NDta
                momY2 = sngY2 - sngY * sngY / NDta
                sngXbar = sngSx / NDta
                sngX2bar = sngX2 / NDta
                sngYbar = sngY / NDta
                sngY2bar = sngY2 / 2.0
                Slope = momXY / momX2
                YIntercept = (sngY - Slope * sngSx) / NDta 'We really need to track the average value of y as m and n increment for a specific polynomial!
                CorCoef2 = (momXY * momXY) / momX2 / momY2 'uses formulas from page 301 of Applied Regression Analysis, 1981, by Draper/Smith
                'Backup the stack contents and put results in the stack registers 1-4
                BackupStack()
                Stack(T_STACK_REG) = Stack(X_STACK_REG) 'copies tier 1 into tier 4
                Stack(Z_STACK_REG) = CorCoef2 'enters correlation coefficient in tier 3
                Stack(Y_STACK_REG) = YIntercept 'enters intercept of the regression in tier 2
                Stack(X_STACK_REG) = Slope 'enters slope in tier 1
            Catch
                sErrMessage = "Math error in the command LOGYLR"
            End Try
        End If
    End Sub 'ExecLogyLR

    ''' <summary>
    ''' Fits Z = intcp + slope1 * X + slope2 * Y, where Z is the third column of each pattern and
    ''' each variable is first transformed by its exponent.
    ''' </summary>
    Private Sub ExecMLR()
        'Purpose is to calculate the least squares fit statistics: coefficients (slopes first then intercept) and the R2 statistic for this 3-variable model.
        'Intermediate sums and sums of cross products
        Dim D1, D2, sumX, sumY, sumZ, sumXX, sumYY, sumZZ, sumXY, sumXZ, sumYZ As Double
        Dim Sxx, Syy, Szz, Sxy, Sxz, Syz As Double 'Corrected sums of squares and cross products
        Dim z2Bar, rSq As Double
        Dim slope1, slope2, intcp As Double
        Dim X, Y, Z, NStat As Double 'defines variables to be read off a data file or from the memory.
        Dim Xpow, Ypow, Zpow As Double
        Dim DtaAddr1, NDta As Integer
        'first get the powers of the variables and the address of the data block
        Zpow = Stack(Z_STACK_REG)
        Ypow = Stack(Y_STACK_REG)
        Xpow = Stack(X_STACK_REG)
        DtaAddr1 = CInt(Fix(Stack(T_STACK_REG))) 'tier 4 holds the address on where the X, Y, Z data begins, which always is a real number
        ' The block must have three columns. Z, the third column, is the fitted variable.
        NStat = CInt(Fix(GetMem(DtaAddr1))) 'Coding 3 means three columns of X and Y and Z data
        If NStat <> 3 Then
            sErrMessage = "Invalid data block for linearized regression in MLR command"
        Else
            NDta = CInt(Fix(GetMem(DtaAddr1 + 1))) 'Get the number of triplets of data in the file to be analyzed
            DtaAddr1 = DtaAddr1 + 2 'DtaAddr1 points to the next memory location after a header record
            sumX = 0 : sumY = 0 : sumZ = 0 : sumXX = 0 : sumXY = 0 : sumXZ = 0 : sumYY = 0 : sumYZ = 0 : sumZZ = 0 'set all summations to zero
            Try
                For N = 1 To NDta 'loop through the data and calculate and cumulate the regression sums and cross-products
                    X = GetMem(DtaAddr1) 'Reads in X before incrementing memory pointer
                    Y = GetMem(DtaAddr1 + 1) 'Reads in Y before incrementing memory pointer
                    Z = GetMem(DtaAddr1 + 2) 'Reads in Z before incrementing memory pointer
                    DtaAddr1 = DtaAddr1 + 3 'Changes pointer to next contiguous memory location
                    'Adjusts for the specified powers of the variables
                    If (Xpow = 1.0) Then 'No adjustment for unity exponent.
                    Else
                        If (Xpow) Then X = X ^ Xpow Else X = Log(X) 'TAKES A LOG IF A ZERO VALUE SPECIFIED AS EXPONENT FOR X.
                    End If
                    If (Ypow = 1.0) Then
                    Else
                        If (Ypow) Then Y = Y ^ Ypow Else Y = Log(Y) 'TAKES A LOG IF A ZERO VALUE SPECIFIED AS EXPONENT FOR Y.
                    End If
                    If (Zpow = 1.0) Then
                    Else
                        If (Zpow) Then Z = Z ^ Zpow Else Z = Log(Z) 'TAKES A LOG IF A ZERO VALUE SPECIFIED AS EXPONENT FOR Z.
                    End If
                    sumX = sumX + X : sumXX = sumXX + X * X : sumY = sumY + Y : sumYY = sumYY + Y * Y : sumXY = sumXY + X * Y 'advances sums, cross-products and sums of squares of X and Y
                    sumZ = sumZ + Z : sumZZ = sumZZ + Z * Z : sumXZ = sumXZ + X * Z : sumYZ = sumYZ + Y * Z 'summations involving the Z variable
                Next N 'next N to calculate the individual summations
                ' These are NDta times the corrected sums. The factor cancels in slope1 = (Sxz -
                ' slope2 * Sxy) / Sxx.
                Sxx = NDta * sumXX - sumX * sumX
                Syy = NDta * sumYY - sumY * sumY
                Szz = NDta * sumZZ - sumZ * sumZ
                Sxy = NDta * sumXY - sumX * sumY
                Sxz = NDta * sumXZ - sumX * sumZ
                Syz = NDta * sumYZ - sumY * sumZ
                D1 = Sxx * Syz
                D2 = Sxy * Sxz
                slope2 = (D1 - D2) / (Sxx * Syy - Sqr(Sxy))
                slope1 = (Sxz - slope2 * Sxy) / Sxx
                ' This intercept makes the fitted plane pass through the means of the transformed
                ' X, Y and Z.
                intcp = (sumZ - slope1 * sumX - slope2 * sumY) / NDta
                z2Bar = Sqr(sumZ) / NDta
                rSq = (intcp * sumZ + slope1 * sumXZ + slope2 * sumYZ - z2Bar) / (sumZZ - z2Bar)
                'Backup the stack first
                BackupStack()
                ' All four input tiers are replaced: tier 4 gets R², tier 3 the intercept, tier 2
                ' the Y slope and tier 1 the X slope. No input value stays on the stack.
                Stack(T_STACK_REG) = rSq
                Stack(Z_STACK_REG) = intcp 'y = a + c * x1^n + d *x2^m
                Stack(Y_STACK_REG) = slope2
                Stack(X_STACK_REG) = slope1
            Catch 'Trap math errors, likely caused by divide by zero in dta input
                sErrMessage = "Math error in subroutine ExecMLR"
            End Try
        End If
    End Sub 'ExecMLR

    Private Function GetNextStreamFile(sFilename As String) As String 'Provides the next default name for a report file in which we store a particular stream of data.
        'Report of R2 values obtained from executing well known exponent pairs for X and Y in a linear regression.  
        Dim sReportFile As String
        Dim CurrMonth, CurrDay, CurrYear, CurrHour, CurrMinute, CurrSecond As Integer
        Dim Today As DateTime
        ' All six fields are read from a single Now() value, so the parts cannot straddle a second
        ' or midnight boundary.
        Today = Now()
        CurrYear = DateAndTime.Year(Today)
        CurrMonth = DateAndTime.Month(Today)
        CurrDay = DateAndTime.Day(Today)
        CurrHour = DateAndTime.Hour(Today)
        CurrMinute = DateAndTime.Minute(Today)
        CurrSecond = DateAndTime.Second(Today)
        ' The name follows prefix_yyyy.MM.dd_HH.mm.ss.CSV with a 24-hour clock and no directory,
        ' so the file goes to the current working directory. Two calls within the same second
        ' return the same name.
        sReportFile = sFilename & "_" & CurrYear & "." & CurrMonth.ToString("D2") & "." & CurrDay.ToString("D2") & "_" & CurrHour.ToString("D2") & "." & CurrMinute.ToString("D2") & "." & CurrSecond.ToString("D2") & ".CSV"
        Return sReportFile
    End Function

    ''' <summary>
    ''' Searches every X, Y and Z exponent combination with the same fit as ExecMLR. It logs every
    ''' trial and leaves the best fit on the stack and its model text in Alpha.
    ''' </summary>
    Private Sub ExecBestMLR()
        'Purpose is to search through a set of exponent pairs for X1, X2 and find the combination of functional forms for 4-variable linear regression which maximize the R2 correlation coefficient.
        Dim D1, D2, sumX, sumY, sumZ, sumXX, sumYY, sumZZ, sumXY, sumXZ, sumYZ As Double 'Intermediate sums and sums of cross products
        Dim Sxx, Syy, Szz, Sxy, Sxz, Syz As Double 'Corrected sums of squares and cross products
        Dim z2Bar, rSq As Double
        Dim slope1, slope2, intcp As Double
        Dim BestRSq, CurrYP, CurrXp, CurrZP, BestSlope1, BestSlope2, BestIntcp As Double 'statistics and exponents for the best regression model
        Dim Xpow(16), Ypow(16), Zpow(16) As Double 'exponent arrays for Xpower and Ypower searches to obtain best R2 statistic
        Dim SearchDataFile As String
        Dim Xpower, Ypower, Zpower, NStat As Double 'defines variables to be read off a data file or from the memory.
        Dim ModelForm As String
        Dim DtaAddr1, DtaAddr2, NDta As Integer
        ' Each variable uses the same 17-step grid, giving 17³ = 4913 trials per run, each a full
        ' pass over the block.
        Xpow(0) = -4.0 : Xpow(1) = -3.5 : Xpow(2) = -3.0 : Xpow(3) = -2.5
        Xpow(4) = -2.0 : Xpow(5) = -1.5 : Xpow(6) = -1.0 : Xpow(7) = -0.5
        Xpow(8) = 0.0 : Xpow(9) = 0.5 : Xpow(10) = 1.0 : Xpow(11) = 1.5
        Xpow(12) = 2.0 : Xpow(13) = 2.5 : Xpow(14) = 3.0 : Xpow(15) = 3.5
        Xpow(16) = 4.0
        Ypow(0) = -4.0 : Ypow(1) = -3.5 : Ypow(2) = -3.0 : Ypow(3) = -2.5
        Ypow(4) = -2.0 : Ypow(5) = -1.5 : Ypow(6) = -1.0 : Ypow(7) = -0.5
        Ypow(8) = 0.0 : Ypow(9) = 0.5 : Ypow(10) = 1.0 : Ypow(11) = 1.5
        Ypow(12) = 2.0 : Ypow(13) = 2.5 : Ypow(14) = 3.0 : Ypow(15) = 3.5
        Ypow(16) = 4.0
        Zpow(0) = -4.0 : Zpow(1) = -3.5 : Zpow(2) = -3.0 : Zpow(3) = -2.5
        Zpow(4) = -2.0 : Zpow(5) = -1.5 : Zpow(6) = -1.0 : Zpow(7) = -0.5
        Zpow(8) = 0.0 : Zpow(9) = 0.5 : Zpow(10) = 1.0 : Zpow(11) = 1.5
        Zpow(12) = 2.0 : Zpow(13) = 2.5 : Zpow(14) = 3.0 : Zpow(15) = 3.5
        Zpow(16) = 4.0
        SearchDataFile = GetNextStreamFile("BestMLR")
        Dim oSW As New StreamWriter(SearchDataFile)
        'first get the adresses of the independent and dependent variables
        BestRSq = -1 'initialize to correlation coefficient
        ' Unlike ExecMLR, only the block address comes from the stack; the exponents come from the
        ' grid.
        DtaAddr1 = CInt(Fix(Stack(X_STACK_REG))) 'tier 1 holds the address on where the X, Y, Z data begins, which always is a real number
        NStat = CInt(Fix(GetMem(DtaAddr1))) 'Coding 3 means three columns of X,Y,Z data
        If NStat <> 3 Then
            sErrMessage = "Invalid data block for linearized regression in MLR command"
            oSW.Close()
        Else
            DtaAddr2 = DtaAddr1 + 2 'DtaAddr2 points to the first data pattern after the header record
            NDta = CInt(Fix(GetMem(DtaAddr1 + 1))) 'Get the number of triplets of data in the file to be analyzed
            oSW.WriteLine("R2,Zpower,Ypower,Xpower,Intercept,SlopeY,SlopeX")
            ' The Z exponent varies in the outer loop (M), Y in the middle (K) and X innermost
            ' (L).
            For M = 0 To 16
                For K = 0 To 16
                    For L = 0 To 16
                        CurrZP = Zpow(M)
                        CurrYp = Ypow(K)
                        CurrXp = Xpow(L)
                        sumX = 0 : sumY = 0 : sumZ = 0 : sumXX = 0 : sumXY = 0 : sumXZ = 0 : sumYY = 0 : sumYZ = 0 : sumZZ = 0 'set all summations to zero
                        DtaAddr1 = DtaAddr2 'Restart at the first data pattern
                        Try
                            For N = 1 To NDta 'loop through the data and calculate and cumulate the regression sums and cross-products
                                ' Despite their names, Xpower, Ypower and Zpower hold the current
                                ' pattern's data values, which are transformed in place. The
                                ' exponents are CurrXp, CurrYp and CurrZP.
                                Xpower = GetMem(DtaAddr1) 'Reads in X before incrementing memory pointer
                                Ypower = GetMem(DtaAddr1 + 1) 'Reads in Y before incrementing memory pointer
                                Zpower = GetMem(DtaAddr1 + 2) 'Reads in Z before incrementing memory pointer
                                DtaAddr1 = DtaAddr1 + 3 'Changes pointer to next contiguous memory location
                                'Adjusts for the specified powers of the variables. Assumes that zero exponent pairs converted to ln(x) relationship.
                                If (CurrXp = 1.0) Then 'No adjustment for unity exponent.
                                Else
                                    If (CurrXp) Then Xpower = Xpower ^ CurrXp Else Xpower = Log(Xpower) 'TAKES A LOG IF A ZERO VALUE SPECIFIED AS EXPONENT FOR X.
                                End If
                                If (CurrYp = 1.0) Then
                                Else
                                    If (CurrYp) Then Ypower = Ypower ^ CurrYp Else Ypower = Log(Ypower) 'TAKES A LOG IF A ZERO VALUE SPECIFIED AS EXPONENT FOR Y.
                                End If
                                If (CurrZP = 1.0) Then 'No adjustment for unity exponent.
                                Else
                                    If (CurrZP) Then Zpower = Zpower ^ CurrZP Else Zpower = Log(Zpower) 'TAKES A LOG IF A ZERO VALUE SPECIFIED AS EXPONENT FOR Z.
                                End If
                                sumX = sumX + Xpower : sumXX = sumXX + Xpower * Xpower : sumY = sumY + Ypower : sumYY = sumYY + Ypower * Ypower : sumXY = sumXY + Xpower * Ypower 'advances sums, cross-products and sums of squares of X and Y
                                sumZ = sumZ + Zpower : sumZZ = sumZZ + Zpower * Zpower : sumXZ = sumXZ + Xpower * Zpower : sumYZ = sumYZ + Ypower * Zpower 'summations involving the Z variable
                            Next N 'next N to calculate the individual summations
                            Sxx = NDta * sumXX - sumX * sumX
                            Syy = NDta * sumYY - sumY * sumY
                            Szz = NDta * sumZZ - sumZ * sumZ
                            Sxy = NDta * sumXY - sumX * sumY
                            Sxz = NDta * sumXZ - sumX * sumZ
                            Syz = NDta * sumYZ - sumY * sumZ
                            D1 = Sxx * Syz
                            D2 = Sxy * Sxz
                            slope2 = (D1 - D2) / (Sxx * Syy - Sqr(Sxy))
                            slope1 = (Sxz - slope2 * Sxy) / Sxx
                            intcp = (sumZ - slope1 * sumX - slope2 * sumY) / NDta
                            z2Bar = Sqr(sumZ) / NDta
                            rSq = (intcp * sumZ + slope1 * sumXZ + slope2 * sumYZ - z2Bar) / (sumZZ - z2Bar)
                            ' Columns follow the header written above: SlopeY is slope2 and SlopeX
                            ' is slope1.
                            oSW.WriteLine(rSq & "," & CurrZP & "," & CurrYp & "," & CurrXp & "," & intcp & "," & slope2 & "," & slope1)
                            If (rSq > BestRSq) Then
                                BestRSq = rSq
                                BestXPower = CurrXp
                                BestYPower = CurrYp
                                ' BestZPower is written only by this method. ExecBestLR never
                                ' touches it.
                                BestZPower = CurrZP
                                BestSlope1 = slope1
                                BestSlope2 = slope2
                                BestIntcp = intcp
                            End If
                        Catch 'Trap math errors, likely caused by divide by zero in dta input
                            ' A thrown error exits only the L loop. The remaining X exponents for
                            ' this Y and Z pair are skipped.
                            Exit For 'break out of the loop over X powers after a runtime error
                        End Try
                    Next L 'next law for X variables power
                Next K 'next law for Y variables power
            Next M 'next law for Z variable power
            oSW.Close() 'close out the search results file
            Console.WriteLine("Data for best multi-linearized regression models was written to file " & SearchDataFile)
            'Now enter the results into the stack, memory, and leave a copy in X.
            If (BestZPower = 1.0) Then
                ModelForm = "Z = a + b * "
            ElseIf (BestZPower = 0.0) Then
                ModelForm = "ln(Z) = a + b * "
            ElseIf (BestZPower > 0.0) Then
                ModelForm = "Z^" & BestZPower & " = a + b * "
            Else
                ModelForm = "1/Z^" & System.Math.Abs(BestZPower) & " = a + b * "
            End If
            ' In the model text b multiplies the X term and c the Y term, matching tiers 1 and 2
            ' below.
            If (BestXPower = 1.0) Then
                ModelForm = ModelForm & "X + c * "
            ElseIf (BestXPower = 0.0) Then
                ModelForm = ModelForm & "ln(X) + c *"
            ElseIf (BestXPower > 0.0) Then
                ModelForm = ModelForm & "X^" & BestXPower & " + c * "
            Else
                ModelForm = ModelForm & "1/X^" & System.Math.Abs(BestXPower) & " + c * "
            End If
            If (BestYPower = 1.0) Then
                ModelForm = ModelForm & "Y"
            ElseIf (BestYPower = 0.0) Then
                ModelForm = ModelForm & "ln(Y)"
            ElseIf (BestYPower > 0.0) Then
                ModelForm = ModelForm & "Y^" & BestYPower
            Else
                ModelForm = ModelForm & "1/Y^" & System.Math.Abs(BestYPower)
            End If
            BackupStack()
            ' Alpha is replaced by the model text, as in ExecBestLR.
            Alpha = ModelForm
            Stack(T_STACK_REG) = BestRSq
            Stack(Z_STACK_REG) = BestIntcp 'y = a + c * x1^n + d *x2^m
            Stack(Y_STACK_REG) = BestSlope2
            Stack(X_STACK_REG) = BestSlope1
        End If
    End Sub 'ExecBestMLR
End Class 'ProgRPNCalc
