' Holds a growable array of Doubles and offers ways to fill it, do arithmetic on single elements,
' store and recall through wrapping cursors, sort it, and search it in several ways. arrSize is
' the array's upper bound and is kept in step with data. The constructors size data and then
' either zero it or pass it to one of the Fill overloads. The Store family writes values and grows
' the array when an index lies past the end, and the Recall family reads values back. StoreIndex
' and RecallIndex are separate cursors. bIsSorted is state shared across methods: BinarySearch
' reads it to decide whether it must sort before bisecting, and Resize keeps it only when the
' array shrinks.
Option Explicit On
Option Infer Off
Public Class CDynArr
    ''' <summary>
    ''' Upper bound of data, not the element count: data holds arrSize + 1 values at indexes 0 to
    ''' arrSize, and -1 after Reset means the array holds no values.
    ''' </summary>
    Public Property arrSize As Integer
    Public Property arrName As String
    ''' <summary>
    ''' Write cursor used only by StoreIncIndex, StoreDecIndex and StoreKeepIndex; it is read as its
    ''' absolute value and treated as 0 when past arrSize.
    ''' </summary>
    Public Property StoreIndex As Integer
    ''' <summary>
    ''' Read cursor for the Recall...Index methods, independent of StoreIndex, so one pass can write
    ''' while another reads.
    ''' </summary>
    Public Property RecallIndex As Integer
    ''' <summary>
    ''' True when data is in ascending order: cleared by every mutator and by SortDescending, and
    ''' set only by SortAscending. Writes made straight to data leave it unchanged.
    ''' </summary>
    Public bIsSorted As Boolean
    Public data As Double()

    Public Sub New(ByVal varName As String, ByVal arrSize As Integer)
        arrName = varName
        Me.arrSize = arrSize
        ' ReDim takes an upper bound, so arrSize 9 gives ten slots, 0 to 9.
        ReDim data(arrSize)
        bIsSorted = False
        For i As Integer = 0 To arrSize
            data(i) = 0.0#
        Next
        StoreIndex = 0
        RecallIndex = 0
    End Sub

    '####################################################################################################
    ' Private Function RandomNormal
    ' Input         Fields  
    ' fMean         Mean - the average 
    ' fSdev         Standard deviation. The probability (...) that an observation(deviate) falls within (fSdev) is 68.2689492#
    '               (fMean - fSdev  <=  deviate  <=  fMean + fSdev) boundary case excluded
    '
    '####################################################################################################
    Private Function RandomNormal(fMean As Double, fSdev As Double) As Double

        Dim fRand1 As Double = Rnd(1)
        Dim fRand2 As Double = Rnd(1)

        ' Box-Muller transform: the two uniform deviates give two independent standard normal
        ' values (the sine and cosine forms), each scaled by fSdev and shifted by fMean; a third
        ' Rnd picks one of them and the other is discarded.
        Dim Q1 As Double = fMean + fSdev * Math.Sqrt(-2.0# * Math.Log(fRand1)) * Math.Sin(2.0# * Math.PI * fRand2)
        Dim Q2 As Double = fMean + fSdev * Math.Sqrt(-2.0# * Math.Log(fRand1)) * Math.Cos(2.0# * Math.PI * fRand2)
        Return If(Rnd(1) > 0.5#, Q1, Q2)
    End Function

    Public Sub Fill(bUniform As Boolean, bIntegers As Boolean, Low As Double, High As Double)
        bIsSorted = False
        Dim Index As Integer
        ' Randomize reseeds from the system timer, so repeated Fill calls give different
        ' sequences.
        Randomize()

        If bUniform Then
            If bIntegers Then
                ' Fix truncates toward zero, so bounds of 2.7 and -2.7 become 2 and -2. CLng then
                ' rounds the scaled deviate to the nearest whole number, so results span iLow to
                ' iHigh inclusive. With Low 1 and High 6, 5*Rnd lies in [0,5) and rounds to 0..5,
                ' giving 1..6, with the two end values roughly half as likely as the inner ones.
                Dim iLow As Long = Fix(Low)
                Dim iHigh As Long = Fix(High)
                For Index = 0 To arrSize
                    data(Index) = iLow + CLng((iHigh - iLow) * Rnd(1))
                Next
            Else
                For Index = 0 To arrSize
                    data(Index) = Low + (High - Low) * Rnd(1)
                Next
            End If
        Else
            If (bIntegers) Then
                ' In normal mode Low is the mean and High the standard deviation. The integer
                ' variant truncates both and then each deviate, so 3.9 becomes 3 and -3.9 becomes
                ' -3.
                Dim dfMean As Double = Fix(Low)
                Dim dfStdDev As Double = Fix(High)
                For Index = 0 To arrSize
                    data(Index) = Fix(RandomNormal(dfMean, dfStdDev))
                Next
            Else
                Dim dfMean As Double = Low
                Dim dfStdDev As Double = High
                For Index = 0 To arrSize
                    data(Index) = RandomNormal(dfMean, dfStdDev)
                Next
            End If
        End If
    End Sub

    Public Sub New(ByVal varName As String, ByVal arrSize As Integer, bUniform As Boolean, bIntegers As Boolean, Low As Double, High As Double)
        arrName = varName
        Me.arrSize = arrSize
        ReDim data(arrSize)
        Call Fill(bUniform, bIntegers, Low, High)
        StoreIndex = 0
        RecallIndex = 0
    End Sub

    ''' <summary>
    ''' Arithmetic sequence built by repeated addition: First 1, Increment 0.5 and arrSize 3 give 1,
    ''' 1.5, 2, 2.5. With fractional increments, rounding error can accumulate along the array.
    ''' </summary>
    Public Sub Fill(First As Double, Increment As Double)
        bIsSorted = False
        For Index As Integer = 0 To arrSize
            data(Index) = First
            First = First + Increment
        Next
    End Sub

    '===============================================================================================================================
    Public Sub New(ByVal varName As String, ByVal arrSize As Integer, First As Double, Increment As Double)
        arrName = varName
        Me.arrSize = arrSize
        ReDim data(arrSize)
        Call Fill(First, Increment)
        StoreIndex = 0
        RecallIndex = 0
    End Sub

    ''' <summary>
    ''' Integer or Long arguments select this overload over Fill(Double, Double), because Long is
    ''' the narrower widening target.
    ''' </summary>
    Public Sub Fill(Low As Long, High As Long)
        bIsSorted = False
        Randomize()
        For Index As Integer = 0 To arrSize
            ' Fix truncates, so values lie in Low to High-1: Low 1 and High 6 give 1 to 5 and
            ' never 6.
            data(Index) = Low + Fix((High - Low) * Rnd(1))
        Next

    End Sub

    '===============================================================================================================================
    Public Sub New(ByVal varName As String, ByVal arrSize As Integer, Low As Long, High As Long)
        arrName = varName
        Me.arrSize = arrSize
        ReDim data(arrSize)
        Call Fill(Low, High)
        StoreIndex = 0
        RecallIndex = 0
    End Sub


    Public Function GetSize() As Integer
        Return arrSize
    End Function

    Public Sub Resize(newArrSize As Integer)
        ' A sorted array that is shrunk stays sorted. Growing it appends zeros (ReDim Preserve
        ' keeps old values and zero-fills new slots), and those zeros may break the order, so the
        ' flag is dropped.
        bIsSorted = ((newArrSize <= arrSize) And bIsSorted)
        ReDim Preserve data(newArrSize)
        arrSize = newArrSize
    End Sub

    Public Sub Reset() 'Reset the array to its initial empty state
        ' With an upper bound of -1, loops that run 0 To arrSize do nothing, and a later Store at
        ' any index grows data again.
        arrSize = -1
        ReDim data(0)
        bIsSorted = False
    End Sub

    Public Sub Store(Index As Integer, X As Double)
        ' Negative indexes are folded, so Store(-3, x) writes slot 3.
        Index = Math.Abs(Index)
        If Index <= arrSize Then
            data(Index) = X             'Store 
        Else
            ' Writing past the end grows data to exactly Index and zero-fills the gap: with
            ' arrSize 4, Store(7, x) leaves slots 5 and 6 at 0.
            arrSize = Index             'Extend array
            ReDim Preserve data(arrSize)
            data(arrSize) = X
        End If
        bIsSorted = False
    End Sub

    Public Sub StoreIncIndex(X As Double)
        Dim Iptr As Integer = Math.Abs(StoreIndex)
        ' A cursor past the end wraps to 0. After the last slot is written, StoreIndex becomes
        ' arrSize+1, so the next call writes slot 0.
        If Iptr > arrSize Then Iptr = 0
        data(Iptr) = X
        StoreIndex = (Iptr + 1)
        bIsSorted = False
    End Sub

    Public Sub StoreDecIndex(X As Double)
        Dim Iptr As Integer = Math.Abs(StoreIndex)
        If Iptr > arrSize Then Iptr = 0
        data(Iptr) = X
        ' Moving down from slot 0 wraps the cursor to arrSize.
        If Iptr > 0 Then
            StoreIndex = Iptr - 1
        Else
            StoreIndex = arrSize
        End If
        bIsSorted = False
    End Sub

    Public Sub StoreKeepIndex(X As Double)
        Dim Iptr As Integer = Math.Abs(StoreIndex)
        ' Writes without moving, but stores the normalized cursor back so later calls see an
        ' in-range value.
        If Iptr > arrSize Then Iptr = 0
        data(Iptr) = X
        StoreIndex = Iptr
        bIsSorted = False
    End Sub

    Public Sub StorePlus(Index As Integer, X As Double)
        Index = Math.Abs(Index)
        If Index <= arrSize Then
            data(Index) += X             'Add and store
        Else
            arrSize = Index             'Extend array
            ' The new slot starts at 0, so it ends up holding X (StoreMinus likewise leaves -X).
            ReDim Preserve data(arrSize)
            data(arrSize) += X
        End If
        bIsSorted = False
    End Sub

    Public Sub StoreMinus(Index As Integer, X As Double)
        Index = Math.Abs(Index)
        If Index <= arrSize Then
            data(Index) -= X             'Subtract and store
        Else
            arrSize = Index             'Extend array
            ReDim Preserve data(arrSize)
            data(arrSize) -= X
        End If
        bIsSorted = False
    End Sub

    Public Sub StoreMult(Index As Integer, X As Double)
        Index = Math.Abs(Index)
        If Index <= arrSize Then
            data(Index) *= X             'Multiply and store
        Else
            ' The new slot is set to 0, which is what a fresh slot times a finite X gives.
            arrSize = Index             'Extend array
            ReDim Preserve data(arrSize)
            data(arrSize) = 0.0#
        End If
        bIsSorted = False
    End Sub

    Public Sub StoreDiv(Index As Integer, X As Double)
        Index = Math.Abs(Index)
        ' Division by zero is skipped: an in-range slot keeps its value, though bIsSorted is still
        ' cleared. Past the end, the array grows and the new slot is 0 whatever X is.
        If (Index <= arrSize) And (X <> 0.0#) Then
            data(Index) /= X             'Divide and store
        ElseIf Index > arrSize Then
            arrSize = Index             'Extend array
            ReDim Preserve data(arrSize)
            data(arrSize) = 0.0#
        End If
        bIsSorted = False
    End Sub

    Public Function RecallIncIndex() As Double
        ' Returns the value under the cursor and then advances the cursor, wrapping from arrSize
        ' to 0: with arrSize 2, successive calls return slots 0, 1, 2, 0. An out-of-range cursor
        ' yields 0.0 and is left unchanged.
        Dim Iptr As Integer = Math.Abs(RecallIndex)
        If Iptr >= 0 And Iptr <= arrSize Then
            RecallIndex += 1
            If RecallIndex > arrSize Then RecallIndex = 0
            Return data(Iptr)
        End If
        Return 0.0#
    End Function

    Public Function RecallDecIndex() As Double
        Dim Iptr As Integer = Math.Abs(RecallIndex)
        If Iptr >= 0 And Iptr <= arrSize Then
            ' Walks downward and wraps the cursor from 0 to arrSize.
            RecallIndex -= 1
            If RecallIndex < 0 Then RecallIndex = arrSize
            Return data(Iptr)
        End If
        Return 0.0#
    End Function

    Public Function RecallKeepIndex() As Double
        Dim Iptr As Integer = Math.Abs(RecallIndex)
        If Iptr >= 0 And Iptr <= arrSize Then
            Return data(Iptr)
        End If
        Return 0.0#
    End Function

    Public Function Recall(index As Integer) As Double
        ' An out-of-range index returns 0.0 instead of raising an error, so a stored 0 cannot be
        ' told apart from a miss.
        If index >= 0 And index <= arrSize Then
            Return data(index)
        End If
        Return 0.0#
    End Function

    Public Sub SortAscending()
        Dim i As Integer, j As Integer
        ' Gap sort: the gap starts at the element count and shrinks to 5/11 of itself each round,
        ' never below 1. At each gap, passes repeat until one makes no exchange. For 10 elements
        ' the gaps are 4 then 1, and repeating the gap-1 round until it is clean leaves the data
        ' in order. With 0 or 1 elements the loop never runs and the array counts as sorted.
        Dim m As Integer = arrSize + 1
        While m > 1
            m = Fix(m * 5.0# / 11.0#)
            If m < 1 Then m = 1
            Dim bFlag As Boolean              'Used to detect unsorted data
            Do
                bFlag = True
                ' i stops at arrSize - m, so j = i + m never passes arrSize.
                For i = 0 To arrSize - m      'Compare adjacent elements and exchange them if required
                    j = i + m
                    Dim Tvar As Double
                    If data(i) > data(j) Then                                             'Compare adjacent elements
                        Tvar = data(i) : data(i) = data(j) : data(j) = Tvar : bFlag = False  'Exchange them
                    End If
                Next
            Loop Until bFlag                    ' Loop until no exchanges were made
        End While
        bIsSorted = True
    End Sub

    Public Sub SortDescending()
        Dim i As Integer, j As Integer
        ' Same gap sequence as SortAscending with the comparison reversed. The result is
        ' descending, so the flag, which means ascending, is cleared.
        Dim m As Integer = arrSize + 1
        While m > 1
            m = Fix(m * 5.0# / 11.0#)
            If m < 1 Then m = 1
            Dim bFlag As Boolean              'Used to detect unsorted data
            Do
                bFlag = True
                For i = 0 To arrSize - m      'Compare adjacent elements and exchange them if required
                    j = i + m
                    Dim Tvar As Double
                    If data(i) < data(j) Then
                        bFlag = False                                             'Compare adjacent elements
                        Tvar = data(i) : data(i) = data(j) : data(j) = Tvar   'Exchange them
                        bFlag = False
                    End If
                Next
            Loop Until bFlag                    ' Loop until no exchanges were made
        End While
        bIsSorted = False
    End Sub

    Public Function Search(FindX As Double, Optional ByVal First As Integer = 0, Optional Tolerance As Double = 0.0#, Optional ByVal SearchMode As Integer = 0) As Integer
        ' A non-negative First scans forward from First. A negative First scans backward from
        ' -First, clamped to arrSize, so 0 always means forward from the start. SearchMode > 0
        ' finds the first value above FindX, < 0 the first value below it, and 0 the first value
        ' within Tolerance inclusive. The result is -1 when nothing matches.
        If First >= 0 Then
            Select Case SearchMode
                Case Is > 0
                    ' A First past arrSize leaves this loop empty and returns -1.
                    For Index As Integer = First To arrSize
                        If data(Index) > FindX Then Return Index
                    Next
                Case Is < 0
                    For Index As Integer = First To arrSize
                        If data(Index) < FindX Then Return Index
                    Next
                Case Else
                    For Index As Integer = First To arrSize
                        If Math.Abs(data(Index) - FindX) <= Tolerance Then Return Index
                    Next
            End Select
        Else
            First = -First
            If First > arrSize Then First = arrSize
            Select Case SearchMode
                Case Is > 0
                    For Index As Integer = First To 0 Step -1
                        If data(Index) > FindX Then Return Index
                    Next
                Case Is < 0
                    For Index As Integer = First To 0 Step -1
                        If data(Index) < FindX Then Return Index
                    Next
                Case Else
                    For Index As Integer = First To 0 Step -1
                        If Math.Abs(data(Index) - FindX) <= Tolerance Then Return Index
                    Next
            End Select
        End If
        Return -1
    End Function

    Public Function MiddleFirstSearch(FindX As Double, Optional ByVal Tolerance As Double = 0.0#, Optional ByVal SearchMode As Integer = 0) As Integer
        ' Probing starts at arrSize \ 2 and widens one step on each side, lower side first, so it
        ' returns the match nearest the middle. With arrSize 6 the visiting order is 3, 2, 4, 1,
        ' 5, 0, 6. The loop runs while either side has room, so with an uneven split the longer
        ' side finishes alone.
        Dim Begin As Integer = arrSize \ 2
        Dim I1 As Integer = Begin
        Select Case SearchMode
            Case Is < 0
                If data(Begin) < FindX Then Return Begin
                Do While I1 > 0 Or Begin < arrSize
                    If I1 > 0 Then
                        I1 -= 1
                        If data(I1) < FindX Then Return I1
                    End If
                    If Begin < arrSize Then
                        Begin += 1
                        If data(Begin) < FindX Then Return Begin
                    End If
                Loop
            Case Is > 0
                If data(Begin) > FindX Then Return Begin
                Do While I1 > 0 Or Begin < arrSize
                    If I1 > 0 Then
                        I1 -= 1
                        If data(I1) > FindX Then Return I1
                    End If
                    If Begin < arrSize Then
                        Begin += 1
                        If data(Begin) > FindX Then Return Begin

                    End If
                Loop
            Case Else
                If Math.Abs(data(Begin) - FindX) <= Tolerance Then Return Begin
                Do While I1 > 0 Or Begin < arrSize
                    If I1 > 0 Then
                        I1 -= 1
                        If Math.Abs(data(I1) - FindX) <= Tolerance Then Return I1
                    End If
                    If Begin < arrSize Then
                        Begin += 1
                        If Math.Abs(data(Begin) - FindX) <= Tolerance Then Return Begin
                    End If
                Loop
        End Select
        Return -1
    End Function

    Public Function CircularSearch(FindX As Double, Optional First As Integer = 0, Optional Tolerance As Double = 0.0#, Optional SearchMode As Integer = 0) As Integer
        ' A positive First scans from First to the end and then wraps to 0..First-1. Zero or a
        ' negative First scans backward from -First to 0 and then wraps from arrSize down to
        ' -First+1. With arrSize 5, First -2 visits 2, 1, 0, 5, 4, 3, and First 0 visits 0 and
        ' then 5 down to 1. The modes work as in Search.
        If First > 0 Then
            Select Case SearchMode
                Case Is < 0
                    For Index As Integer = First To arrSize
                        If data(Index) < FindX Then Return Index
                    Next
                    For Index As Integer = 0 To First - 1
                        If data(Index) < FindX Then Return Index
                    Next
                Case Is > 0
                    For Index As Integer = First To arrSize
                        If data(Index) > FindX Then Return Index
                    Next
                    For Index As Integer = 0 To First - 1
                        If data(Index) > FindX Then Return Index
                    Next
                Case Else
                    For Index As Integer = First To arrSize
                        If Math.Abs(data(Index) - FindX) <= Tolerance Then Return Index
                    Next
                    For Index As Integer = 0 To First - 1
                        If Math.Abs(data(Index) - FindX) <= Tolerance Then Return Index
                    Next
            End Select
        Else
            First = -First
            Select Case SearchMode
                Case Is < 0
                    For Index As Integer = First To 0 Step -1
                        If data(Index) < FindX Then Return Index
                    Next
                    For Index As Integer = arrSize To First + 1 Step -1
                        If data(Index) < FindX Then Return Index
                    Next
                Case Is > 0
                    For Index As Integer = First To 0 Step -1
                        If data(Index) > FindX Then Return Index
                    Next
                    For Index As Integer = arrSize To First + 1 Step -1
                        If data(Index) > FindX Then Return Index
                    Next
                Case Else
                    For Index As Integer = First To 0 Step -1
                        If Math.Abs(data(Index) - FindX) <= Tolerance Then Return Index
                    Next
                    For Index As Integer = arrSize To First + 1 Step -1
                        If Math.Abs(data(Index) - FindX) <= Tolerance Then Return Index
                    Next
            End Select
        End If
        Return -1
    End Function

    Public Function HeuristicSearch(FindX As Double, ByRef NewPosition As Integer, Optional Shift As Integer = 1, Optional First As Integer = 0, Optional Tolerance As Double = 0.0#) As Integer
        ' Finds the first match within Tolerance, scanning forward or backward as Search does, and
        ' swaps it Shift places away, so values sought often drift toward where later scans begin.
        ' It returns the pre-swap index. With a match at 4 and Shift -1, slots 3 and 4 swap, the
        ' return value is 4, and NewPosition is 3. A Shift of 0 leaves NewPosition equal to the
        ' index.
        NewPosition = -1
        If First >= 0 Then
            For Index As Integer = First To arrSize
                If Math.Abs(data(Index) - FindX) <= Tolerance Then
                    Dim PtrNew As Integer = Index + Shift
                    NewPosition = Index
                    If Shift < 0 Then
                        If PtrNew >= 0 Then
                            bIsSorted = False
                            Dim Tvar As Double
                            Tvar = data(Index) : data(Index) = data(PtrNew) : data(PtrNew) = Tvar
                        End If
                        ' NewPosition receives Index + Shift even when that lies outside
                        ' 0..arrSize and no swap was made: Shift -1 on a match at slot 0 yields
                        ' -1, the same value as no match.
                        NewPosition = PtrNew
                    ElseIf Shift > 0 Then
                        If PtrNew <= arrSize Then
                            bIsSorted = False
                            Dim Tvar As Double
                            Tvar = data(Index) : data(Index) = data(PtrNew) : data(PtrNew) = Tvar
                        End If
                        NewPosition = PtrNew
                    End If
                    Return Index
                End If
            Next
        Else
            First = -First
            If First > arrSize Then First = arrSize
            For Index As Integer = First To 0 Step -1
                If Math.Abs(data(Index) - FindX) <= Tolerance Then
                    Dim PtrNew As Integer = Index + Shift
                    NewPosition = Index
                    If Shift < 0 Then
                        If PtrNew >= 0 Then
                            bIsSorted = False
                            Dim Tvar As Double
                            Tvar = data(Index) : data(Index) = data(PtrNew) : data(PtrNew) = Tvar
                        End If
                        NewPosition = PtrNew
                    ElseIf Shift > 0 Then
                        If PtrNew <= arrSize Then
                            bIsSorted = False
                            Dim Tvar As Double
                            Tvar = data(Index) : data(Index) = data(PtrNew) : data(PtrNew) = Tvar
                        End If
                        NewPosition = PtrNew
                    End If
                    Return Index
                End If
            Next
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Clears bIsSorted, since ascending data ends up descending.
    ''' </summary>
    Public Sub Reverse()
        ' The two indexes meet in the middle: with 5 elements, pairs (0,4) and (1,3) swap and slot
        ' 2 stays.
        Dim First As Integer = 0, Last As Integer = arrSize
        While First < Last
            Dim Temp As Double = data(First) : data(First) = data(Last) : data(Last) = Temp
            First += 1
            Last -= 1
        End While
        bIsSorted = False

    End Sub

    '#####################################################################################################################################
    '  Procedure BinarySearch locates item with the given FindX value and tolerance, and returns the location of one match
    '  and the number of matches immediately above and below it.
    '#####################################################################################################################################
    Public Function BinarySearch(FindX As Double, Tolerance As Double, ByRef CountAbove As Integer, ByRef CountBelow As Integer) As Integer
        Dim Lower As Integer = 0
        Dim Upper As Integer = arrSize
        ' Bisection needs ascending order, so an unsorted array is sorted in place first; indexes
        ' returned by earlier calls may then point at different values.
        If Not bIsSorted Then SortAscending()
        Dim I1 As Integer
        Dim K1 As Integer = -1
        CountAbove = 0
        CountBelow = 0
        'Find a match using bisection 
        While Lower <= Upper
            ' With data 1, 2, 2, 2, 5, FindX 2 and Tolerance 0, the first probe is (0+4)\2 = 2,
            ' which matches.
            I1 = (Lower + Upper) \ 2
            Dim ArrValue As Double = data(I1)
            If Math.Abs(FindX - ArrValue) <= Tolerance Then
                K1 = I1
                Exit While
            ElseIf FindX > ArrValue Then
                Lower = I1 + 1
            Else
                Upper = I1 - 1
            End If
        End While
        'Search for other matches to the right and left 
        If K1 > -1 Then
            I1 = K1 + 1
            While I1 <= arrSize
                If Math.Abs(FindX - data(I1)) <= Tolerance Then
                    CountAbove += 1
                    I1 += 1
                Else
                    Exit While
                End If
            End While
            I1 = K1 - 1
            While I1 >= 0
                If Math.Abs(FindX - data(I1)) <= Tolerance Then
                    CountBelow += 1
                    I1 -= 1
                Else
                    Exit While
                End If
            End While
        End If
        Return K1
    End Function

End Class
