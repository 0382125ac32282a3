Imports System.Web
Imports BOSG
Imports BOSG.mdef
Imports BOSL.localsetting

Public Module Funcs
    ''' <summary>
    ''' Upper column index of SetProcess's temporary segment table. At most 5001 segments can come
    ''' out of SetDiff, or be copied from the raw in rows, before they are sorted and merged.
    ''' </summary>
    Const cc_outSet = 5000
    Const cc_nhapmuaSet = 2000
    Const cc_xuatbanSet = 50000
    Const cc_matSet = 5000
    Const cc_huySet = 5000
    ''' <summary>
    ''' Upper column index shared by all of SetDiff's working arrays: the merged diff list, the
    ''' merged in list and both mark arrays. The in list grows as split remainders are appended
    ''' behind the merged segments. The merged in segments plus every remainder created must
    ''' therefore fit in 30001 slots.
    ''' </summary>
    Const cc_diffSet = 30000

    Const ch_outSet = 2000
    Const ch_nhapmuaSet = 1000
    Const ch_xuatbanSet = 15000
    Const ch_matSet = 1000
    Const ch_huySet = 5000
    Const ch_diffSet = 15000
    ''' <summary>
    ''' Reads a request value by name through ReqPagestr. Callers compare the result with "" to
    ''' decide whether an optional filter applies, or with "1" for the balance layout switch.
    ''' </summary>
    Private Function frmitem(ByRef item As String) As String
        frmitem = ReqPagestr(item)
    End Function

    ''' <summary>
    ''' Turns a comma-separated code list into a list of quoted SQL literals for an In clause. Each
    ''' item is trimmed, its single quotes are doubled, and it is wrapped in quotes. Example: " A1,
    ''' 'B''2' " becomes 'A1','B''2'.
    ''' </summary>
    Private Function SQLCodeList(ByVal codes As String) As String
        Dim parts As String() = Split(codes, ",")
        Dim k As Integer
        For k = 0 To UBound(parts)
            Dim c As String = Trim(parts(k))
            ' An item that is already wrapped in quotes is unwrapped first and its doubled quotes
            ' collapsed. The re-quoting on the next line then doubles them only once.
            If c.Length >= 2 AndAlso c.StartsWith("'") AndAlso c.EndsWith("'") Then c = c.Substring(1, c.Length - 2).Replace("''", "'")
            parts(k) = "'" & Replace(c, "'", "''") & "'"
        Next
        Return Join(parts, ",")
    End Function

    ''' <summary>
    ''' Renders three right-aligned cells: start, end and the inclusive count num2 - num1 + 1. It
    ''' adds that count into datasums(12), so every rendered gap feeds column 12's subtotal.
    ''' Example: 21..29 prints 9 and adds 9.
    ''' </summary>
    Private Function Inv_NXT_Remaining_render(ByRef num1 As Long, ByRef num2 As Long, ByRef datasums() As Double) As String
        datasums(12) += (num2 - num1 + 1)
        Inv_NXT_Remaining_render = "<td align=right>" & num1 & "<td align=right>" & num2 & "<td align=right>" & (num2 - num1 + 1)
    End Function
    ''' <summary>
    ''' Fills the [=TON1]..[=TONi1] placeholders left by the i1 rows of one key with the numbers not
    ''' covered by those rows. Column 3..4 of the key's first row is the full range, and column 7..8
    ''' of each row a covered sub-range. Gaps come before the first sub-range, between neighbours
    ''' and after the last. Example: range 1..100 with sub-ranges 10..20 and 30..40 (i1 = 2) gives
    ''' 1..9, 21..29 and 41..100.
    ''' </summary>
    Private Sub Inv_NXT_Remaining_Calc(ByRef RS As DBReaderBase, ByRef i1 As Integer, ByRef irow As System.Text.StringBuilder, ByRef datasums() As Double)
        Dim ru As Integer
        ' The key's rows sit just behind the reader's current row. rowPointer - i1 is the first of
        ' them and rowPointer - 1 the last, so the caller must already have moved past the whole
        ' key, with i1 equal to its row count.
        Dim rpos As Integer = RS.rowPointer - i1
        Dim select_ As Integer
        ' When column 7 of the first row holds no value, the whole range from column 3 to column 4
        ' is one block in [=TON1]. The remaining placeholders are then blanked at labelsum.
        If IsDBNull(RS.rsValue(rpos, 7)) Then
            irow.Replace("[=TON1]", Inv_NXT_Remaining_render(CInt(RS.rsValue(rpos, 3)), CInt(RS.rsValue(rpos, 4)), datasums))
            GoTo labelsum
        End If
        ' ru counts the gaps found so far and picks the next placeholder number.
        ru = 0 ' flag determine further ton
        rpos = RS.rowPointer - i1
        ' Gap before the first sub-range. In the example, 1 < 10 puts 1..9 into [=TON1].
        If CInt(RS.rsValue(rpos, 3)) < CInt(RS.rsValue(rpos, 7)) Then
            ru += 1
            irow.Replace("[=TON" & ru & "]", Inv_NXT_Remaining_render(CInt(RS.rsValue(rpos, 3)), CInt(RS.rsValue(rpos, 7)) - 1, datasums))
        End If
        ' Gaps between consecutive rows. One row ends at column 8 and the next starts at column 7,
        ' and a gap exists only when they are not adjacent. This relies on the rows being ordered
        ' by column 7 without overlap. In the example, 20 and 30 give 21..29 in [=TON2].
        For select_ = 1 To i1 - 1
            rpos = RS.rowPointer - (i1 - select_ + 1)
            If CInt(RS.rsValue(rpos, 8)) + 1 < CInt(RS.rsValue(rpos + 1, 7)) Then
                ru += 1
                ' There are only i1 placeholders. Each gap beyond them is appended as its own row,
                ' whose eleven leading empty cells put the three gap cells under the same columns
                ' as the placeholders.
                If ru <= i1 Then
                    irow.Replace("[=TON" & ru & "]", Inv_NXT_Remaining_render(CInt(RS.rsValue(rpos, 8)) + 1, CInt(RS.rsValue(rpos + 1, 7)) - 1, datasums))
                Else
                    irow.Insert(irow.Length, "<tr><td><td><td><td><td><td><td><td><td><td><td>" & Inv_NXT_Remaining_render(CInt(RS.rsValue(rpos, 8)) + 1, CInt(RS.rsValue(rpos + 1, 7)) - 1, datasums))
                End If
            End If
        Next
        ' Gap after the last sub-range, up to the range end in column 4 of the first row. In the
        ' example this is 41..100 (60 numbers), the third gap with only two placeholders, so it
        ' becomes an appended row. Column 12's total gains 9 + 9 + 60 = 78.
        rpos = RS.rowPointer - 1
        If CInt(RS.rsValue(rpos, 8)) < CInt(RS.rsValue(RS.rowPointer - i1, 4)) Then
            ru += 1
            If ru <= i1 Then
                irow.Replace("[=TON" & ru & "]", Inv_NXT_Remaining_render(CInt(RS.rsValue(rpos, 8)) + 1, CInt(RS.rsValue(RS.rowPointer - i1, 4)), datasums))
            Else
                irow.Insert(irow.Length, "<tr><td><td><td><td><td><td><td><td><td><td><td>" & Inv_NXT_Remaining_render(CInt(RS.rsValue(rpos, 8)) + 1, CInt(RS.rsValue(RS.rowPointer - i1, 4)), datasums))
            End If
        End If
' Any placeholder no gap used gets three empty cells so its row keeps its width. Placeholders
' already replaced are no longer found.
labelsum:
        For select_ = 1 To i1
            irow.Replace("[=TON" & select_ & "]", "<td><td><td>")
        Next
    End Sub

    ''' <summary>
    ''' Merges a segment list sorted by start into as few segments as possible. Each column holds
    ''' start (row 0), end (row 1) and a tag (row 2). A run merges when each segment starts one past
    ''' the previous end and carries the same tag. Both counts are last indexes, so -1 in gives -1
    ''' out. Example: (1,5,7),(6,9,7),(10,12,8) becomes (1,9,7),(10,12,8) with xb1Cnt = 1.
    ''' </summary>
    Private Sub SENumShrink(ByRef xbSet(,) As Integer, ByRef xbCnt As Integer, ByRef xb1Set(,) As Integer, ByRef xb1Cnt As Integer)
        Dim i As Integer
        ' shrinking collapse
        i = 0
        xb1Cnt = 0
        Do While i <= xbCnt
            xb1Set(0, xb1Cnt) = xbSet(0, i)
            xb1Set(2, xb1Cnt) = xbSet(2, i)
            ' Extends the current run while the next segment continues it. Only neighbours are
            ' compared, so mergeable segments that are not adjacent in the input stay apart. The
            ' end stored below is the run's last end.
            Do While i < xbCnt
                If xbSet(1, i) = xbSet(0, i + 1) - 1 AndAlso xbSet(2, i) = xbSet(2, i + 1) Then
                    i += 1
                Else
                    Exit Do
                End If
            Loop
            xb1Set(1, xb1Cnt) = xbSet(1, i)
            xb1Cnt += 1
            i += 1
        Loop
        ' The loop leaves a count; turning it back into a last index matches the input convention.
        xb1Cnt -= 1
    End Sub

    ''' <summary>
    ''' Same merge as SENumShrink, but it reads an Object array such as the field-by-record array
    ''' returned by ADODB's GetRows. Row 0 is the first selected field, row 1 the second and row 2
    ''' the third. The values are compared through late binding and stored as Integers.
    ''' </summary>
    Private Sub SENumShrink3(ByRef xbSet(,) As Object, ByRef xbCnt As Integer, ByRef xb1Set(,) As Integer, ByRef xb1Cnt As Integer)
        Dim i As Integer
        ' shrinking collapse
        i = 0
        xb1Cnt = 0
        Do While i <= xbCnt
            xb1Set(0, xb1Cnt) = xbSet(0, i)
            xb1Set(2, xb1Cnt) = xbSet(2, i)
            Do While i < xbCnt
                If xbSet(1, i) = xbSet(0, i + 1) - 1 AndAlso xbSet(2, i) = xbSet(2, i + 1) Then
                    i += 1
                Else
                    Exit Do
                End If
            Loop
            xb1Set(1, xb1Cnt) = xbSet(1, i)
            xb1Cnt += 1
            i += 1
        Loop
        xb1Cnt -= 1
    End Sub

    ''' <summary>
    ''' Subtracts diff segments from in segments. Both lists are merged first. Each diff that lies
    ''' wholly inside one in segment with the same tag then removes that part, leaving up to two
    ''' remainders. Diffs that fit no in segment go to ErrSet from index 1, with ErrCnt as their
    ''' number. outSet gets the in segments never split, from index 0, with outCnt as last index.
    ''' Example: in (1,100,5) minus diff (20,29,5) gives (1,19,5) and (30,100,5), outCnt = 1.
    ''' </summary>
    Private Sub SetDiff(ByRef inSet0(,) As Object, ByRef diffSet0(,) As Object, ByRef outSet(,) As Integer, ByRef outCnt As Integer, ByRef ErrSet(,) As Integer, ByRef ErrCnt As Integer)
        Dim diffCnt As Integer
        Dim diffSet(3, cc_diffSet) As Integer

        If diffCnt > cc_diffSet Then
            Throw New Exception("diffSet: " & diffCnt & ">max: " & cc_diffSet)
        End If
        ' Merging touching diffs first lets a diff range stored across several rows be matched as
        ' one piece. That merged piece must then lie wholly inside a single in segment.
        SENumShrink3(diffSet0, UBound(diffSet0, 2), diffSet, diffCnt)

        Dim fmark(cc_diffSet) As Boolean
        Dim dMark(cc_diffSet) As Boolean
        Dim tmpSet(3, cc_diffSet) As Integer
        Dim isMark As Boolean
        Dim inCnt As Integer
        Dim i1, i2 As Integer

        ' inCnt grows as remainders are appended after the merged in segments. Because Do While
        ' re-reads it on each pass, the remainders are scanned against the diffs not yet used.
        SENumShrink3(inSet0, UBound(inSet0, 2), tmpSet, inCnt)
        i1 = 0
        Do While i1 <= inCnt
            For i2 = 0 To diffCnt
                ' consider case of: enclose: diffset(,,) in inset(,,): outset and diffset(,,) both shrink. Add two more segments of inset(,,) to inset(,,)
                'or exact equal: outset and diffset both shrink to disappear
                ' or diffset(,,) enclose within inset(,,) segment, only create a new seg in inset(,,)
                If Not dMark(i2) AndAlso diffSet(0, i2) >= tmpSet(0, i1) AndAlso diffSet(1, i2) <= tmpSet(1, i1) AndAlso diffSet(2, i2) = tmpSet(2, i1) Then
                    ' dMark stops a diff from being applied twice. fmark drops this in segment
                    ' from the output, since whatever survives of it is re-added as remainders.
                    dMark(i2) = True
                    isMark = False
                    fmark(i1) = True
                    ' Left remainder, from the in start to just before the diff: 1..19 for in
                    ' 1..100 and diff 20..29.
                    If diffSet(0, i2) > tmpSet(0, i1) Then
                        inCnt += 1
                        tmpSet(0, inCnt) = tmpSet(0, i1)
                        tmpSet(1, inCnt) = diffSet(0, i2) - 1
                        tmpSet(2, inCnt) = tmpSet(2, i1)
                        isMark = True
                    End If
                    ' Right remainder, from just after the diff to the in end: 30..100 in the same
                    ' case. An exact match creates neither remainder, and the segment simply
                    ' disappears.
                    If diffSet(1, i2) < tmpSet(1, i1) Then
                        inCnt += 1
                        tmpSet(0, inCnt) = diffSet(1, i2) + 1
                        tmpSet(1, inCnt) = tmpSet(1, i1)
                        tmpSet(2, inCnt) = tmpSet(2, i1)
                        isMark = True
                    End If
                    ' Once a remainder exists this segment is done. Further diffs inside it are
                    ' found when the loop reaches the remainder itself.
                    If isMark Then Exit For
                End If
            Next
            i1 += 1
        Loop
        ' The count is raised before each store, so errors occupy indexes 1..ErrCnt, the layout
        ' SEErrRender reads.
        ErrCnt = 0
        For i2 = 0 To diffCnt
            If Not dMark(i2) Then
                ErrCnt += 1
                ErrSet(0, ErrCnt) = diffSet(0, i2)
                ErrSet(1, ErrCnt) = diffSet(1, i2)
                ErrSet(2, ErrCnt) = diffSet(2, i2)

            End If
        Next
        ' Surviving segments are copied in tmpSet order, which places remainders after untouched
        ' segments. SetProcess sorts them afterwards.
        outCnt = 0
        Try
            For i1 = 0 To inCnt
                If Not fmark(i1) Then
                    outSet(0, outCnt) = tmpSet(0, i1)
                    outSet(1, outCnt) = tmpSet(1, i1)
                    outSet(2, outCnt) = tmpSet(2, i1)
                    outCnt += 1
                End If
            Next
        Catch ex As Exception
            ' Writing past outSet's size is reported with the number of segments stored so far.
            Throw New Exception(outCnt & " outset outside the bounds")
        End Try
        ' Converts the count into a last index; no survivors gives -1.
        outCnt -= 1
    End Sub

    ''' <summary>
    ''' Builds the sorted, merged result segments for one pass. With no in rows (isIn False) the
    ''' result is empty (outCnt1 = -1) and ErrCnt is 0. With diff rows, SetDiff subtracts them;
    ''' otherwise the in rows are copied unchanged. Sorting is needed because SetDiff appends
    ''' remainders out of order. Example: in (1,10),(20,30) minus (5,6) yields (20,30),(1,4),(7,10),
    ''' which becomes (1,4),(7,10),(20,30).
    ''' </summary>
    Private Sub SetProcess(ByRef isIn As Boolean, ByRef isDiff As Boolean, ByRef inSet(,) As Object, ByRef diffSet(,) As Object, ByRef outSet1(,) As Integer, ByRef outCnt1 As Integer, ByRef ErrSet(,) As Integer, ByRef ErrCnt As Integer)
        Dim inCnt, i As Integer
        ErrCnt = 0
        If isIn Then
            Dim tmpSet(3, cc_outSet) As Integer

            If isDiff Then
                Call SetDiff(inSet, diffSet, tmpSet, inCnt, ErrSet, ErrCnt)
            Else
                ' The last record index from GetRows. At most cc_outSet + 1 rows fit in tmpSet.
                inCnt = UBound(inSet, 2)
                For i = 0 To inCnt
                    tmpSet(0, i) = inSet(0, i)
                    tmpSet(1, i) = inSet(1, i)
                    tmpSet(2, i) = inSet(2, i)
                Next
            End If
            bulbSort(tmpSet, inCnt)
            SENumShrink(tmpSet, inCnt, outSet1, outCnt1)
        Else
            outCnt1 = -1
        End If
    End Sub

    ''' <summary>
    ''' Selection sort of segments by start (row 0), ascending, over indexes 0 to max. Each pass
    ''' finds the smallest later start and swaps whole columns (start, end, tag). lowIdx moves only
    ''' on a strictly smaller start. A max of 0 or -1 does nothing.
    ''' </summary>
    Private Sub bulbSort(ByRef outSet(,) As Integer, ByRef max As Integer)
        Dim i, i2, Lowest, lowIdx As Integer
        For i = 0 To max - 1
            Lowest = outSet(0, i)
            lowIdx = -1

            For i2 = i + 1 To max
                If outSet(0, i2) < Lowest Then
                    Lowest = outSet(0, i2) : lowIdx = i2
                End If
            Next i2
            If lowIdx > -1 Then
                Dim t1 As Integer = outSet(0, i)
                Dim t2 As Integer = outSet(1, i)
                Dim t3 As Integer = outSet(2, i)
                outSet(0, i) = outSet(0, lowIdx)
                outSet(1, i) = outSet(1, lowIdx)
                outSet(2, i) = outSet(2, lowIdx)
                outSet(0, lowIdx) = t1
                outSet(1, lowIdx) = t2
                outSet(2, lowIdx) = t3
            End If

        Next i
    End Sub

    ''' <summary>
    ''' Opens the query through QryCheckRW and stores the first two fields of each record as start
    ''' and end, from index 0. outCnt ends as the last index, or -1 when there are no records. Row 2
    ''' is never written, so arrays filled only here keep tag 0, and SENumShrink merges their
    ''' entries on adjacency alone. RS1 is closed afterwards so the next call can reopen it.
    ''' </summary>
    Private Sub getSENums(ByRef RS1 As ADODB.Recordset, ByRef sql As String, ByRef outSet(,) As Integer, ByRef outCnt As Integer)
        RS1.Open(QryCheckRW(sql))
        outCnt = 0
        With RS1
            Do While Not .EOF
                outSet(0, outCnt) = .Fields(0).Value
                outSet(1, outCnt) = .Fields(1).Value
                outCnt += 1
                .MoveNext()
            Loop
            .Close()
        End With
        outCnt -= 1
    End Sub
    ''' <summary>
    ''' Expands each start/end record into every number of its inclusive range. Records (5,7) and
    ''' (10,10) give 5, 6, 7, 10 with outCnt = 3. The array must hold every expanded number, not
    ''' just one entry per record.
    ''' </summary>
    Private Sub getSENumSerialize(ByRef RS1 As ADODB.Recordset, ByRef sql As String, ByRef outSet() As Integer, ByRef outCnt As Integer)
        RS1.Open(QryCheckRW(sql))
        outCnt = 0
        With RS1
            Dim st, en, i As Integer

            Do While Not .EOF
                st = .Fields(0).Value
                en = .Fields(1).Value
                ' A record whose end is below its start adds nothing.
                For i = st To en
                    outSet(outCnt) = i
                    outCnt += 1
                Next
                .MoveNext()
            Loop
            .Close()
        End With
        outCnt -= 1
    End Sub
    ''' <summary>
    ''' Writes start, end and count cells for entry currIndex, or three empty cells once the list is
    ''' exhausted. This lets lists of different lengths sit side by side, row by row. Subtraction
    ''' binds tighter than &amp;, so the count cell is numeric: 21..29 prints 9.
    ''' </summary>
    Private Sub SENumRender(ByRef outBuff As System.Text.StringBuilder, ByRef outSet(,) As Integer, ByRef currIndex As Integer, ByRef outCnt As Integer)
        If currIndex <= outCnt Then
            outBuff.Append("<td align=right>" & outSet(0, currIndex) & "<td align=right>" & outSet(1, currIndex) & "<td align=right>" & outSet(1, currIndex) - outSet(0, currIndex) + 1)
        Else
            outBuff.Append("<td><td><td>")
        End If
    End Sub
    ''' <summary>
    ''' Same layout for Object arrays; each value passes through CLng before printing and counting.
    ''' </summary>
    Private Sub SENumRender(ByRef outBuff As System.Text.StringBuilder, ByRef outSet(,) As Object, ByRef currIndex As Integer, ByRef outCnt As Integer)
        If currIndex <= outCnt Then
            outBuff.Append("<td align=right>" & CLng(outSet(0, currIndex)) & "<td align=right>" & CLng(outSet(1, currIndex)) & "<td align=right>" & CLng(outSet(1, currIndex)) - CLng(outSet(0, currIndex)) + 1)
        Else
            outBuff.Append("<td><td><td>")
        End If
    End Sub

    ''' <summary>
    ''' One cell per entry for expanded single-number lists, or one empty cell past the end.
    ''' </summary>
    Private Sub SENumRender1(ByRef outBuff As System.Text.StringBuilder, ByRef outSet() As Integer, ByRef currIndex As Integer, ByRef outCnt As Integer)
        If currIndex <= outCnt Then
            outBuff.Append("<td align=right>" & outSet(currIndex))
        Else
            outBuff.Append("<td>")
        End If
    End Sub
    ''' <summary>
    ''' Writes nothing when every diff matched. Otherwise it writes a red heading row and one red
    ''' row per segment as start - end /tag, reading indexes 1..errCnt as SetDiff stores them. The
    ''' blank first cell plus colspan 24 spans the 25-cell grid of INV_NXT1 and INV_NXT3.
    ''' </summary>
    Private Sub SEErrRender(ByRef outBuff As System.Text.StringBuilder, ByRef errSet(,) As Integer, ByRef errCnt As Integer)
        Dim i As Integer
        If errCnt > 0 Then
            outBuff.Append("<tr><td><td colspan=24><font color='red'>" & "Các dãy số xuất sau không có vế nhập (đã ghép nối):" & "</font>")
            For i = 1 To errCnt
                outBuff.Append("<tr><td><td colspan=24><font color='red'>" & errSet(0, i) & " - " & errSet(1, i) & " /" & errSet(2, i) & "</font>")
            Next

            outBuff.Append("</font>")
        End If
    End Sub

    ''' <summary>
    ''' Appends report body rows to irow for the layout named by Selector, reading rows from RS. The
    ''' serial layouts also issue further queries through RS1. sumSpecs holds a format code per
    ''' column, and sumSpecs1/sumSpecs2 hold the parameters passed with that code. Value columns
    ''' start after SumLevel. An unknown Selector produces a single message row.
    ''' </summary>
    Public Sub RPTRenderer(ByRef Selector As String, ByRef RS As DBReaderBase, ByRef RS1 As ADODB.Recordset, ByRef SumLevel As Short, ByRef SumReq() As Integer, ByRef sumSpecs() As String, ByRef sumSpecs1() As String, ByRef sumSpecs2() As String, ByRef ValSums(,) As Double, ByRef irow As System.Text.StringBuilder, ByRef ColspanCnt As Integer, ByRef isExcel As Boolean)
        ' SUM() functions
        Dim sumCnt, i As Integer
        Dim rowclass As String
        Dim tmpStr As String = ""
        Dim tmpStr1 As String = ""
        Dim sumStr As String
        Dim datatypeColspan As Integer
        Dim sumlvTarget As Integer
        ' Per-column accumulators with slots 0 to 30: sumVal holds running sums and tSumVal
        ' carries totals across groups. Column indexes used with them must stay within that range.
        Dim sumVal() As Double = New Double(30) {}
        Dim tSumVal(30) As Double
        Dim mDate, detDate As Long
        Dim runner As Double
        Dim stt As Int32
        Select Case Selector
            Case "GL1"
                Dim drsum2, crsum2 As Double
                Dim drsum3, crsum3 As Double
                Dim sumlv1 As Short
                sumlv1 = 0
                ' The decimal level for Dr, Cr and balance figures comes from the sumSpecs1 entry
                ' just past the last column when it is numeric; otherwise it is 0.
                If IsNumeric(iifarr(sumSpecs1, RS.colCount + 1)) Then sumlv1 = sumSpecs1(RS.colCount + 1)
                datatypeColspan = ColspanCnt

                ' Columns marked "-" get no cell in detail rows, so the label cell of subtotal
                ' rows spans that many fewer columns.
                For i = 0 To ColspanCnt - 1
                    If sumSpecs(i) = "-" Then datatypeColspan -= 1
                Next
                stt = -1
                ' The first row is the opening line. It seeds the running balance with its Dr -
                ' Cr, sets mDate to its raw D and adds its NS columns. It is not printed as a
                ' detail and not counted in the Dr/Cr totals.
                If Not RS.EOF Then
                    stt += 1
                    runner = CDbl(RS.rsValue("Dr")) - CDbl(RS.rsValue("Cr"))
                    mDate = RS.rsValue("D")
                    For i = SumLevel + 1 To RS.colCount
                        Select Case sumSpecs(i)
                            Case "NS" : sumVal(i) += CDblNull(RS.rsValue(i))
                        End Select
                    Next
                    RS.MoveNext()
                End If
                'end header
                'begin details
                Do While Not RS.EOF
                    stt += 1
                    detDate = RS.rsValue("D")
                    ' Details are grouped by day. D - D Mod 86400 truncates D to a multiple of
                    ' 24*3600, so 90000 becomes 86400. A different day closes the previous group.
                    ' mDate from the opening row is not truncated, so the first detail opens a
                    ' break unless the opening D already equals that day.
                    If mDate <> detDate - (detDate Mod (24 * 3600)) Then
                        'date time break ******************************
                        If mDate > 0 Then
                            ' Subtotal row for the finished group, labelled with the opening text
                            ' when mDate is 1 and with the date otherwise. For the opening group
                            ' drsum3 and crsum3 are still 0, so it shows zero Dr/Cr and the
                            ' opening balance. Afterwards the day sums are reset.
                            irow.Append("<tr class='trsum1'><td><td colspan=" & datatypeColspan & ">" & IIf(mDate = 1, "Số dư đầu", DateStrVN(mDate)))

                            irow.Append("<td align=right>" & FMF(drsum3, sumlv1, 1) & "<td align=right>" & FMF(crsum3, sumlv1, 1))
                            drsum3 = 0.0 : crsum3 = 0.0
                            ' With runner1 = "1" the balance is one signed cell. Otherwise a
                            ' positive balance goes in the first of two cells and a negative one,
                            ' as its magnitude, in the second: -250 prints an empty cell then 250.
                            If frmitem("runner1") = "1" Then
                                irow.Append("<td align=right>" & FMN(runner, sumlv1))
                            Else
                                If runner >= 0 Then
                                    irow.Append("<td align=right>" & FMN(runner, sumlv1) & "<td>")
                                Else
                                    irow.Append("<td><td align=right>" & FMN(-runner, sumlv1))
                                End If
                            End If
                        End If

                        ' The break row's value columns show the NS sums accumulated so far; these
                        ' are not reset per day.
                        For i = SumLevel + 1 To RS.colCount
                            Select Case sumSpecs(i)
                                Case "NS" : irow.Append("<td align=right>" & FMNullF(sumVal(i), sumSpecs1(i), sumSpecs2(i)))
                                Case Else : irow.Append("<td>")
                            End Select
                        Next
                        'detline ******************************
                        mDate = detDate - (detDate Mod (24 * 3600))
                    End If

                    ' drsum2/crsum2 are report totals over details only and drsum3/crsum3 the
                    ' current day's. runner is the balance after this row, including the opening.
                    drsum2 += CDbl(RS.rsValue("Dr"))
                    crsum2 += CDbl(RS.rsValue("Cr"))
                    drsum3 += CDbl(RS.rsValue("Dr"))
                    crsum3 += CDbl(RS.rsValue("Cr"))
                    runner += CDbl(RS.rsValue("Dr")) - CDbl(RS.rsValue("Cr"))
                    ' ending of checking summation for all columns

                    rowclass = If(stt Mod 2 = 0, "", " class='basetabol'")
                    ' stt numbers details from 1, since the opening row took 0. Odd numbers get
                    ' the basetabol class.
                    irow.Append("<tr" & rowclass & "><td>" & stt)
                    'common header
                    For i = 0 To ColspanCnt - 1
                        ' Leading columns are formatted by code: date, short date, time, date-time
                        ' and short date-time each use their formatter, and "-" adds no cell. HREF
                        ' links to the function named in sumSpecs1 with this column's value and
                        ' shows the column whose index is in sumSpecs2; Excel output gets plain
                        ' text.
                        Select Case sumSpecs(i)
                            Case "D" : irow.Append("<td>" & DateStrVN(RS.rsValue(i)))
                            Case "DS" : irow.Append("<td>" & DateShortVN(RS.rsValue(i)))
                            Case "T" : irow.Append("<td>" & TimeStr(RS.rsValue(i)))
                            Case "O" : irow.Append("<td>" & DateTimeStrVN(RS.rsValue(i)))
                            Case "OS" : irow.Append("<td>" & DateTimeShortVN(RS.rsValue(i)))
                            Case "-" ' filler
                            Case "HREF"
                                If Not isExcel Then
                                    irow.Append("<td><a href=" & """" & sumSpecs1(i) & "" & "('" & RS.rsValue(i) & "');" & """" & ">" & RS.rsValue(CInt(sumSpecs2(i))) & "</a>")
                                Else
                                    irow.Append("<td>" & RS.rsValue(CInt(sumSpecs2(i))))
                                End If
                            Case Else
                                irow.Append("<td>" & RS.rsValue(i))
                        End Select
                    Next
                    ' The row's Dr and Cr, then two empty balance cells, since details do not show
                    ' the running balance.
                    irow.Append("<td align=right>" & FMF(RS.rsValue("Dr"), sumlv1, 1) & "<td align=right>" & FMF(RS.rsValue("Cr"), sumlv1, 1) & "<td><td>")
                    For i = SumLevel + 1 To RS.colCount
                        Select Case sumSpecs(i)
                            Case "N" : irow.Append("<td align=right>" & FMNullF(RS.rsValue(i), sumSpecs1(i), sumSpecs2(i)))
                            Case "NS" : irow.Append("<td align=right>" & FMNullF(RS.rsValue(i), sumSpecs1(i), sumSpecs2(i))) : sumVal(i) += CDblNull(RS.rsValue(i))
                            Case "I", "IS" : irow.Append("<td align=right>" & FMNull(RS.rsValue(i), 0))
                            Case Else
                                irow.Append("<td>" & RS.rsValue(i))
                        End Select
                    Next
                    'ending of putting detail columns under header
                    If stt >= 20000 Then
                        ' After 20000 details the listing stops with a warning, and the closing
                        ' rows cover only the rows read.
                        irow.Append("<tr><td colspan=9><font color='red'>" & "List too long ..." & "</font></td></tr>")
                        Exit Do
                    End If
                    RS.MoveNext()
                Loop
                'groupping
                ' final result
                If mDate > 0 Then
                    ' Closes the last day group as a break would, then prints the final balance.
                    irow.Append("<tr style='font-weight:bold'><td><td colspan=" & datatypeColspan & ">" & DateStrVN(mDate))
                    irow.Append("<td align=right>" & FMF(drsum3, sumlv1, 1) & "<td align=right>" & FMF(crsum3, sumlv1, 1))
                End If
                If frmitem("runner1") = "1" Then
                    irow.Append("<td align=right>" & FMN(runner, sumlv1))
                Else
                    If runner >= 0 Then
                        irow.Append("<td align=right>" & FMN(runner, sumlv1) & "<td>")
                    Else
                        irow.Append("<td><td align=right>" & FMN(-runner, sumlv1))
                    End If
                End If
                For i = SumLevel + 1 To RS.colCount
                    irow.Append("<td>")
                Next
                ' Grand total row: Dr and Cr over all details, two empty balance cells, then the
                ' NS column sums.
                irow.Append("<tr style='font-weight:bold'><td><td colspan=" & datatypeColspan & " align=center>" & "TỔNG CỘNG<td align=right>" & FMF(drsum2, sumlv1, 1) & "<td align=right>" & FMF(crsum2, sumlv1, 1))
                irow.Append("<td><td>")
                For i = SumLevel + 1 To RS.colCount
                    If sumSpecs(i) = "NS" Then irow.Append("<td align=right>" & FMN(sumVal(i), 1)) Else irow.Append("<td>")
                Next
            ' One line per row with opening, period Dr, period Cr and closing figures, each split
            ' into two cells by sign, followed by a total line.
            Case "GL3"
                stt = 0
                While Not RS.EOF
                    stt += 1
                    rowclass = If(stt Mod 2 = 0, " class='basetabol'", "")
                    ' The first row's opening comes from DK. Each later row opens at the running
                    ' figure sumVal(0) before this row's CK is added. With CK values 100 then 40,
                    ' the second row opens at 100 and closes at 140.
                    If stt = 1 Then tSumVal(0) = CDblNull(RS.rsValue("DK")) Else tSumVal(0) = sumVal(0)
                    tSumVal(3) = CDblNull(RS.rsValue("pDr"))
                    tSumVal(4) = CDblNull(RS.rsValue("pCr"))
                    sumVal(0) += CDblNull(RS.rsValue("CK"))
                    sumVal(3) += tSumVal(3)
                    sumVal(4) += tSumVal(4)
                    ' The label falls back to "[N/A] - " plus column 0 when C is null. The link
                    ' still passes C to thisnav.
                    If IsDBNull(RS.rsValue("C")) Then
                        tmpStr = "[N/A] - " & RS.rsValue(0)
                    Else
                        tmpStr = RS.rsValue("C")
                    End If
                    irow.Append("<tr" & rowclass & "><td>" & stt)

                    If isExcel Then
                        irow.Append("<td>" & tmpStr)
                    Else
                        irow.Append("<td><a href=" & """javascript:thisnav('" & RS.rsValue("C") & "');" & """" & ">" & tmpStr & "</a>")
                    End If
                    ' A negative opening prints as its magnitude in the first cell and any other
                    ' value in the second: -500 shows 500 first.
                    If tSumVal(0) < 0 Then
                        irow.Append("<td align=right>" & FMN(-tSumVal(0), 0) & "<td>")
                    Else
                        irow.Append("<td><td align=right>" & FMF(tSumVal(0), 0, 1))
                    End If
                    irow.Append("<td align=right>" & FMF(tSumVal(3), 0, 1) & "<td align=right>" & FMF(tSumVal(4), 0, 1))
                    If sumVal(0) < 0 Then
                        irow.Append("<td align=right>" & FMN(-sumVal(0), 0) & "<td>")
                    Else
                        irow.Append("<td><td align=right>" & FMF(sumVal(0), 0, 1))
                    End If

                    ' Same 20000-row cap as GL1.
                    If stt >= 20000 Then
                        irow.Append("<tr><td colspan=9><font color='red'>" & "List too long ..." & "</font></td></tr>")

                        Exit While
                    End If
                    RS.MoveNext()
                End While
                ' Total line: summed period Dr and Cr, plus the final running figure split by
                ' sign.
                irow.Append("<tr style='font-weight:bold'><td colspan=4 align=right>" & "TỔNG CỘNG")
                irow.Append("<td align=right>" & FMF(sumVal(3), 0, 1) & "<td align=right>" & FMF(sumVal(4), 0, 1))
                If sumVal(0) < 0 Then
                    irow.Append("<td align=right>" & FMN(-sumVal(0), 0) & "<td>")
                Else
                    irow.Append("<td><td align=right>" & FMN(sumVal(0), 0))
                End If

            ' Rows are grouped by column 0 and, within a group, keyed by column 1 plus column 3.
            ' Rows sharing a key print under one key line. Each row ends with a [=TONn]
            ' placeholder and each group header with [=SUMS1], both replaced once the key or group
            ' is complete. RS must be ordered so that equal groups and keys are consecutive.
            Case "INV_NXT"
                While Not RS.EOF

                    'total number at level 0
                    If SumLevel >= 0 Then
                        ' A change in column 0 starts a new group. tmpStr holds the current group
                        ' value and sumlvTarget numbers the groups from 1.
                        If tmpStr <> RS.rsValue(0) Then
                            sumlvTarget += 1
                            If tmpStr <> "" Then
                                ' Before the new header is written, the previous group's last key
                                ' gets its gap cells and the group's subtotal replaces the only
                                ' [=SUMS1] left. Replace changes every occurrence, so a new
                                ' header's placeholder must not exist yet or it would receive the
                                ' old group's sums.
                                Call Inv_NXT_Remaining_Calc(RS, sumCnt, irow, sumVal)
                                ' Clearing the key stops the key check below from running the gap
                                ' calculation a second time for the same key.
                                tmpStr1 = ""
                                sumCnt = 0
                                sumStr = ""
                                For i = 2 To 12
                                    If sumVal(i) <> 0 Then
                                        sumStr = sumStr & "<td align=right>" & FMF(sumVal(i), sumSpecs1(i), sumSpecs2(i))
                                        tSumVal(i) += sumVal(i) : sumVal(i) = 0
                                    Else
                                        sumStr &= "<td>"
                                    End If
                                Next
                                ' Columns 2 to 12 are summed into tSumVal for the grand total and
                                ' cleared for the next group; zero sums print as empty cells.
                                irow.Replace("[=SUMS1]", sumStr)
                            End If
                            irow.Append("<tr style='font-weight:bold'>" & "<td>" & sumlvTarget & "<td colspan=" & (ColspanCnt) & ">" & RS.rsValue(0) & "[=SUMS1]")
                            stt = 0
                            tmpStr = RS.rsValue(0)
                        End If
                    End If
                    ' A further row of the same key. Seven empty cells stand in for the number,
                    ' column 1, i5, column 2 and columns 3 to 5 shown on the key's first row.
                    If tmpStr1 = RS.rsValue(1) & "." & RS.rsValue(3) Then
                        irow.Append("<tr><td><td><td><td><td><td><td>")
                    Else
                        stt += 1
                        If tmpStr1 <> "" Then
                            ' A new key closes the previous one. Its placeholders, numbered from
                            ' 1, must be filled before this key appends placeholders that restart
                            ' at 1.
                            Call Inv_NXT_Remaining_Calc(RS, sumCnt, irow, sumVal)
                        End If
                        irow.Append("<tr><td>" & stt & "<td>" & RS.rsValue(1) & "<td>" & CInt(RS.rsValue("i5")) & "<td>" & RS.rsValue(2))
                        For i = 3 To 5
                            Select Case sumSpecs(i)
                                Case "I" : irow.Append("<td align=right>" & CIntF(RS.rsValue(i)))
                                Case "IS" : irow.Append("<td align=right>" & CIntF(RS.rsValue(i))) : sumVal(i) += CDblNull(RS.rsValue(i))
                                Case "N" : irow.Append("<td align=right>" & FMNull(RS.rsValue(i), 0))
                                Case "NS" : irow.Append("<td align=right>" & FMNull(RS.rsValue(i), 0)) : sumVal(i) += CDblNull(RS.rsValue(i))
                                Case Else : irow.Append("<td>" & RS.rsValue(i))
                            End Select
                        Next
                        ' sumCnt restarts here and counts this key's rows from 1.
                        ' Inv_NXT_Remaining_Calc uses that count to find the rows behind the
                        ' reader.
                        tmpStr1 = RS.rsValue(1) & "." & RS.rsValue(3)
                        sumCnt = 0
                    End If

                    ' Columns 6 onward are printed for every row of a key; IS and NS values are
                    ' summed into sumVal per row.
                    sumCnt += 1
                    For i = 6 To RS.colCount - 1
                        Select Case sumSpecs(i)
                            Case "I" : irow.Append("<td align=right>" & CIntF(RS.rsValue(i)))
                            Case "IS" : irow.Append("<td align=right>" & CIntF(RS.rsValue(i))) : sumVal(i) += CDblNull(RS.rsValue(i))
                            Case "N" : irow.Append("<td align=right>" & FMNull(RS.rsValue(i), 0))
                            Case "NS" : irow.Append("<td align=right>" & FMNull(RS.rsValue(i), 0)) : sumVal(i) += CDblNull(RS.rsValue(i))
                            Case Else : irow.Append("<td>" & RS.rsValue(i))
                        End Select
                    Next

                    ' Placeholder numbered by the row's position within its key.
                    irow.Append("[=TON" & sumCnt & "]")
                    RS.MoveNext()
                End While

                ' After the last row, the final key still needs its gaps and the final group its
                ' subtotal.
                If sumCnt > 0 Then
                    Call Inv_NXT_Remaining_Calc(RS, sumCnt, irow, sumVal)
                End If
                'rollup to the lowest inv id
                sumStr = ""
                For i = 2 To 12
                    If sumVal(i) <> 0 Then
                        sumStr = sumStr & "<td align=right>" & FMF(sumVal(i), sumSpecs1(i), sumSpecs2(i))
                        tSumVal(i) += sumVal(i)
                    Else
                        sumStr &= "<td>"
                    End If
                Next
                irow.Replace("[=SUMS1]", sumStr)
                ' Grand total of columns 2 to 12 over all groups, appended at the end of the
                ' buffer.
                sumStr = ""
                For i = 2 To 12
                    If tSumVal(i) <> 0 Then
                        sumStr = sumStr & "<td align=right>" & FMF(tSumVal(i), sumSpecs1(i), sumSpecs2(i))
                    Else
                        sumStr &= "<td>"
                    End If
                Next
                irow.Insert(irow.Length, "<tr style='font-weight:bold'>" & "<td><td colspan=" & ColspanCnt & " align=center>" & "TỔNG CỘNG" & sumStr)

            ' For each RS row, whose column 0 filters waterID, prints a summary line and then a
            ' grid of serial segments read from the year table. Two SetProcess passes run. The
            ' first covers D before FROMDATE and yields outSerialA. The second covers FROMDATE to
            ' TODATE, adds outSerialA back into its in rows, and yields outSerialNA. Unmatched
            ' diff segments print in red after each pass.
            Case "INV_NXT1"
                Dim getData1, getData2 As Boolean
                Dim tmpData1(,) As Object = Nothing
                Dim tmpData2(,) As Object = Nothing
                Dim outSerialA(,) As Integer = New Integer(3, 2000) {}
                Dim outSerialACnt As Integer
                Dim outSerialNA(,) As Integer = New Integer(3, 2000) {}
                Dim outSerialNACnt As Integer
                Dim total(12) As Double
                Dim errSets(,) As Integer = New Integer(3, 500) {}
                Dim errCnt As Integer
                Dim paramQueryEx As String = ""
                ' The year table name is "T" followed by the session's DBYEAR value.
                Dim tmpTableName As String = "T" & HttpContext.Current.Session("DBYEAR")
                Dim BoxA(,) As Integer = New Integer(2, 1000) {}
                Dim boxACnt As Integer
                Dim BoxNA(,) As Integer = New Integer(2, 1000) {}
                Dim boxNACnt As Integer
                Dim inSerialNA(,) As Integer = New Integer(2, 15000) {}
                Dim inSerialNACnt As Integer
                Dim hangtonOutSerialNA(,) As Integer = New Integer(2, 15000) {}
                Dim hangtonOutSerialNACnt As Integer
                Dim BoxNADS(,) As Integer = New Integer(2, 1000) {}
                Dim boxNADSCnt As Integer
                Dim serialA() As Integer = New Integer(1000) {}
                Dim serialACnt As Integer
                Dim serialNoDOA() As Integer = New Integer(5000) {}
                Dim serialNoDOACnt As Integer
                Dim hangtonOutSerialACnt As Integer
                Dim paramQuery3, paramQueryTmp As String
                Dim inputSNTmp, outputSNTmp As Long
                Dim invID As Integer

                inputSNTmp = DateTimeParse(getPageStr("FROMDATE"))
                outputSNTmp = DateTimeParse(getPageStr("TODATE"))

                ' Optional single EU code: the value GetSQLVal returns for its POS lookup
                ' restricts DstID in every query below.
                If frmitem("EU") <> "" Then
                    paramQueryEx = " And DstID=" & GetSQLVal(RS1, "Select I From POS Where C='" & Replace(ExtractCodePart(frmitem("EU")), "'", "''") & "'")
                End If
                Do While Not RS.EOF
                    invID += 1

                    irow.Append("<tr style='font-weight:bold'>" & "<td>" & invID & "<td>" & RS.rsValue(1) & "<td>" & RS.rsValue(2))
                    ' total has slots 0 to 12, so RS columns 3 to colCount must stay within index
                    ' 12.
                    For i = 3 To RS.colCount
                        total(i) += CDbl(RS.rsValue(i))
                    Next
                    ' After the three leading cells, colspans 3,3,3,1,3,1,1,3,1,3 add up to the 25
                    ' cells of each grid row below.
                    irow.Append("<td colspan=3 align=right>" & FMF(RS.rsValue(3), 0, 1) & "<td colspan=3 align=right>" & FMF(RS.rsValue(4), 0, 1) & "<td colspan=3 align=right>" & FMF(RS.rsValue(5), 0, 1) & "<td align=right>" & FMF(RS.rsValue(6), 0, 1) & "<td colspan=3 align=right>" & FMF(RS.rsValue(7), 0, 1) & "<td align=right>" & FMF(RS.rsValue(8), 0, 1) & "<td align=right>" & FMF(RS.rsValue(9), 0, 1) & "<td colspan=3 align=right>" & FMF(RS.rsValue(10), 0, 1) & "<td align=right>" & FMF(RS.rsValue(11), 0, 1) & "<td colspan=3 align=right>" & FMF(RS.rsValue(12), 0, 1))

                    For i = 1 To 2
                        ' group1: outset and diffset from spe 1 and 2
                        paramQuery3 = " And waterID=" & RS.rsValue(0) & paramQueryEx
                        paramQueryTmp = ""
                        If i = 1 Then
                            ' First pass: only rows dated before the period.
                            paramQuery3 = paramQuery3 & " And D<" & inputSNTmp
                        Else
                            ' Second pass: period rows, plus each segment left by the first pass
                            ' as a literal UNION row, so period diffs can consume carried-over
                            ' numbers. With outSerialACnt = -1 nothing is added.
                            paramQuery3 = paramQuery3 & " And D>=" & inputSNTmp & " And D<=" & outputSNTmp
                            For stt = 0 To outSerialACnt
                                paramQueryTmp = paramQueryTmp & " UNION Select " & outSerialA(0, stt) & "," & outSerialA(1, stt) & "," & outSerialA(2, stt) & " From MD.sysone"
                            Next
                        End If

                        ' Order By 1 returns segments sorted by start, which the neighbour-only
                        ' merge in SetDiff requires.
                        RS1.Open(QryCheckRW("Select i2,i3,i5 From " & tmpTableName & " Where (T='SE1' Or T='SE2' And E=10031 Or T='SE5')" & paramQuery3 & paramQueryTmp & " Order By 1"))
                        ' GetRows runs only when rows exist. The flag tells SetProcess whether the
                        ' array applies, since an empty result leaves the previous pass's array in
                        ' place.
                        If Not RS1.EOF Then getData1 = True : tmpData1 = RS1.GetRows Else getData1 = False
                        RS1.Close()
                        'diffset from beg
                        RS1.Open(QryCheckRW("Select i2,i3,i5 From " & tmpTableName & " Where (T='SE2'And E=1003 Or T='SE4' Or T='WS5' And i4<>11)" & paramQuery3 & " Order By 1"))
                        If Not RS1.EOF Then getData2 = True : tmpData2 = RS1.GetRows Else getData2 = False
                        RS1.Close()

                        If i = 1 Then
                            Call SetProcess(getData1, getData2, tmpData1, tmpData2, outSerialA, outSerialACnt, errSets, errCnt)
                            Call SEErrRender(irow, errSets, errCnt)
                        Else
                            Call SetProcess(getData1, getData2, tmpData1, tmpData2, outSerialNA, outSerialNACnt, errSets, errCnt)
                            Call SEErrRender(irow, errSets, errCnt)
                        End If

                    Next
                    ' Period-only lists for the grid: four segment lists and two lists of single
                    ' numbers.
                    paramQuery3 = " And waterID=" & RS.rsValue(0) & paramQueryEx & " And D>=" & inputSNTmp & " And D<=" & outputSNTmp
                    getSENums(RS1, "Select i2,i3 From " & tmpTableName & " Where (T='SE1')" & paramQuery3 & " Order By i2", BoxA, boxACnt)
                    getSENums(RS1, "Select i2,i3 From " & tmpTableName & " Where (T='SE2' And E=10031 Or T='SE5')" & paramQuery3 & " Order By i2", BoxNA, boxNACnt)
                    getSENums(RS1, "Select i2,i3 From " & tmpTableName & " Where (T='WS5' And i4=1)" & paramQuery3 & " Order By i2", inSerialNA, inSerialNACnt)
                    getSENums(RS1, "Select i2,i3 From " & tmpTableName & " Where (T='SE2' And E=1003 Or T='SE4')" & paramQuery3 & " Order By i2", BoxNADS, boxNADSCnt)
                    getSENumSerialize(RS1, "Select i2,i3 From " & tmpTableName & " Where (T='WS5' And i4 In (3,4))" & paramQuery3 & " Order By i2", serialA, serialACnt)
                    getSENumSerialize(RS1, "Select i2,i3 From " & tmpTableName & " Where (T='WS5' And i4 In (2,5,8))" & paramQuery3 & " Order By i2", serialNoDOA, serialNoDOACnt)
                    ' Only this list is merged. getSENums leaves its tag row at 0, so touching
                    ' segments merge.
                    Call SENumShrink(inSerialNA, inSerialNACnt, hangtonOutSerialNA, hangtonOutSerialNACnt)

                    ' The grid height is the largest last index among all displayed lists. Shorter
                    ' lists render blank cells, and when every list is empty no grid rows are
                    ' written.
                    hangtonOutSerialACnt = IIf(outSerialNACnt > outSerialACnt, outSerialNACnt, outSerialACnt)
                    If boxACnt > hangtonOutSerialACnt Then hangtonOutSerialACnt = boxACnt
                    If boxNACnt > hangtonOutSerialACnt Then hangtonOutSerialACnt = boxNACnt
                    If hangtonOutSerialNACnt > hangtonOutSerialACnt Then hangtonOutSerialACnt = hangtonOutSerialNACnt
                    If boxNADSCnt > hangtonOutSerialACnt Then hangtonOutSerialACnt = boxNADSCnt
                    If serialACnt > hangtonOutSerialACnt Then hangtonOutSerialACnt = serialACnt
                    If serialNoDOACnt > hangtonOutSerialACnt Then hangtonOutSerialACnt = serialNoDOACnt

                    ' Each grid row has three blank cells, then 3+3+3+1+3+1+1+3+1+3 cells from the
                    ' lists in fixed order, 25 cells in all.
                    For i = 0 To hangtonOutSerialACnt
                        irow.Append("<tr><td><td><td>")
                        SENumRender(irow, outSerialA, i, outSerialACnt)
                        SENumRender(irow, BoxA, i, boxACnt)
                        SENumRender(irow, BoxNA, i, boxNACnt)
                        irow.Append("<td>")
                        SENumRender(irow, hangtonOutSerialNA, i, hangtonOutSerialNACnt)
                        SENumRender1(irow, serialA, i, serialACnt)
                        SENumRender1(irow, serialNoDOA, i, serialNoDOACnt)
                        SENumRender(irow, BoxNADS, i, boxNADSCnt)
                        irow.Append("<td>")
                        SENumRender(irow, outSerialNA, i, outSerialNACnt)
                    Next
                    RS.MoveNext()
                Loop
                irow.Append("<tr style='font-weight:bold'>" & "<td><td colspan=2>" & "TỔNG CỘNG")
                irow.Append("<td colspan=3 align=right>" & FMF(total(3), 0, 1) & "<td colspan=3 align=right>" & FMF(total(4), 0, 1) & "<td colspan=3 align=right>" & FMF(total(5), 0, 1) & "<td align=right>" & FMF(total(6), 0, 1) & "<td colspan=3 align=right>" & FMF(total(7), 0, 1) & "<td align=right>" & FMF(total(8), 0, 1) & "<td align=right>" & FMF(total(9), 0, 1) & "<td colspan=3 align=right>" & FMF(total(10), 0, 1) & "<td align=right>" & FMF(total(11), 0, 1) & "<td colspan=3 align=right>" & FMF(total(12), 0, 1))


            ' Same two-pass flow as INV_NXT1 with fewer lists. The first pass (before FROMDATE)
            ' yields csOutSets and the second (the period, plus csOutSets via UNION) yields
            ' csXuatbanSets. Both take SE1 rows minus WS5 rows whose i4 is not 11. The grid adds
            ' period SE1 segments, merged WS5 i4=1 segments and two expanded number lists.
            Case "INV_NXT2"

                Dim getData1, getData2 As Boolean
                Dim tmpData1(,) As Object = Nothing
                Dim tmpData2(,) As Object = Nothing
                Dim csOutSets(,) As Integer = New Integer(2, 5000) {}
                Dim tMasterOutCnt As Integer
                Dim csXuatbanSets(,) As Integer = New Integer(2, 5000) {}
                Dim csXuatbanCnt As Integer
                Dim total(10) As Double
                Dim tMasterSets(,) As Integer = New Integer(3, 500) {}
                Dim tSetsCnt As Integer
                Dim paramQueryEx As String = ""
                Dim tmpTableName As String = "T" & HttpContext.Current.Session("DBYEAR")
                Dim nxCnt(,) As Integer = New Integer(2, 2000) {}
                Dim nxSetsCnt As Integer
                Dim serial(,) As Integer = New Integer(2, 50000) {}
                Dim serialCnt As Integer
                Dim csMatSets(,) As Integer = New Integer(2, 50000) {}
                Dim csMatCnt As Integer
                Dim serialA() As Integer = New Integer(5000) {}
                Dim serialAcnt As Integer
                Dim serialNoDOA() As Integer = New Integer(5000) {}
                Dim serialNoDoAcnt As Integer
                Dim rowMax As Integer
                Dim paramQuery3, paramQueryTmp As String
                Dim fromdateTmpLG, todateTmpLG As Long
                Dim invID As Integer

                If frmitem("EU") <> "" Then
                    paramQueryEx = " And DstID=" & GetSQLVal(RS1, "Select I From POS Where C='" & Replace(ExtractCodePart(frmitem("EU")), "'", "''") & "'")
                End If
                ' ----end of parameter part:
                ' start of data part
                fromdateTmpLG = DateTimeParse(getPageStr("FROMDATE"))
                todateTmpLG = DateTimeParse(getPageStr("TODATE"))
                'get out num seg before process
                Do While Not RS.EOF
                    invID += 1
                    irow.Append("<tr style='font-weight:bold'>" & "<td>" & invID & "<td>" & RS.rsValue(1) & "<td>" & RS.rsValue(2))
                    For i = 3 To RS.colCount
                        total(i) += CDbl(RS.rsValue(i))
                    Next
                    irow.Append("<td colspan=3 align=right>" & FMF(RS.rsValue(3), 0, 1) & "<td colspan=3 align=right>" & FMF(RS.rsValue(4), 0, 1) & "<td align=right>" & FMF(RS.rsValue(5), 0, 1) & "<td colspan=3 align=right>" & FMF(RS.rsValue(6), 0, 1) & "<td align=right>" & FMF(RS.rsValue(7), 0, 1) & "<td align=right>" & FMF(RS.rsValue(8), 0, 1) & "<td colspan=3 align=right>" & FMF(RS.rsValue(9), 0, 1))

                    For i = 1 To 2
                        ' group1: outset and diffset from spe 1 and 2
                        paramQuery3 = " And waterID=" & RS.rsValue(0) & paramQueryEx
                        paramQueryTmp = ""
                        If i = 1 Then
                            paramQuery3 = paramQuery3 & " And D<" & fromdateTmpLG
                        Else
                            ' Second pass carries the first pass's segments in as UNION rows; with
                            ' tMasterOutCnt = -1 none are added.
                            paramQuery3 = paramQuery3 & " And D>=" & fromdateTmpLG & " And D<=" & todateTmpLG
                            For stt = 0 To tMasterOutCnt
                                paramQueryTmp = paramQueryTmp & " UNION Select " & csOutSets(0, stt) & "," & csOutSets(1, stt) & "," & csOutSets(2, stt) & " From MD.sysone"
                            Next
                        End If

                        ' Sorted by start for the merge inside SetDiff.
                        RS1.Open(QryCheckRW("Select i2,i3,i5 From " & tmpTableName & " Where (T='SE1')" & paramQuery3 & paramQueryTmp & " Order By 1"))
                        If Not RS1.EOF Then getData1 = True : tmpData1 = RS1.GetRows Else getData1 = False
                        RS1.Close()
                        'diffset from beg
                        RS1.Open(QryCheckRW("Select i2,i3,i5 From " & tmpTableName & " Where (T='WS5' And i4<>11)" & paramQuery3 & " Order By 1"))
                        If Not RS1.EOF Then getData2 = True : tmpData2 = RS1.GetRows Else getData2 = False
                        RS1.Close()

                        ' Both passes report unmatched diffs through the same tMasterSets array,
                        ' printed right after each pass.
                        If i = 1 Then
                            Call SetProcess(getData1, getData2, tmpData1, tmpData2, csOutSets, tMasterOutCnt, tMasterSets, tSetsCnt)
                            Call SEErrRender(irow, tMasterSets, tSetsCnt)
                        Else
                            Call SetProcess(getData1, getData2, tmpData1, tmpData2, csXuatbanSets, csXuatbanCnt, tMasterSets, tSetsCnt)
                            'if catching error of master set, output error else normal continuous
                            Call SEErrRender(irow, tMasterSets, tSetsCnt)
                        End If
                    Next
                    paramQuery3 = " And waterID=" & RS.rsValue(0) & paramQueryEx & " And D>=" & fromdateTmpLG & " And D<=" & todateTmpLG
                    getSENums(RS1, "Select i2,i3 From " & tmpTableName & " Where (T='SE1')" & paramQuery3 & " Order By i2", nxCnt, nxSetsCnt)
                    getSENums(RS1, "Select i2,i3 From " & tmpTableName & " Where (T='WS5' And i4=1)" & paramQuery3 & " Order By i2", serial, serialCnt)
                    getSENumSerialize(RS1, "Select i2,i3 From " & tmpTableName & " Where (T='WS5' And i4 In (3,4))" & paramQuery3 & " Order By i2", serialA, serialAcnt)
                    getSENumSerialize(RS1, "Select i2,i3 From " & tmpTableName & " Where (T='WS5' And i4 In (2,5,8))" & paramQuery3 & " Order By i2", serialNoDOA, serialNoDoAcnt)

                    ' getSENums leaves the tag at 0, so touching segments of this list merge.
                    Call SENumShrink(serial, serialCnt, csMatSets, csMatCnt)
                    ' rowMax is the largest last index among the six displayed lists, so the grid
                    ' is as tall as the longest one.
                    rowMax = IIf(csXuatbanCnt > tMasterOutCnt, csXuatbanCnt, tMasterOutCnt)
                    If nxSetsCnt > rowMax Then rowMax = nxSetsCnt
                    If csMatCnt > rowMax Then rowMax = csMatCnt
                    If serialAcnt > rowMax Then rowMax = serialAcnt
                    If serialNoDoAcnt > rowMax Then rowMax = serialNoDoAcnt

                    ' Each row has 3 blank cells plus 3+3+1+3+1+1+3 = 18 cells, matching the
                    ' header's colspans.
                    For i = 0 To rowMax
                        irow.Append("<tr><td><td><td>")
                        SENumRender(irow, csOutSets, i, tMasterOutCnt)
                        SENumRender(irow, nxCnt, i, nxSetsCnt)
                        irow.Append("<td>&nbsp;")
                        SENumRender(irow, csMatSets, i, csMatCnt)
                        SENumRender1(irow, serialA, i, serialAcnt)
                        SENumRender1(irow, serialNoDOA, i, serialNoDoAcnt)
                        SENumRender(irow, csXuatbanSets, i, csXuatbanCnt)
                    Next
                    RS.MoveNext()
                Loop
                irow.Append("<tr style='font-weight:bold'>" & "<td><td colspan=2>" & "TỔNG CỘNG")
                irow.Append("<td colspan=3 align=right>" & FMF(total(3), 0, 1) & "<td colspan=3 align=right>" & FMF(total(4), 0, 1) & "<td align=right>" & FMF(total(5), 0, 1) & "<td colspan=3 align=right>" & FMF(total(6), 0, 1) & "<td align=right>" & FMF(total(7), 0, 1) & "<td align=right>" & FMF(total(8), 0, 1) & "<td colspan=3 align=right>" & FMF(total(9), 0, 1))
            Case "INV_NXT3"
                Dim getData1, getData2 As Boolean
                Dim tmpData1(,) As Object = Nothing
                Dim tmpData2(,) As Object = Nothing
                Dim outSerialA(,) As Integer = New Integer(3, 2000) {}
                Dim outSerialACnt As Integer
                Dim outSerialNA(,) As Integer = New Integer(3, 2000) {}
                Dim outSerialNACnt As Integer
                Dim total(12) As Double
                Dim errSets(,) As Integer = New Integer(3, 500) {}
                Dim errCnt As Integer
                Dim paramQueryEx As String = ""
                Dim tmpTableName As String = "T" & HttpContext.Current.Session("DBYEAR")
                Dim BoxA(,) As Integer = New Integer(2, 1000) {}
                Dim boxACnt As Integer
                Dim BoxNA(,) As Integer = New Integer(2, 1000) {}
                Dim boxNACnt As Integer
                Dim inSerialNA(,) As Integer = New Integer(2, 15000) {}
                Dim inSerialNACnt As Integer
                Dim hangtonOutSerialNA(,) As Integer = New Integer(2, 15000) {}
                Dim hangtonOutSerialNACnt As Integer
                Dim BoxNADS(,) As Integer = New Integer(2, 1000) {}
                Dim boxNADSCnt As Integer
                Dim serialA() As Integer = New Integer(1000) {}
                Dim serialACnt As Integer
                Dim serialNoDOA() As Integer = New Integer(5000) {}
                Dim serialNoDOACnt As Integer
                Dim hangtonOutSerialACnt As Integer
                Dim paramQuery3, paramQueryTmp As String
                Dim inputSNTmp, outputSNTmp As Long
                Dim invID As Integer

                inputSNTmp = DateTimeParse(getPageStr("FROMDATE"))
                outputSNTmp = DateTimeParse(getPageStr("TODATE"))

                ' Quotes are doubled first, then each comma becomes ',' so that extracted text A,B
                ' yields C In ('A','B').
                If frmitem("POS") <> "" Then
                    paramQueryEx = " And DstID In (Select I From POS Where C In ('" & Replace(Replace(ExtractCodePart(frmitem("POS")), "'", "''"), ",", "','") & "'))"
                End If
                Do While Not RS.EOF
                    invID += 1

                    irow.Append("<tr style='font-weight:bold'>" & "<td>" & invID & "<td>" & RS.rsValue(1) & "<td>" & RS.rsValue(2))
                    For i = 3 To RS.colCount
                        total(i) += CDbl(RS.rsValue(i))
                    Next
                    irow.Append("<td colspan=3 align=right>" & FMF(RS.rsValue(3), 0, 1) & "<td colspan=3 align=right>" & FMF(RS.rsValue(4), 0, 1) & "<td colspan=3 align=right>" & FMF(RS.rsValue(5), 0, 1) & "<td align=right>" & FMF(RS.rsValue(6), 0, 1) & "<td colspan=3 align=right>" & FMF(RS.rsValue(7), 0, 1) & "<td align=right>" & FMF(RS.rsValue(8), 0, 1) & "<td align=right>" & FMF(RS.rsValue(9), 0, 1) & "<td colspan=3 align=right>" & FMF(RS.rsValue(10), 0, 1) & "<td align=right>" & FMF(RS.rsValue(11), 0, 1) & "<td colspan=3 align=right>" & FMF(RS.rsValue(12), 0, 1))

                    For i = 1 To 2
                        ' group1: outset and diffset from spe 1 and 2
                        paramQuery3 = " And waterID=" & RS.rsValue(0) & paramQueryEx
                        paramQueryTmp = ""
                        If i = 1 Then
                            paramQuery3 = paramQuery3 & " And D<" & inputSNTmp
                        Else
                            paramQuery3 = paramQuery3 & " And D>=" & inputSNTmp & " And D<=" & outputSNTmp
                            For stt = 0 To outSerialACnt
                                paramQueryTmp = paramQueryTmp & " UNION Select " & outSerialA(0, stt) & "," & outSerialA(1, stt) & "," & outSerialA(2, stt) & " From MD.sysone"
                            Next
                        End If

                        RS1.Open(QryCheckRW("Select i2,i3,i5 From " & tmpTableName & " Where (T='SE1' Or T='SE2' And E=10031 Or T='SE5')" & paramQuery3 & paramQueryTmp & " Order By 1"))
                        If Not RS1.EOF Then getData1 = True : tmpData1 = RS1.GetRows Else getData1 = False
                        RS1.Close()
                        'diffset from beg
                        RS1.Open(QryCheckRW("Select i2,i3,i5 From " & tmpTableName & " Where (T='SE2'And E=1003 Or T='SE4' Or T='WS5' And i4<>11)" & paramQuery3 & " Order By 1"))
                        If Not RS1.EOF Then getData2 = True : tmpData2 = RS1.GetRows Else getData2 = False
                        RS1.Close()

                        If i = 1 Then
                            Call SetProcess(getData1, getData2, tmpData1, tmpData2, outSerialA, outSerialACnt, errSets, errCnt)
                            Call SEErrRender(irow, errSets, errCnt)
                        Else
                            Call SetProcess(getData1, getData2, tmpData1, tmpData2, outSerialNA, outSerialNACnt, errSets, errCnt)
                            Call SEErrRender(irow, errSets, errCnt)
                        End If

                    Next
                    paramQuery3 = " And waterID=" & RS.rsValue(0) & paramQueryEx & " And D>=" & inputSNTmp & " And D<=" & outputSNTmp
                    getSENums(RS1, "Select i2,i3 From " & tmpTableName & " Where (T='SE1')" & paramQuery3 & " Order By i2", BoxA, boxACnt)
                    getSENums(RS1, "Select i2,i3 From " & tmpTableName & " Where (T='SE2' And E=10031 Or T='SE5')" & paramQuery3 & " Order By i2", BoxNA, boxNACnt)
                    getSENums(RS1, "Select i2,i3 From " & tmpTableName & " Where (T='WS5' And i4=1)" & paramQuery3 & " Order By i2", inSerialNA, inSerialNACnt)
                    getSENums(RS1, "Select i2,i3 From " & tmpTableName & " Where (T='SE2' And E=1003 Or T='SE4')" & paramQuery3 & " Order By i2", BoxNADS, boxNADSCnt)
                    getSENumSerialize(RS1, "Select i2,i3 From " & tmpTableName & " Where (T='WS5' And i4 In (3,4))" & paramQuery3 & " Order By i2", serialA, serialACnt)
                    getSENumSerialize(RS1, "Select i2,i3 From " & tmpTableName & " Where (T='WS5' And i4 In (2,5,8))" & paramQuery3 & " Order By i2", serialNoDOA, serialNoDOACnt)
                    Call SENumShrink(inSerialNA, inSerialNACnt, hangtonOutSerialNA, hangtonOutSerialNACnt)

                    hangtonOutSerialACnt = IIf(outSerialNACnt > outSerialACnt, outSerialNACnt, outSerialACnt)
                    If boxACnt > hangtonOutSerialACnt Then hangtonOutSerialACnt = boxACnt
                    If boxNACnt > hangtonOutSerialACnt Then hangtonOutSerialACnt = boxNACnt
                    If hangtonOutSerialNACnt > hangtonOutSerialACnt Then hangtonOutSerialACnt = hangtonOutSerialNACnt
                    If boxNADSCnt > hangtonOutSerialACnt Then hangtonOutSerialACnt = boxNADSCnt
                    If serialACnt > hangtonOutSerialACnt Then hangtonOutSerialACnt = serialACnt
                    If serialNoDOACnt > hangtonOutSerialACnt Then hangtonOutSerialACnt = serialNoDOACnt

                    For i = 0 To hangtonOutSerialACnt
                        irow.Append("<tr><td><td><td>")
                        SENumRender(irow, outSerialA, i, outSerialACnt)
                        SENumRender(irow, BoxA, i, boxACnt)
                        SENumRender(irow, BoxNA, i, boxNACnt)
                        irow.Append("<td>")
                        SENumRender(irow, hangtonOutSerialNA, i, hangtonOutSerialNACnt)
                        SENumRender1(irow, serialA, i, serialACnt)
                        SENumRender1(irow, serialNoDOA, i, serialNoDOACnt)
                        SENumRender(irow, BoxNADS, i, boxNADSCnt)
                        irow.Append("<td>")
                        SENumRender(irow, outSerialNA, i, outSerialNACnt)
                    Next
                    RS.MoveNext()
                Loop
                irow.Append("<tr style='font-weight:bold'>" & "<td><td colspan=2>" & "TỔNG CỘNG")
                irow.Append("<td colspan=3 align=right>" & FMF(total(3), 0, 1) & "<td colspan=3 align=right>" & FMF(total(4), 0, 1) & "<td colspan=3 align=right>" & FMF(total(5), 0, 1) & "<td align=right>" & FMF(total(6), 0, 1) & "<td colspan=3 align=right>" & FMF(total(7), 0, 1) & "<td align=right>" & FMF(total(8), 0, 1) & "<td align=right>" & FMF(total(9), 0, 1) & "<td colspan=3 align=right>" & FMF(total(10), 0, 1) & "<td align=right>" & FMF(total(11), 0, 1) & "<td colspan=3 align=right>" & FMF(total(12), 0, 1))


            ' Unknown selectors produce a single message row naming the selector.
            Case Else
                irow.Append("<tr><td colspan=2>Function (" & Selector & ") is not defined!")
        End Select
    End Sub
    ''' <summary>
    ''' For KS5, rebuilds this user's zKS5 rows from the year table (T plus DBYEAR) for the
    ''' FROMDATE..TODATE range in QryStr. PRODUCT and POS request values can narrow the rows. That
    ''' branch then falls off the end and returns 0. Every other selector goes to HQFuncs.Prepare2,
    ''' whose result is returned.
    ''' </summary>
    Public Function Prepare(ByRef Selector As String, ByRef Conn As ADODB.Connection, ByRef RS As DBReaderBase, ByRef UID As Int64, ByRef UPOS As String, ByRef DBYEAR As Int32, ByRef QryStr As String) As Int32
        Dim sqlStr As String
        Select Case Selector
            Case "KS5"
                ' Deleting this user's rows first keeps a rerun from duplicating them; rows with
                ' another U value stay.
                Conn.Execute(SQLCMDCheck("Delete From zKS5 Where U=" & UID))
                'replicate data from each account invoice 3 into zKS5
                sqlStr = "Insert into zKS5 Select I,waterID, dstID, i6, Dir, D, " & UID & " From T" & DBYEAR & " Where T='KS5' And InvLevel=3 " & _
                            "And D>=" & DateTimeParse(ExtractQueryParam(QryStr, "FROMDATE")) & _
                            " And D<=" & DateTimeParse(ExtractQueryParam(QryStr, "TODATE")) & _
                            IIf(frmitem("PRODUCT") = "", "", " And waterID=(Select I From MD.P Where C='" & Replace(ExtractCodePart(frmitem("PRODUCT")), "'", "''") & "')") & _
                            IIf(frmitem("POS") = "", "", " And DstID In (Select I From POS Where C In (" & SQLCodeList(frmitem("POS")) & "))")
                ' Only rows with T='KS5' and InvLevel=3 are copied, each stamped with UID so the
                ' delete above can find them next time.
                Conn.Execute(SQLCMDCheck(sqlStr))
            Case Else
                Return HQFuncs.Prepare2(Selector, Conn, RS, UID, UPOS, DBYEAR, QryStr)
        End Select

    End Function
    ''' <summary>
    ''' Returns a select-list fragment for spec. Amount columns are built only when DOCTYPE is set
    ''' and none of its types is in a fixed exclusion list; otherwise four Null columns keep the
    ''' column count. An unknown spec gives an empty string.
    ''' </summary>
    Public Function SQLPartBuilder(ByRef RS As ADODB.Recordset, ByRef spec As String) As String
        Dim i, j As Integer
        Dim build As Boolean
        Select Case spec
            Case "NX_TRTYPES"
                ' With no DOCTYPE selected, the Null columns are returned.
                build = True : If frmitem("DOCTYPE") = "" Then build = False
                Dim dtypes As String() = Split(frmitem("DOCTYPE"), ",")
                ' The list starts and ends with a comma, so Split gives empty first and last
                ' elements. The loop bounds 1 to UBound - 1 skip them.
                Dim exceptTypes As String() = Split(",1001,1002,2003,G101,KS1,KS2,KS3,KS5,KS6,PO1,PO2,Q101,SO1,SO3,SR1,SR3,", ",")

                For i = 1 To UBound(exceptTypes) - 1
                    For j = 0 To UBound(dtypes)
                        If ExtractCodePart(dtypes(j)) = exceptTypes(i) Then
                            ' Exit For leaves only the inner loop, and the check after it leaves
                            ' the outer one. One excluded type among several selected is enough to
                            ' get the Null columns.
                            build = False : Exit For
                        End If
                    Next
                    If Not build Then Exit For
                Next
                If build Then
                    ' Example: a DOCTYPE listing only types absent from the exclusion list yields
                    ' these expressions; with KS5 among them, it yields the Null variant.
                    SQLPartBuilder = "Amt As szam1,DispAmt-Amt-Coalesce(i4, 0)*i6 As szam2, i4*i6  As szam3, DispAmt"
                Else
                    SQLPartBuilder = "Null As szam1,Null As szam2,Null As szam3,null As szam4"
                End If
            Case "NXCK_TRTYPES"
                build = True : If frmitem("DOCTYPE") = "" Then build = False
                Dim dtypes As String() = Split(frmitem("DOCTYPE"), ",")
                Dim exceptTypes As String() = Split(",1001,1002,2003,G101,KS1,KS2,KS3,KS5,KS6,PO1,PO2,Q101,SO1,SO3,SR1,SR3,", ",")

                For i = 1 To UBound(exceptTypes) - 1
                    For j = 0 To UBound(dtypes)
                        If ExtractCodePart(dtypes(j)) = exceptTypes(i) Then
                            build = False : Exit For
                        End If
                    Next
                    If Not build Then Exit For
                Next
                If build Then
                    ' Same choice as NX_TRTYPES, but every amount is multiplied by Dir. Rows whose
                    ' E is 413 keep DispAmt - Amt without subtracting i4*i6.
                    SQLPartBuilder = "Dir*Amt As szam1,Case When E<>413 Then Dir*(DispAmt-Amt-Coalesce(i4, 0)*i6) Else Dir*(DispAmt-Amt) End As szam2, Dir*i4*i6  As szam3, Dir*DispAmt As DispAmt"
                Else
                    SQLPartBuilder = "Null As szam1,Null As szam2,Null As szam3,null As szam4"
                End If
            Case Else
                ' Callers get an empty fragment for any other spec.
                SQLPartBuilder = ""
        End Select
    End Function


End Module
