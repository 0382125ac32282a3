Imports System.Web

Imports ADODB
Imports BOSL.localsetting
Imports BOSG.mdef
Imports BOSG

''' <summary>
''' Computes an average receivable balance for each position-and-customer pair and stores it in a
''' temporary table keyed by user. Prepare2 reads the date range, step and filter from the current
''' web request through frmitem. It runs one balance query per sampled date, in batches, through RS,
''' and accumulates the results in parallel arrays capped at c_MaxCustomer. It then replaces the
''' user's zARTemp rows through Conn.
''' </summary>
Public Module HQFuncs
Const c_MaxCustomer As Integer = 5000

''' <summary>
''' Request.Item searches the query string, form, cookies and server variables, so any of these can
''' supply report parameters.
''' </summary>
Private Function frmitem(ByRef item As String) As String
    Return HttpContext.Current.Request.Item(item)
End Function

Public Function Prepare2(ByRef Selector As String, ByRef Conn As Connection, ByRef RS As DBReaderBase, ByRef UID As Long, ByRef UPOS As String, _
                        ByRef DBYEAR As Integer, ByRef QryStr As String) As Integer
    Select Case Selector
        Case "AR_AGED0", "AR_AGED1", "AR_AGED2"
            Dim SqlStr As String
            Dim sql1 As String
            ' AR_AGED1 filters on one CC, AR_AGED2 on a CC list, and AR_AGED0 on POS. Each copy of
            ' this query ends in UNION ALL, which is cut off before the batch runs.
            SqlStr = "Select C,CustCode, Sum(Dr-Cr) From L2_AR Where D<=[=DATE]" & IIf(Selector = "AR_AGED1", " And CC=" & frmitem("CC"), IIf(Selector = "AR_AGED0", " And C=" & frmitem("POS"), " And CC In (" & frmitem("CC") & ")")) & " Group By C,CustCode UNION ALL "

            Dim DATEFROM As String = swapDate(frmitem("FROMDONLY"))
            Dim DATETO As String = swapDate(frmitem("TODONLY"))
            Dim LastX As Integer = CInt(frmitem("STEP"))
            Dim daycount As Integer = DateDiff("d", DATEFROM, DATETO) + 1
            sql1 = ""

            Dim U(0 To c_MaxCustomer) As String
            Dim UPOS1(0 To c_MaxCustomer) As String
            Dim UCount As Integer = 0
            Dim UC(0 To c_MaxCustomer) As Integer
            Dim UDR(0 To c_MaxCustomer) As Double
            Dim SubSQL(0 To 8) As String
            Dim MSC As Integer

            ' Returns 365000 for an empty or reversed range, a zero step, a step longer than the
            ' range, or more than 37 steps.
            If daycount / LastX > 37 Or daycount <= 0 Or LastX = 0 Or daycount < LastX Then Return 365000
            Dim i As Integer

            Dim X As Integer = 0
            ' Offsets count down from daycount by LastX and are clamped at 0. A 10-day range with
            ' step 3 samples DATEFROM plus 10, 7, 4, 1 and 0.
            i = daycount
            i = i + LastX
            While i > 0
                i = i - LastX
                If i < 0 Then i = 0
                X = X + 1
                sql1 = sql1 & Replace(SqlStr, "[=DATE]", DateParse(swapDate(DateAdd("d", i, DATEFROM))))
                If X = 50 Then
                    MSC = MSC + 1
                    SubSQL(MSC) = sql1
                    sql1 = ""
                    X = 0
                End If
            End While
            If sql1 <> "" Then
                MSC = MSC + 1
                SubSQL(MSC) = sql1
            End If
            Dim j As Integer
            For i = 1 To MSC
                RS.Open(Left(SubSQL(i), Len(SubSQL(i)) - 10) & " Order By 1,2")
                j = 1
                While Not RS.EOF
                    ' Rows are ordered by C and CustCode, so each pair's rows are adjacent and the
                    ' search can resume from the last match j.
                    For X = j To UCount
                        If UPOS1(X) = RS.rsvalue(0) And U(X) = RS.rsvalue(1) Then j = X : Exit For
                    Next
                    If X <= UCount Then
                        UC(j) += 1 : UDR(j) += RS.rsvalue(2)
                    Else
                        UCount += 1
                        j = UCount
                        If UCount > c_MaxCustomer Then Return 365001
                        UPOS1(UCount) = RS.rsvalue(0)
                        U(UCount) = RS.rsvalue(1)
                        UC(UCount) = 1 : UDR(UCount) = RS.rsvalue(2)
                    End If
                    RS.MoveNext()
                End While
            Next
            Conn.Execute("Delete From zARTemp Where U=" & UID)
            sql1 = ""
            For i = 1 To UCount
                ' The amount is the mean over the dates on which the pair had a row, so balances
                ' of 100 and 200 give 150.
                sql1 = sql1 & "Select '" & Replace(U(i), "'", "''") & "','" & Replace(UPOS1(i), "'", "''") & "'," & Str(UDR(i) / UC(i)) & "," & UID & " From Dual UNION "
                If i Mod 100 = 0 Then
                    Conn.Execute("Insert Into zARTemp(SUB,C,AMT,U) " & Left(sql1, Len(sql1) - 6))
                    sql1 = ""
                End If
            Next
            If sql1 <> "" Then Conn.Execute("Insert Into zARTemp(SUB,C,AMT,U) " & Left(sql1, Len(sql1) - 6))
        Case Else
    End Select
End Function

End Module
