''' <summary>
''' Separate chaining over buckets 1 to 128. Bucket b holds its entries in columns 1 to
''' ColCountArr(b) of NameMat and IndexMat, and row 0 and column 0 are unused. Find returns 0 for a
''' miss, so 0 must not be stored as an index.
''' </summary>
Public Class CHashTable
    Const MAX_TABLE As Integer = 128
    ''' <summary>
    ''' One column count is shared by all buckets, so a single long chain widens every row.
    ''' </summary>
    Dim MaxCols As Integer = 0
    Dim ColCountArr(MAX_TABLE) As Integer
    Dim NameMat(MAX_TABLE, 1) As String
    Dim IndexMat(MAX_TABLE, 1) As Integer

    '--------------------------------------------------------------------------

    Private Sub GetMaxColsCount()
        Dim i As Integer
        MaxCols = 0
        For i = 1 To MAX_TABLE
            If MaxCols < ColCountArr(i) Then MaxCols = ColCountArr(i)
        Next i
    End Sub
    Private Function CalcHashVal(sName As String) As Integer
        Dim i, L As Integer
        Dim Val As Long = 0
        Dim Order As Long = 1
        sName = sName.ToUpper
        L = sName.Length
        ' Each character code minus 47 is weighted by a power of 2 counted from the right. "AB"
        ' gives 18*2 + 19 = 55, which lands in bucket 1 + 55 Mod 128 = 56. The sum and the weight
        ' are kept Mod 128 as they go, so a long name cannot overflow.
        For i = L - 1 To 0 Step -1
            Val = (Val + (Asc(sName(i)) - 47) * Order) Mod MAX_TABLE
            Order = (Order * 2) Mod MAX_TABLE
        Next
        ' Characters coded below 47 add negative terms, so MAX_TABLE is added to bring Val into
        ' 0 to 127 and the bucket into 1 to 128.
        Return 1 + (Val + MAX_TABLE) Mod MAX_TABLE
    End Function
    Public Sub Insert(sName As String, nIndex As Integer)
        Dim HashIndex As Integer
        Dim nn As Integer
        ' An existing name keeps its old index, so Delete must come first to change it.
        If FindEx(sName, HashIndex) < 1 Then      'Do not insert duplicates
            ColCountArr(HashIndex) += 1
            nn = ColCountArr(HashIndex)
            If nn > MaxCols Then            'Table too small, need to enlarge it on the heap!
                MaxCols = nn
                ' ReDim Preserve can change only the last dimension, which is why chains run along
                ' the columns.
                ReDim Preserve NameMat(MAX_TABLE, MaxCols)
                ReDim Preserve IndexMat(MAX_TABLE, MaxCols)
            End If
            NameMat(HashIndex, nn) = sName.ToUpper
            IndexMat(HashIndex, nn) = nIndex
        End If
    End Sub
    Public Function Find(sName As String) As Integer
        Dim i As Integer
        Dim nn As Integer
        sName = sName.ToUpper
        nn = CalcHashVal(sName)
        If ColCountArr(nn) > 0 Then
            For i = 1 To ColCountArr(nn)
                If sName = NameMat(nn, i) Then Return IndexMat(nn, i)
            Next i
        End If

        Return 0

    End Function
    Public Function FindEx(sName As String, ByRef HashIndex As Integer) As Integer
        Dim i As Integer
        sName = sName.ToUpper
        HashIndex = CalcHashVal(sName)
        If ColCountArr(HashIndex) > 0 Then
            For i = 1 To ColCountArr(HashIndex)
                If sName = NameMat(HashIndex, i) Then Return IndexMat(HashIndex, i)
            Next i
        End If
        Return 0
    End Function

    Public Sub Delete(sName As String)
        Dim i, j, nn As Integer
        sName = sName.ToUpper
        nn = CalcHashVal(sName)
        If ColCountArr(nn) > 0 Then
            For i = 1 To ColCountArr(nn)
                If sName = NameMat(nn, i) Then
                    If i < ColCountArr(nn) Then
                        For j = i To ColCountArr(nn) - 1        'Move following items back by 1
                            IndexMat(nn, j) = IndexMat(nn, j + 1)
                            NameMat(nn, j) = NameMat(nn, j + 1)
                        Next
                    End If
                    ColCountArr(nn) -= 1
                End If
            Next
        End If
    End Sub

End Class
