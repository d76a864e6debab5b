' Keeps a set of named numeric arrays, each a CDynArr, in slots 1 to count of arrCollect, with
' slot 0 left empty, and finds them through a CHashTable that maps upper-cased names to slot
' numbers. Nearly every public method calls FindVar first, treats 0 as a missing name, and then
' hands the work to the CDynArr in that slot. Store, its arithmetic variants and the Read
' functions create missing arrays on the fly. Most other methods report a missing name through
' sErrMessage, a console line or a sentinel return such as -1, -2 or 0. The Read and Write
' functions move arrays to and from text files with one row per line and comma-separated fields,
' and RemoveVar keeps the slots packed by moving the last array into the freed slot.
Imports System.IO
Imports System.Math


Public Class CDynArrCollection
    ''' <summary>
    ''' Number of arrays held, which is also the highest used slot in arrCollect; a new array always
    ''' takes slot count + 1.
    ''' </summary>
    Dim count As Integer = 0
    Dim arrCollect() As CDynArr   'collection of Dynamic arrays
    ''' <summary>
    ''' Holds only the latest error text; a later error overwrites it and it stays until
    ''' ResetErrMessage clears it, so callers should read it right after the call they care about.
    ''' </summary>
    Dim sErrMessage As String = ""
    ''' <summary>
    ''' Maps each array name, upper-cased by CHashTable itself, to its slot in arrCollect; lookups
    ''' of absent names return 0, a slot no array ever occupies.
    ''' </summary>
    Dim ArrHashTable As New CHashTable
    '--------------------------------------------------------


    Protected Function ParseInt(s As String) As Integer
        ' A string that is not an integer gives 0 and leaves a message in sErrMessage; the caller
        ' gets no other sign of failure.
        Dim n As Integer
        If Integer.TryParse(s, n) Then Return n
        sErrMessage = "Dynamic array error in converting '" & s & "' into an integer. Conversion yields 0"
        Return 0
    End Function
    Protected Function ParseDbl(s As String) As Double
        ' Unlike ParseInt, failure yields 1, so an empty or non-numeric field read by the Read
        ' functions becomes a stored 1 while reading goes on. Double.TryParse accepts leading and
        ' trailing spaces, so fields written with ", " by Write3Vars parse again.
        Dim n As Double
        If Double.TryParse(s, n) Then Return n
        sErrMessage = "Dynamic array error in converting '" & s & "' into an a real value. Conversion yields 1"
        Return 1
    End Function
    Public Function GetErrorMessage() As String
        Return sErrMessage
    End Function
    Public Sub ResetErrMessage()
        sErrMessage = ""
    End Sub
    Public Function DoesArrNameExist(varName As String) As Boolean
        ' FindVar gives 0 for an absent name and slots start at 1, so any positive result means
        ' the array exists.
        Return FindVar(varName) > 0
    End Function
    Public Function GetArrSize(varName As String) As Integer
        Dim index As Integer = FindVar(varName)
        ' Returns the stored arrSize, which is the top valid position: an array with arrSize 4
        ' holds five values. Missing arrays give -1.
        If index > 0 Then Return arrCollect(index).arrSize
        Return -1
    End Function
    Public Sub Reset(varName As String)
        Dim index As Integer = FindVar(varName)
        If index > 0 Then arrCollect(index).Reset() Else sErrMessage = "Array '" & varName & "' does not exist"
    End Sub
    Public Sub AddVar(varName As String, arrSize As Integer, bUniform As Boolean, bIntegers As Boolean, Low As Double, High As Double)
        Dim idx As Integer = FindVar(varName)
        ' A new name takes slot count + 1 after arrCollect grows by one, with ReDim Preserve
        ' keeping the existing slots. An existing name keeps its slot and is resized and refilled
        ' with the new settings instead.
        If idx < 1 Then   'add the new Var
            count += 1
            ReDim Preserve arrCollect(count)
            arrCollect(count) = New CDynArr(varName.ToUpper, arrSize, bUniform, bIntegers, Low, High)
            arrCollect(count).arrSize = arrSize      'Remember: positions 0 to arrSize are the valid data points
            arrCollect(count).arrName = varName.ToUpper
            ' Registered under the caller's spelling; CHashTable upper-cases it, so later lookups
            ' ignore case.
            ArrHashTable.Insert(varName, count)
        Else
            arrCollect(idx).Resize(arrSize)
            arrCollect(idx).Fill(bUniform, bIntegers, Low, High)
        End If
    End Sub
    Public Sub AddVar(varName As String, arrSize As Integer, First As Double, Increment As Double)
        Dim idx As Integer = FindVar(varName)
        ' Same slot rules as the first overload; First and Increment go to the new array's
        ' constructor or, for an existing name, to its Fill after the resize.
        If idx < 1 Then   'add the new Var
            count += 1
            ReDim Preserve arrCollect(count)
            arrCollect(count) = New CDynArr(varName.ToUpper, arrSize, First, Increment)
            arrCollect(count).arrSize = arrSize      'Remember: positions 0 to arrSize are the valid data points
            arrCollect(count).arrName = varName.ToUpper
            ArrHashTable.Insert(varName, count)
        Else
            arrCollect(idx).Resize(arrSize)
            arrCollect(idx).Fill(First, Increment)
        End If
    End Sub
    Public Sub AddVar(varName As String, arrSize As Integer)
        Dim idx As Integer = FindVar(varName)
        ' Same slot rules again, but an existing array is only resized and not refilled.
        If idx < 1 Then  'add the new Var
            count += 1
            ReDim Preserve arrCollect(count)
            arrCollect(count) = New CDynArr(varName.ToUpper, arrSize)
            arrCollect(count).arrSize = arrSize      'Remember: positions 0 to arrSize are the valid data points
            arrCollect(count).arrName = varName.ToUpper
            ArrHashTable.Insert(varName, count)

        Else   'array already exists
            arrCollect(idx).Resize(arrSize)

        End If
    End Sub
    Public Sub RemoveVar(varName As String)
        Dim idx As Integer = FindVar(varName)
        If idx > 0 Then
            'remove this entry!
            ReDim Preserve arrCollect(idx).data(0)
            ' Keeps slots 1 to count packed by moving the last array into the freed slot. With A,
            ' B, C in slots 1 to 3, removing A puts C in slot 1, re-registers C as 1, and count
            ' becomes 2.
            If idx < count Then
                arrCollect(idx) = arrCollect(count)
                ' Delete must come before Insert: Insert skips names already present, so without
                ' it C would still map to its old slot, which the ReDim below removes.
                ArrHashTable.Delete(arrCollect(idx).arrName)
                ArrHashTable.Insert(arrCollect(idx).arrName, idx)
            End If
            count -= 1
            ReDim Preserve arrCollect(count)
            ' The removed name is deleted last; when it was in the last slot, this is the only
            ' change the hash table needs.
            ArrHashTable.Delete(varName)
        Else
            ' Unlike most methods here, a missing name is reported on the console and sErrMessage
            ' is left untouched.
            Console.WriteLine("Named array " & varName & " does not exist in command ARDEL.")
        End If
    End Sub
    ''' <summary>
    ''' The two arrays, with their data, sizes and cursors, exchange slots; each slot keeps its
    ''' name, so the hash table needs no change.
    ''' </summary>
    Public Sub SwapVars(varName1 As String, varName2 As String)
        Dim idx1 As Integer = FindVar(varName1)
        Dim idx2 As Integer = FindVar(varName2)
        Dim oldName As String
        If idx1 = 0 And idx2 = 0 Then
            sErrMessage = "Named arrays " & varName1 & " and " & varName2 & " do not exist in command ARSWAP"
            Exit Sub
        End If
        If idx1 = 0 Then
            sErrMessage = "Named array " & varName1 & " does not exist in command ARSWAP"
            Exit Sub
        End If
        If idx2 = 0 Then
            sErrMessage = "Named array " & varName2 & " does not exist in command ARSWAP"
            Exit Sub
        End If
        ' Names differing only in case find the same slot, since the hash table upper-cases them,
        ' and so end here.
        If idx1 = idx2 Then
            sErrMessage = "Why swap the same named array (" & varName1 & ") in command ARSWAP?"
            Exit Sub
        End If

        Dim temp As CDynArr = arrCollect(idx1)
        arrCollect(idx1) = arrCollect(idx2)
        arrCollect(idx2) = temp
        oldName = arrCollect(idx1).arrName
        arrCollect(idx1).arrName = arrCollect(idx2).arrName
        arrCollect(idx2).arrName = oldName
    End Sub
    Public Sub CopyVar(SourceVar As String, TargetVar As String)

        Dim SrcIdx As Integer = FindVar(SourceVar)
        Dim TrgIdx As Integer
        Dim i As Integer

        If SrcIdx > 0 Then
            TrgIdx = FindVar(TargetVar)
            ' A new target is created with the source's arrSize, and its slot is looked up again
            ' because AddVar does not return it.
            If TrgIdx = 0 Then       'add the new Var
                AddVar(TargetVar, arrCollect(SrcIdx).arrSize)
                TrgIdx = FindVar(TargetVar)
            Else   'array already exists
                ' The class-level Resize is used so that the target's arrSize is also set to the
                ' source's.
                Resize(TargetVar, arrCollect(SrcIdx).arrSize)
            End If
            ' Copies positions 0 to arrSize inclusive, arrSize + 1 values; a source with arrSize 4
            ' copies five.
            For i = 0 To arrCollect(SrcIdx).arrSize
                arrCollect(TrgIdx).data(i) = arrCollect(SrcIdx).data(i)
            Next
            ' The sort flag and both cursors are copied as well, so the cursor-based Store and
            ' Recall calls on the target continue from the same positions as on the source.
            arrCollect(TrgIdx).bIsSorted = arrCollect(SrcIdx).bIsSorted
            arrCollect(TrgIdx).StoreIndex = arrCollect(SrcIdx).StoreIndex
            arrCollect(TrgIdx).RecallIndex = arrCollect(SrcIdx).RecallIndex

        Else
            sErrMessage = "Variable " & SourceVar & " does not exist"
        End If
    End Sub
    Public Sub Fill(varName As String, bUniform As Boolean, bIntegers As Boolean, Low As Double, High As Double)
        Dim idx As Integer = FindVar(varName.ToUpper)
        If idx > 0 Then arrCollect(idx).Fill(bUniform, bIntegers, Low, High) Else sErrMessage = "Array '" & varName & "' does not exist"
    End Sub
    Public Sub Fill(varName As String, First As Double, Increment As Double)
        Dim idx As Integer = FindVar(varName.ToUpper)
        If idx > 0 Then arrCollect(idx).Fill(First, Increment) Else sErrMessage = "Array '" & varName & "' does not exist"
    End Sub
    Public Sub Resize(varName As String, newArrSize As Integer)
        Dim idx As Integer = FindVar(varName)
        If idx > 0 Then
            arrCollect(idx).Resize(newArrSize)
            ' arrSize is set here after the array's own Resize because CopyVar and the Write
            ' functions loop from 0 to arrSize.
            arrCollect(idx).arrSize = newArrSize
        Else
            sErrMessage = "Array '" & varName & "' does not exsit"
        End If
    End Sub
    Public Function FindVar(varName As String) As Integer
        Return ArrHashTable.Find(varName)
    End Function
    Public Function GetSize(varName As String) As Integer
        Dim idx As Integer = FindVar(varName)
        ' Unlike GetArrSize, this asks the array itself through its GetSize; a missing name gives
        ' -1.
        If idx > 0 Then Return arrCollect(idx).GetSize Else Return -1
    End Function

    Public Sub Store(varName As String, Index As Integer, X As Double)
        Dim idx As Integer = FindVar(varName)
        If idx > 0 Then
            arrCollect(idx).Store(Index, X)
        Else  'Var did not exist, add it
            ' A missing array is created with arrSize equal to Index, so Index becomes its top
            ' valid position: Store("X", 10, 3.5) on a new X makes positions 0 to 10 and puts 3.5
            ' at 10.
            AddVar(varName, Index)   'This is the max index at this point
            idx = FindVar(varName)
            arrCollect(idx).Store(Index, X)
        End If

    End Sub
    ''' <summary>
    ''' Skips the name lookup, so varIndex must be a slot from 1 to count obtained from FindVar.
    ''' RemoveVar can move the last array into another slot, so a saved slot must be looked up again
    ''' after any removal.
    ''' </summary>
    Public Sub QStore(varIndex As Integer, Index As Integer, X As Double)
        arrCollect(varIndex).Store(Index, X)
    End Sub
    Public Sub SetStoreIndex(varName As String, Index As Integer)
        Dim idx As Integer = FindVar(varName)
        If idx > 0 Then
            ' An out-of-range Index is not clamped but reset to 0: with arrSize 9, Index 12 puts
            ' the cursor at 0. A missing array is ignored with no message.
            If Index < 0 Or Index > arrCollect(idx).arrSize Then Index = 0
            arrCollect(idx).StoreIndex = Index
        End If
    End Sub
    Public Function GetStoreIndex(varName As String) As Integer
        Dim idx As Integer = FindVar(varName)
        If idx > 0 Then Return arrCollect(idx).StoreIndex
        Return -1
    End Function
    Public Sub IncStoreIndex(varName As String, DeltaIndex As Integer)
        Dim idx As Integer = FindVar(varName)
        If idx > 0 Then
            ' The cursor is clamped to 0 to arrSize: with StoreIndex 8, arrSize 9 and DeltaIndex
            ' 5, the sum 13 becomes 9, while DeltaIndex -20 gives 0.
            arrCollect(idx).StoreIndex += DeltaIndex
            arrCollect(idx).StoreIndex = Max(0, arrCollect(idx).StoreIndex)
            arrCollect(idx).StoreIndex = Min(arrCollect(idx).arrSize, arrCollect(idx).StoreIndex)
        End If
    End Sub
    ''' <summary>
    ''' This, StoreDecIndex and StoreKeepIndex work at the array's own StoreIndex cursor; a missing
    ''' name is ignored with no message and no new array, unlike Store.
    ''' </summary>
    Public Sub StoreIncIndex(varName As String, X As Double)
        Dim idx As Integer = FindVar(varName)
        If idx > 0 Then
            arrCollect(idx).StoreIncIndex(X)
        Else

        End If
    End Sub
    Public Sub StoreDecIndex(varName As String, X As Double)
        Dim idx As Integer = FindVar(varName)
        If idx > 0 Then
            arrCollect(idx).StoreDecIndex(X)
        Else

        End If
    End Sub
    Public Sub StoreKeepIndex(varName As String, X As Double)
        Dim idx As Integer = FindVar(varName)
        If idx > 0 Then
            arrCollect(idx).StoreKeepIndex(X)
        Else

        End If
    End Sub
    ''' <summary>
    ''' As in Store, a missing array is created with Index as its top position before X is applied
    ''' at Index; StoreMinus, StoreMult and StoreDiv follow the same pattern.
    ''' </summary>
    Public Sub StorePlus(varName As String, Index As Integer, X As Double)
        Dim idx As Integer = FindVar(varName)
        If idx > 0 Then
            arrCollect(idx).StorePlus(Index, X)
        Else   'Var did not exist, add it
            AddVar(varName, Index)   'This is the max index at this point
            idx = FindVar(varName)
            arrCollect(idx).StorePlus(Index, X)
        End If

    End Sub
    Public Sub StoreMinus(varName As String, Index As Integer, X As Double)
        Dim idx As Integer = FindVar(varName)
        If idx > 0 Then
            arrCollect(idx).StoreMinus(Index, X)
        Else   'Var did not exist, add it
            AddVar(varName, Index)   'This is the max index at this point
            idx = FindVar(varName)
            arrCollect(idx).StoreMinus(Index, X)
        End If

    End Sub
    Public Sub StoreMult(varName As String, Index As Integer, X As Double)
        Dim idx As Integer = FindVar(varName)
        If idx > 0 Then
            arrCollect(idx).StoreMult(Index, X)
        Else   'Var did not exist, add it
            AddVar(varName, Index)   'This is the max index at this point
            idx = FindVar(varName)
            arrCollect(idx).StoreMult(Index, X)
        End If

    End Sub
    Public Sub StoreDiv(varName As String, Index As Integer, X As Double)
        Dim idx As Integer = FindVar(varName)
        If idx > 0 Then
            arrCollect(idx).StoreDiv(Index, X)
        Else   'Var did not exist, add it
            AddVar(varName, Index)   'This is the max index at this point
            idx = FindVar(varName)
            arrCollect(idx).StoreDiv(Index, X)
        End If

    End Sub
    Public Sub IncRecallIndex(varName As String, DeltaIndex As Integer)
        Dim idx As Integer
        idx = FindVar(varName)
        If idx > 0 Then
            ' Clamped to 0 to arrSize in the same way as IncStoreIndex.
            arrCollect(idx).RecallIndex += DeltaIndex
            arrCollect(idx).RecallIndex = Max(0, arrCollect(idx).RecallIndex)
            arrCollect(idx).RecallIndex = Min(arrCollect(idx).arrSize, arrCollect(idx).RecallIndex)
        End If
    End Sub
    Public Function GetRecallIndex(varName As String) As Integer
        Dim idx As Integer = FindVar(varName)
        If idx > 0 Then Return arrCollect(idx).RecallIndex
        Return -1
    End Function
    Public Sub SetRecallIndex(varName As String, Index As Integer)
        Dim idx As Integer = FindVar(varName)
        If idx > 0 Then
            ' Out-of-range values reset the recall cursor to 0, as in SetStoreIndex.
            If Index < 0 Or Index > arrCollect(idx).arrSize Then Index = 0
            arrCollect(idx).RecallIndex = Index
        End If
    End Sub
    ''' <summary>
    ''' This and the other Recall functions return 0 for a missing array, which the caller cannot
    ''' tell apart from a stored 0.
    ''' </summary>
    Public Function RecallIncIndex(varName As String) As Double
        Dim idx As Integer = FindVar(varName.ToUpper)
        If idx > 0 Then Return arrCollect(idx).RecallIncIndex()
        Return 0
    End Function
    Public Function RecallDecIndex(varName As String) As Double
        Dim idx As Integer = FindVar(varName.ToUpper)
        If idx > 0 Then Return arrCollect(idx).RecallDecIndex()
        Return 0
    End Function
    Public Function RecallKeepIndex(varName As String) As Double
        Dim idx As Integer = FindVar(varName.ToUpper)
        If idx > 0 Then Return arrCollect(idx).RecallKeepIndex()
        Return 0
    End Function
    Public Function Recall(varName As String, Index As Integer) As Double
        Dim idx As Integer = FindVar(varName.ToUpper)
        If idx > 0 Then Return arrCollect(idx).Recall(Index)
        Return 0
    End Function
    ''' <summary>
    ''' Same slot precondition as QStore.
    ''' </summary>
    Public Function QRecall(varIndex As Integer, Index As Integer) As Double
        Return arrCollect(varIndex).Recall(Index)
    End Function
    '--------------------------------Read Functions follow -----------------------------------------
    Protected Function QuickAddVar(varName As String) As String
        ' Creates the array with arrSize 1. Callers only reach here when FindVar returned 0, so
        ' the new array takes the last slot and count is its slot number.
        AddVar(varName, 1)
        Return count
    End Function
    Public Function Read1Var(sFilename As String, varName As String) As Integer
        Dim idx1 As Integer = FindVar(varName)
        ' The array is created before the file check, so a missing file still leaves a new array
        ' behind while the function returns 0.
        If idx1 = 0 Then idx1 = QuickAddVar(varName)

        Dim sData As String
        Dim n As Integer
        Dim X1 As Double

        If My.Computer.FileSystem.FileExists(sFilename) Then
            Dim sr As New StreamReader(sFilename)
            ' Reset comes before the first Store so that line n lands at position n, counting from
            ' 0; the return value is the number of lines read.
            arrCollect(idx1).Reset()
            n = 0
            While Not sr.EndOfStream
                sData = sr.ReadLine
                ' Each whole line is one value; a line that does not parse stores 1 and sets the
                ' error message.
                X1 = ParseDbl(sData)
                arrCollect(idx1).Store(n, X1)
                n += 1
            End While
            sr.Close()
            Return n
        Else
            Return 0
        End If

    End Function
    Public Function Read2Vars(sFilename As String, varName1 As String, varName2 As String) As Integer

        Dim idx1 As Integer = FindVar(varName1)
        If idx1 = 0 Then idx1 = QuickAddVar(varName1)

        Dim idx2 As Integer = FindVar(varName2)
        If idx2 = 0 Then idx2 = QuickAddVar(varName2)

        Dim sData, ss() As String
        Dim n As Integer
        Dim X1, X2 As Double

        If My.Computer.FileSystem.FileExists(sFilename) Then
            Dim sr As New StreamReader(sFilename)
            arrCollect(idx1).Reset()
            arrCollect(idx2).Reset()
            n = 0
            While Not sr.EndOfStream
                sData = sr.ReadLine
                ' Each line must hold at least two comma-separated fields, since ss(1) is read
                ' directly; further fields are ignored. "1.5,2" stores 1.5 in the first array and
                ' 2 in the second at row n.
                ss = sData.Split(",")
                X1 = ParseDbl(ss(0))
                arrCollect(idx1).Store(n, X1)
                X2 = ParseDbl(ss(1))
                arrCollect(idx2).Store(n, X2)
                n += 1
            End While
            sr.Close()
            Return n
        Else
            Return 0
        End If

    End Function
    Public Function Read3Vars(sFilename As String, varName1 As String, varName2 As String, varName3 As String) As Integer

        Dim idx1 As Integer = FindVar(varName1)
        If idx1 = 0 Then idx1 = QuickAddVar(varName1)

        Dim idx2 As Integer = FindVar(varName2)
        If idx2 = 0 Then idx2 = QuickAddVar(varName2)

        Dim idx3 As Integer = FindVar(varName3)
        If idx3 = 0 Then idx3 = QuickAddVar(varName3)

        Dim sData, ss() As String
        Dim n As Integer
        Dim X1, X2, X3 As Double

        If My.Computer.FileSystem.FileExists(sFilename) Then
            Dim sr As New StreamReader(sFilename)
            arrCollect(idx1).Reset()
            arrCollect(idx2).Reset()
            arrCollect(idx3).Reset()
            n = 0
            While Not sr.EndOfStream
                sData = sr.ReadLine
                ' Needs at least three fields per line, handled as in Read2Vars.
                ss = sData.Split(",")
                X1 = ParseDbl(ss(0))
                arrCollect(idx1).Store(n, X1)
                X2 = ParseDbl(ss(1))
                arrCollect(idx2).Store(n, X2)
                X3 = ParseDbl(ss(2))
                arrCollect(idx3).Store(n, X3)
                n += 1
            End While
            sr.Close()
            Return n
        Else
            Return 0
        End If

    End Function
    ''' <summary>
    ''' Returns True when at least one line was read, rather than the count the other Read functions
    ''' return.
    ''' </summary>
    Public Function Read4Vars(sFilename As String, varName1 As String, varName2 As String, varName3 As String, varName4 As String) As Boolean

        Dim idx1 As Integer = FindVar(varName1)
        If idx1 = 0 Then idx1 = QuickAddVar(varName1)

        Dim idx2 As Integer = FindVar(varName2)
        If idx2 = 0 Then idx2 = QuickAddVar(varName2)

        Dim idx3 As Integer = FindVar(varName3)
        If idx3 = 0 Then idx3 = QuickAddVar(varName3)

        Dim idx4 As Integer = FindVar(varName4)
        If idx4 = 0 Then idx4 = QuickAddVar(varName4)

        Dim sData, ss() As String
        Dim n As Integer
        Dim X1, X2, X3, X4 As Double

        If My.Computer.FileSystem.FileExists(sFilename) Then
            Dim sr As New StreamReader(sFilename)
            arrCollect(idx1).Reset()
            arrCollect(idx2).Reset()
            arrCollect(idx3).Reset()
            arrCollect(idx4).Reset()
            n = 0
            While Not sr.EndOfStream
                sData = sr.ReadLine
                ss = sData.Split(",")
                X1 = ParseDbl(ss(0))
                arrCollect(idx1).Store(n, X1)
                X2 = ParseDbl(ss(1))
                arrCollect(idx2).Store(n, X2)
                X3 = ParseDbl(ss(2))
                arrCollect(idx3).Store(n, X3)
                X4 = ParseDbl(ss(3))
                arrCollect(idx4).Store(n, X4)
                n += 1
            End While
            sr.Close()
            Return n <> 0
        Else
            Return False
        End If

    End Function
    Public Function ReadNVars(sFilename As String, N As Integer, varNames() As String) As Integer

        Dim i, ii As Integer
        Dim sData, ss() As String
        Dim X1 As Double


        ' Any exception, including a line with fewer than N fields, ends the read, sets the error
        ' message and returns 0. Values stored before it remain.
        Try
            ' Index 0 of IdMat is unused so that IdMat(i) matches the i-th name.
            Dim IdMat(N) As Integer
            'Code to make sure that all variables exist
            For i = 1 To N
                IdMat(i) = FindVar(varNames(i + 2))  'Adjust index: i=1 corresponds to position 3 in varNames(#) (command at index 0)
                If IdMat(i) = 0 Then IdMat(i) = QuickAddVar(varNames(i + 2))   'Add variable, if need be
            Next i

            ' A missing file skips to the final Return 0 without setting a message, but any arrays
            ' created above remain.
            If My.Computer.FileSystem.FileExists(sFilename) Then
                Dim sr As New StreamReader(sFilename)
                For i = 1 To N
                    arrCollect(IdMat(i)).Reset()
                Next i
                ii = 0
                Do While Not sr.EndOfStream
                    sData = sr.ReadLine
                    ss = sData.Split(",")

                    For i = 1 To N
                        ' Field i - 1 of the line goes to array i at row ii; with N = 2, the line
                        ' "4,5" stores 4 in the first array and 5 in the second at the same row.
                        X1 = ParseDbl(ss(i - 1))
                        arrCollect(IdMat(i)).Store(ii, X1)
                    Next i


                    ii += 1
                Loop
                sr.Close()
                Return ii
            End If
        Catch
            sErrMessage = "Error in READNVARS command"
        End Try
        Return 0

    End Function

    '--------------------------------------Write Functions follow ------------------------------------------------
    Public Function Write1Var(sFilename As String, varName As String) As Integer

        Dim idx, i As Integer
        Dim X As Double

        Try
            idx = FindVar(varName)
            If idx > 0 Then
                ' The StreamWriter(path) constructor replaces any existing file of that name.
                Dim sw As New StreamWriter(sFilename)
                ' Writes positions 0 to arrSize, one value per line, and returns the number of
                ' lines written.
                For i = 0 To arrCollect(idx).arrSize
                    X = arrCollect(idx).Recall(i)
                    sw.WriteLine(X)
                Next i

                sw.Close()
                Return arrCollect(idx).arrSize + 1
            Else
                ' With a missing name no Return runs, so the function yields the Integer default
                ' 0.
                Console.WriteLine("Variable " & varName & " does not exist in command WRITE1VAR.")
            End If
        Catch
            Console.WriteLine("File " & sFilename & " generated an error in command WRITE1VAR.")
            Return 0
        End Try

    End Function
    Public Function Write2Vars(sFilename As String, varName1 As String, varName2 As String) As Integer

        Dim idx1, idx2, i As Integer
        Dim X1, X2 As Double

        idx1 = FindVar(varName1)
        idx2 = FindVar(varName2)

        Try
            ' AndAlso stops before arrCollect is touched when a name is missing, because slot 0
            ' holds no array. Both arrays must share the same arrSize.
            If idx1 > 0 AndAlso idx2 > 0 AndAlso arrCollect(idx1).arrSize = arrCollect(idx2).arrSize Then
                Dim sw As New StreamWriter(sFilename)
                For i = 0 To arrCollect(idx1).arrSize
                    X1 = arrCollect(idx1).Recall(i)
                    X2 = arrCollect(idx2).Recall(i)
                    ' Values are separated by a comma with no space, while Write3Vars and
                    ' Write4Vars add a space after it; the Read functions parse both forms.
                    sw.WriteLine("{0},{1}", X1, X2)
                Next i

                sw.Close()
                Return arrCollect(idx1).arrSize + 1
            Else
                Console.WriteLine("Check variables " & varName1 & ", " & varName2 & " in command WRITE1VARS.")
            End If
        Catch
            Console.WriteLine("File " & sFilename & " generated an error in command WRITE2VARS.")
            Return 0
        End Try

    End Function

    Public Function Write3Vars(sFilename As String, varName1 As String, varName2 As String, varName3 As String) As Integer

        Dim idx1, idx2, idx3, i As Integer
        Dim X1, X2, X3 As Double

        idx1 = FindVar(varName1)
        idx2 = FindVar(varName2)
        idx3 = FindVar(varName3)

        ' Built with AndAlso so that arrSize is compared only once all three slots are known to
        ' hold arrays.
        Dim bCondition As Boolean = idx1 > 0 AndAlso idx2 > 0 AndAlso idx3 > 0
        bCondition = bCondition AndAlso arrCollect(idx1).arrSize = arrCollect(idx2).arrSize
        bCondition = bCondition AndAlso arrCollect(idx1).arrSize = arrCollect(idx3).arrSize

        Try
            If bCondition Then

                Dim sw As New StreamWriter(sFilename)
                For i = 0 To arrCollect(idx1).arrSize
                    X1 = arrCollect(idx1).Recall(i)
                    X2 = arrCollect(idx2).Recall(i)
                    X3 = arrCollect(idx3).Recall(i)
                    sw.WriteLine("{0}, {1}, {2}", X1, X2, X3)
                Next i

                sw.Close()
                Return arrCollect(idx1).arrSize + 1
            Else
                Console.WriteLine("Check variables " & varName1 & ", " & varName2 & ", " & varName3 & " in command WRITE3VARS.")
            End If
        Catch
            Console.WriteLine("File " & sFilename & " generated an error in command WRITE3VARS.")
            Return 0
        End Try
    End Function
    Public Function Write4Vars(sFilename As String, varName1 As String, varName2 As String, varName3 As String, varName4 As String) As Integer

        Dim idx1, idx2, idx3, idx4, i As Integer
        Dim X1, X2, X3, X4 As Double

        idx1 = FindVar(varName1)
        idx2 = FindVar(varName2)
        idx3 = FindVar(varName3)
        idx4 = FindVar(varName4)

        ' Same guard as Write3Vars, extended to a fourth array.
        Dim bCondition As Boolean = idx1 > 0 AndAlso idx2 > 0 AndAlso idx3 > 0 AndAlso idx4 > 0
        bCondition = bCondition AndAlso arrCollect(idx1).arrSize = arrCollect(idx2).arrSize
        bCondition = bCondition AndAlso arrCollect(idx1).arrSize = arrCollect(idx3).arrSize
        bCondition = bCondition AndAlso arrCollect(idx1).arrSize = arrCollect(idx4).arrSize

        Try
            If bCondition Then

                Dim sw As New StreamWriter(sFilename)
                For i = 0 To arrCollect(idx1).arrSize
                    X1 = arrCollect(idx1).Recall(i)
                    X2 = arrCollect(idx2).Recall(i)
                    X3 = arrCollect(idx3).Recall(i)
                    X4 = arrCollect(idx4).Recall(i)
                    sw.WriteLine("{0}, {1}, {2}, {3}", X1, X2, X3, X4)
                Next i

                sw.Close()
                Return arrCollect(idx1).arrSize + 1
            Else
                Console.WriteLine("Check variables " & varName1 & ", " & varName2 & ", " & varName3 & ", " & varName4 & " in command WRITE4VARS.")
            End If
        Catch
            Console.WriteLine("File " & sFilename & " generated an error in command WRITE4VARS.")
            Return 0
        End Try
    End Function
    Public Function WriteNVars(sFilename As String, N As Integer, varNames() As String) As Integer
        Try
            Dim i, jj As Integer
            Dim IdList(N) As Integer


            'Code to make sure that all variables exist and check whether the variables can be written out
            For i = 1 To N
                IdList(i) = FindVar(varNames(i + 2))  'Adjust index: i=1 corresponds to position 3 in varNames(#) (command at index 0)
                If IdList(i) = 0 Then
                    Console.WriteLine("One or more variables do not exist in the command WRITENVARS.")
                    Return 0
                End If
            Next i

            'Lastly, check that all variables have the same number of elements (arrSize)
            For i = 1 To N - 1
                ' Comparing each neighbouring pair is enough, since equal neighbours make all N
                ' sizes equal.
                If arrCollect(IdList(i)).arrSize <> arrCollect(IdList(i + 1)).arrSize Then
                    Console.WriteLine("The variables do not have the same number of elements in the command WRITENVARS.")
                    Return 0
                End If
            Next i

            Dim sw As New StreamWriter(sFilename)
            For i = 0 To arrCollect(IdList(1)).arrSize
                ' Each row writes the first N - 1 values, each followed by ", ", and then the last
                ' value with a line end, so N = 3 gives "a, b, c". With N = 1 only the last value
                ' is written.
                For jj = 1 To N - 1
                    sw.Write("{0}, ", arrCollect(IdList(jj)).Recall(i))

                Next jj
                sw.WriteLine("{0}", arrCollect(IdList(N)).Recall(i))
            Next i
            sw.Close()
            Return arrCollect(IdList(1)).arrSize + 1
        Catch
            ' N below 1 also ends here, since IdList(1) does not exist, so the result is 0.
            sErrMessage = "Error in WRITENVARS command"
            Return 0
        End Try


    End Function
    '---------------------------------------------Var2Array & Vice Versa follow ----------------------------------------


    Public Sub Var2Array(varName As String, FirstInVar As Integer, LastInVar As Integer, ByRef anArray() As Double)
        Dim i, j As Integer
        ' N counts positions First to Last inclusive, and ReDim anArray(N - 1) makes N elements.
        ' First 2 and Last 5 give anArray(0 To 3).
        Dim N As Integer = LastInVar - FirstInVar + 1
        ReDim anArray(N - 1)
        j = 0
        For i = FirstInVar To LastInVar
            ' Each element goes through Recall by name, so a missing array fills anArray with
            ' zeros. When LastInVar is FirstInVar - 1, N is 0 and anArray becomes empty.
            anArray(j) = Recall(varName, i)
            j += 1
        Next i
    End Sub
    '--------------------------------------------------------- Sort, Search Section -----------------------------------------
    Public Function SortAscending(sVarName As String) As Boolean
        ' True only means the array was found; the sort itself is done by the array.
        Dim idx As Integer = FindVar(sVarName)
        If idx > 0 Then
            arrCollect(idx).SortAscending()
            Return True
        Else
            Return False
        End If
    End Function
    Public Function SortDescending(sVarName As String) As Boolean
        Dim idx As Integer = FindVar(sVarName)
        If idx > 0 Then
            arrCollect(idx).SortDescending()
            Return True
        Else
            Return False
        End If
    End Function
    Public Function Search(sVarname As String, FindX As Double, Optional ByVal First As Integer = 0, Optional ByVal Tolerance As Double = 0, Optional ByVal SearchMode As Integer = 0) As Integer
        Dim idx As Integer = FindVar(sVarname)
        If idx > 0 Then
            Return arrCollect(idx).Search(FindX, First, Tolerance, SearchMode)
        Else
            ' -2 marks a missing array; every other result comes unchanged from the array's
            ' Search. The search functions below use the same -2 code.
            Return -2
        End If
    End Function
    Public Function MiddleFirstSearch(sVarname As String, FindX As Double, Optional ByVal Tolerance As Double = 0, Optional ByVal SearchMode As Integer = 0) As Integer
        Dim idx As Integer = FindVar(sVarname)
        If idx > 0 Then
            Return arrCollect(idx).MiddleFirstSearch(FindX, Tolerance, SearchMode)
        Else
            Return -2
        End If
    End Function
    Public Function CircularSearch(sVarname As String, FindX As Double, Optional ByVal First As Integer = 0, Optional ByVal Tolerance As Double = 0, Optional ByVal SearchMode As Integer = 0) As Integer
        Dim idx As Integer = FindVar(sVarname)
        If idx > 0 Then
            Return arrCollect(idx).CircularSearch(FindX, First, Tolerance, SearchMode)
        Else
            Return -2
        End If
    End Function
    Public Function HeuristicSearch(sVarname As String, ByRef NewPosition As Integer, FindX As Double, Optional ByVal Shift As Integer = 1, Optional ByVal First As Integer = 0, Optional ByVal Tolerance As Double = 0) As Integer
        Dim idx As Integer = FindVar(sVarname)
        If idx > 0 Then
            ' The array's HeuristicSearch takes FindX before NewPosition, the reverse of this
            ' method's parameter order.
            Return arrCollect(idx).HeuristicSearch(FindX, NewPosition, Shift, First, Tolerance)
        Else
            Return -2
        End If
    End Function
    Public Function BinarySearch(sVarname As String, FindX As Double, Tolerance As Double, ByRef CountAbove As Integer, ByRef CountBelow As Integer) As Integer
        Dim idx As Integer = FindVar(sVarname)
        If idx > 0 Then
            ' CountAbove and CountBelow are passed straight through and stay unchanged here when
            ' the array is missing.
            Return arrCollect(idx).BinarySearch(FindX, Tolerance, CountAbove, CountBelow)
        Else
            Return -2
        End If
    End Function
End Class
