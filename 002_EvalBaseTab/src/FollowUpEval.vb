Imports System.Web
Imports BOSL
Imports BOSG
Imports ADODB
Public Class FollowUpEval
    ''' <summary>
    ''' Returns the SQL or message that follows a save of the row in dbtab. It starts from the
    ''' caller's followupSQL, and each case either replaces it, appends to it or clears it. Any
    ''' table without a case gets followupSQL back unchanged.
    ''' </summary>
    Public Function validate(ByRef RS As ADODB.Recordset, ByRef followupSQL As String, ByVal dbtab As String, ByVal oldEditID As String, ByRef tabID As String) As String
        Dim ErrS As String = followupSQL
        Dim ayd1 As Long
        Select Case UCase(dbtab)
            Case "WSHIFT"
                ' This runs only for a new shift with CopyStaff set. The result is a token naming
                ' the newest other shift of the same Ca, so staff can be copied from it. For
                ' example, tabID 57 and a maximum of 42 give "$WShiftStaff$FK$57$42".
                If oldEditID = "" And frmitem("CopyStaff") = "1" Then
                    RS.Open(QryCheckRW("Select Max(I) From WShift Where Ca='" & Replace(frmitem("Ca"), "'", "''") & "' And I<>" & tabID))
                    If Not IsDBNull(RS.Fields(0).Value) Then
                        ErrS = "$WShiftStaff$FK$" & tabID & "$" & RS.Fields(0).Value
                    Else
                        ErrS = ""
                    End If
                    RS.Close()

                Else
                    ErrS = ""
                End If
            Case "MD.USERS"
                If ExtractQueryParam(frmitem("backqrystr"), "tabindex") = "U1" And oldEditID <> "" Then
                    ' This is appended to the incoming followupSQL rather than replacing it. It
                    ' removes the user's default profiles for any other POS.
                    ErrS = ErrS & "Delete From MD.UserProfile Where U='" & Replace(oldEditID, "'", "''") & "' And POS<>'" & Replace(frmitem("POS"), "'", "''") & "' And IsDefault=1"
                End If
            Case "STAFF2POS"
                If oldEditID = "" Then
                    ' For a new assignment, ayd1 is the day before dateFrom. Earlier rows for the
                    ' same FK that run on or past dateFrom are closed on that day, so dateFrom the
                    ' 10th sets their dateTo to the 9th.
                    ayd1 = DateParse(AyDate(DateAdd("d", -1, ConvDate(frmitem("dateFrom")))))
                    ErrS = "Update Staff2POS Set dateTo=" & ayd1 & " Where DateTo>=" & DateParse(frmitem("dateFrom")) & " And FK='" & Replace(ExtractQueryParam(frmitem("backqrystr"), "FKVal0"), "'", "''") & "' And I<>" & tabID
                Else
                    ErrS = ""
                End If
            ' This case is empty, so WShiftStaff returns followupSQL untouched.
            Case "WSHIFTSTAFF"
            Case "S212.S3CARD"
                If oldEditID <> "" Then
                    ' An existing card that has expired and has CARDSTATUS below 1 gets the fixed
                    ' message in place of any follow-up SQL.
                    RS.Open(QryCheckRW("Select I From " & dbtab & " Where EXPIRES<=" & SQLgetDate() & " And CARDSTATUS<1 And I='" & Replace(oldEditID, "'", "''") & "'"))
                    If Not RS.EOF Then
                        ErrS = "Thẻ đã hết hạn sử dụng. Không được phép thay đổi thông tin!"
                    End If
                    RS.Close()
                End If
        End Select
        Return ErrS
    End Function
End Class

Public Class PostEval
    ''' <summary>
    ''' Runs checks after saving and returns a message, or an empty string when there is nothing to
    ''' report.
    ''' </summary>
    Public Function validate(ByRef RS As ADODB.Recordset, ByVal dbtab As String, ByVal oldEditID As String) As String
        Dim s1 As String = "", s2 As String
        Select Case UCase(dbtab)
            Case "MD.MENUITEM"
                ' Only the first duplicated BOSK group is reported.
                RS.Open("select Count(I), BOSK From MD.menuitem where BOSK is not null Group by BOSK Having Count(I)>1")
                If Not RS.EOF Then
                    s1 = RS.Fields(1).Value
                End If
                RS.Close()
                If s1 <> "" Then
                    RS.Open("Select N From MD.menuitem where BOSK='" & Replace(s1, "'", "''") & "'")
                    s1 = "Warning: Shortcut [" & s1 & "] is duplicated at menu items: "
                    While Not RS.EOF
                        ' Here "\n" is a literal backslash and n, because VB does not turn it into
                        ' a newline.
                        s1 = s1 & "\n - " & RS.Fields(0).Value & " "
                        RS.MoveNext()
                    End While
                    RS.Close()
                End If
            Case "CFD2"
                s2 = "'" & Replace(ExtractQueryParam(frmitem("backqrystr"), "FKVal0"), "'", "''") & "'"
                ' Resets the parent CFD1 QTY to the sum of its CFD2 rows. If no rows remain, SQL's
                ' Sum gives NULL.
                RS.Open(QryCheckRW("Update CFD1 Set QTY=(Select Sum(QTY) From CFD2 Where FK=" & s2 & ") Where I=" & s2))
            Case "WSHIFTSTAFF"
            Case "S212.S3CARD"
                If oldEditID <> "" Then
                    RS.Open(QryCheckRW("Select I From " & dbtab & " Where EXPIRES<=" & SQLgetDate() & " And CARDSTATUS<1 And I='" & Replace(oldEditID, "'", "''") & "'"))
                    If Not RS.EOF Then
                        s1 = "Thẻ đã hết hạn sử dụng. Không được phép thay đổi thông tin!"
                    End If
                    RS.Close()
                End If
        End Select
        Return s1
    End Function

End Class
