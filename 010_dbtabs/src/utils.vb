Imports System.Web
Imports System.Text
Imports System.Web.HttpContext
Imports System.Web.HttpServerUtility
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls
Imports BOSG.mdef
Imports BOSL.databasesys
Imports BOSL.localsetting
Imports ADODB
Imports BOSL
Imports BOSError
Imports BOSG.FileUp
Imports System.Web.UI.HtmlControls


''' <summary>
''' Shared helpers for table pages: rendering parent/child rows as indented HTML table rows,
''' appending search and filter conditions to a WHERE tail, and folding permission codes into deny
''' flags.
''' </summary>
Public Module utils

    ''' <summary>
    ''' The query's columns are read by position: 0 row id, 1 link or label text, 2 trailing text, 3
    ''' parent id, and 4 a ready-made href that is used only when CustomHref is set. The walk always
    ''' starts from parent "0".
    ''' </summary>
    Function DbtabTree(ByRef RS As Recordset, Sql As String, Parent As String, ByRef Level As Int16, ByRef CustomHref As Boolean, isXLS As Boolean, ByRef treeDept As Int16) As String
        Dim rsTab As Object(,)
        Dim treeHTML As New StringBuilder

        Try
            ' Because " Order by CCol" is appended, Sql must end where an ORDER BY can follow.
            ' CCol ordering becomes the sibling order in the tree.
            RS.Open(Sql & " Order by CCol")
        Catch
            ' On a failed open, debug sessions get the SQL text back instead of HTML. Other
            ' sessions get a message linking to the same query string with tableview switched to
            ' Y.
            If System.Web.HttpContext.Current.Session("debugmode") = "1" Then Return Sql & " Order by CCol" Else Return "QUERY OR SEARCH IS NOT SUPPORTED! <p>Try <a href='?" & BOSG.mdef.getQueryStringLess("tableview") & "&tableview=Y'>GRID VIEW >></a>"
        End Try

        ' An empty result leaves the builder empty, so the function returns an empty string.
        If Not RS.EOF Then
            ' GetRows gives a (field, row) array, so the recursive helpers take the row count from
            ' dimension 2.
            rsTab = RS.GetRows
            If isXLS Then
                RecursearrayXLS(rsTab, "0", Level, treeHTML)
            Else
                Recursearray(rsTab, "0", Level, CustomHref, treeHTML, treeDept)
            End If
        End If
        RS.Close()
        DbtabTree = treeHTML.ToString()
        treeHTML = Nothing
    End Function

    ''' <summary>
    ''' Each call scans every row for children of Parent, emits each one, and recurses into it
    ''' before moving on. This yields a depth-first listing. Rows whose parent column is null count
    ''' as roots under "0". The parent links must form a tree, because a row that is its own
    ''' ancestor would recurse without end.
    ''' </summary>
    Private Sub Recursearray(ByRef rsTab As Object(,), ByRef Parent As String, ByRef Level As Int16, ByRef CustomHref As Boolean, ByRef treeHTML As StringBuilder, ByRef treeDept As Int16)
        Dim i As Integer
        Dim curParent, curHref As String
        Dim curStyle As String = ""

        ' Deep trees (treeDept above 2) get classes for levels 0, 1 and 3, while level 2 and
        ' levels beyond 3 get none. Shallow trees style only level 0, and it uses treeviewL1.
        If treeDept > 2 Then
            Select Case Level
                Case 0
                    curStyle = "class='treeviewL0'"
                Case 1
                    curStyle = "class='treeviewL1'"
                Case 3
                    curStyle = "class='treeviewL3'"
            End Select
        Else
            If Level = 0 Then curStyle = "class='treeviewL1'"
        End If
        For i = 0 To UBound(rsTab, 2)
            If IsDBNull(rsTab(3, i)) Then curParent = "0" Else curParent = rsTab(3, i)
            If curParent = Parent Then
                ' The indent is 15px per level, so a level 2 row is padded 30px.
                treeHTML.Append("<tr><td nowrap " & curStyle & "><span style='padding-left:" & Level * 15 & "px;'>&nbsp;</span>")
                If CustomHref Then
                    curHref = rsTab(4, i)
                Else
                    ' The id is placed unquoted inside the navedit call.
                    curHref = "javascript:navedit(" & rsTab(0, i) & ");"
                End If
                treeHTML.Append("<a href=""" + curHref + """>" & rsTab(1, i) & "</a>. " & rsTab(2, i))
                ' Level + 1 is passed as a temporary, so the caller's Level is not changed by the
                ' ByRef parameter.
                Recursearray(rsTab, rsTab(0, i), Level + 1, CustomHref, treeHTML, treeDept)
            End If
        Next
    End Sub

    ''' <summary>
    ''' This is the export variant of the same walk, with no links. Level 0 rows are bold, level 1
    ''' rows underlined, level 3 rows italic, and other levels plain.
    ''' </summary>
    Private Sub RecursearrayXLS(ByRef rsTab As Object(,), ByRef Parent As String, ByRef Level As Int16, ByRef treeHTML As StringBuilder)
        Dim i As Integer
        Dim curParent As String
        Dim curStyle As String = ""

        Select Case Level
            Case 0
                curStyle = "<b>"
            Case 1
                curStyle = "<u>"
            Case 3
                curStyle = "<i>"
        End Select
        For i = 0 To UBound(rsTab, 2)
            If IsDBNull(rsTab(3, i)) Then curParent = "0" Else curParent = rsTab(3, i)
            If curParent = Parent Then
                treeHTML.Append("<tr><td nowrap>")
                treeHTML.Append("<span style='padding-left:" & Level * 15 & "px;'>&nbsp;</span>")
                treeHTML.Append("<span style='width:50px;'>")
                treeHTML.Append(curStyle)
                ' All three closing tags are written after every row, whichever opening tag (if
                ' any) was used.
                treeHTML.Append(rsTab(1, i) & "</span> " & rsTab(2, i) & "</b></i></u>")
                RecursearrayXLS(rsTab, rsTab(0, i), Level + 1, treeHTML)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The search text's prefix chooses the mode. "~~" gives an exact match on every declared
    ''' column, joined by Or. "~!" gives an exact match on the first column only. Anything else
    ''' matches each column with SQLInStr, or, for a "$" column, through a raw template. For
    ''' example, Searchcols "Code^Name", alias t and "~~A1" give (... t.Code ...='A1' Or ... t.Name
    ''' ...='A1').
    ''' </summary>
    Sub BuildSearchQry(ByRef qry_tail As String, ByRef Searchcols As String, ByRef dbtabaliasonly As String, ByRef dbtabonly As String, ByRef searchlisttmp As String)
        Dim qry_tmp As String = " ("
        Dim declaredsearchCols() As String = Split(Searchcols, "^")
        Dim i As Int16
        Dim curSearchVal As String
        Dim curTabAlias As String = dbtabaliasonly
        ' The alias falls back to the table name, and a dot is appended for qualifying columns.
        If curTabAlias = "" Then curTabAlias = dbtabonly
        curTabAlias = curTabAlias & "."

        If Left(searchlisttmp, 2) = "~~" Then
            curSearchVal = Right(searchlisttmp, Len(searchlisttmp) - 2)
            For i = 0 To UBound(declaredsearchCols)
                qry_tmp = qry_tmp & SQLLeftSTR(curTabAlias & declaredsearchCols(i), curSearchVal) & "='" & Replace(curSearchVal, "'", "''") & "' Or "
            Next
            ' The 4 is the length of the trailing " Or " left by the loop.
            qry_tmp = RemoveLastChar(qry_tmp, 4)
        ElseIf Left(searchlisttmp, 2) = "~!" Then
            curSearchVal = Right(searchlisttmp, Len(searchlisttmp) - 2)
            qry_tmp = qry_tmp & SQLLeftSTR(curTabAlias & declaredsearchCols(0), curSearchVal) & "='" & Replace(curSearchVal, "'", "''") & "'"
        Else
            For i = 0 To UBound(declaredsearchCols)
                If Left(declaredsearchCols(i), 1) = "$" Then
                    declaredsearchCols(i) = ParseCharIndex(Right(declaredsearchCols(i), Len(declaredsearchCols(i)) - 1))
                    ' In a "$" template the search value goes wherever "[=]" appears, with single
                    ' quotes doubled.
                    qry_tmp = qry_tmp & Replace(declaredsearchCols(i), "[=]", Replace(searchlisttmp, "'", "''")) & " Or "
                Else
                    qry_tmp = qry_tmp & SQLInStr(curTabAlias & declaredsearchCols(i), searchlisttmp) & " Or "
                End If
            Next
            qry_tmp = RemoveLastChar(qry_tmp, 4)
        End If
        qry_tmp = qry_tmp & ")"
        ' The group is joined with And onto an existing tail; otherwise it starts the WHERE
        ' clause.
        If qry_tail <> "" Then
            qry_tail = qry_tail & " And" & qry_tmp
        Else
            qry_tail = " Where" & qry_tmp
        End If

    End Sub

    ''' <summary>
    ''' The filter definition is read from request field FKCol{i} and the value from _FKVal. Keyword
    ''' forms split on ",&gt;", with part 1 and, for $DATEIN, part 2 naming columns that are
    ''' qualified by tabAlias.
    ''' </summary>
    Sub BuildFKExpr(ByRef tabAlias As String, ByRef qry_Tail As String, ByRef _FKVal As String, ByRef i As Integer)
        Dim FKExpr As String
        Dim ExprArr As String()
        Dim Expr2Arr As String
        Dim Expr3Arr As String
        Dim AyDate As String = localsetting.AyDate()
        ' The current date becomes a number from DateParse, so date columns are compared
        ' numerically against it.
        Dim AyDateInt As Long = localsetting.DateParse(AyDate)

        If qry_Tail <> "" Then qry_Tail = qry_Tail & " And " Else qry_Tail = " Where "
        FKExpr = System.Web.HttpContext.Current.Request("FKCol" & i)
        If Left(FKExpr, 1) = "$" Then
            If Left(FKExpr, 7) = "$DATEIN" Then
                ExprArr = Split(FKExpr, ",>")
                Expr2Arr = tabAlias & ExprArr(1)
                Expr3Arr = tabAlias & ExprArr(2)
                ' A value of 1 keeps rows current today (start empty or not later, end empty or
                ' not earlier). A value of -1 keeps rows that ended before today, and 0 keeps rows
                ' starting after today.
                If _FKVal = "1" Then
                    qry_Tail = qry_Tail & "(" & Expr2Arr & " Is Null Or " & Expr2Arr & "<=" & AyDateInt & ") And (" & AyDateInt & "<=" & Expr3Arr & " Or " & Expr3Arr & " Is Null)"
                ElseIf _FKVal = "-1" Then
                    qry_Tail = qry_Tail & "(" & AyDateInt & ">" & Expr3Arr & ")"
                ElseIf _FKVal = "0" Then
                    qry_Tail = qry_Tail & "(" & Expr2Arr & ">" & AyDateInt & ")"
                End If
            ElseIf Left(FKExpr, 7) = "$TODATE" Then
                ExprArr = Split(FKExpr, ",>")
                Expr2Arr = tabAlias & ExprArr(1)
                qry_Tail = qry_Tail & Expr2Arr & "<=" & DateTimeParse(_FKVal)
            ElseIf Left(FKExpr, 9) = "$FROMDATE" Then
                ExprArr = Split(FKExpr, ",>")
                Expr2Arr = tabAlias & ExprArr(1)
                qry_Tail = qry_Tail & Expr2Arr & ">=" & DateTimeParse(_FKVal)
            ElseIf Left(FKExpr, 9) = "$NUMBERFR" Then
                ExprArr = Split(FKExpr, ",>")
                Expr2Arr = tabAlias & ExprArr(1)
                ' Val yields 0 for text with no leading number, so such input filters on 0. Str
                ' always writes a period decimal point.
                qry_Tail = qry_Tail & Expr2Arr & ">=" & Trim(Str(Val(mdef.RemNumSepr(_FKVal))))
            ElseIf Left(FKExpr, 9) = "$NUMBERTO" Then
                ExprArr = Split(FKExpr, ",>")
                Expr2Arr = tabAlias & ExprArr(1)
                qry_Tail = qry_Tail & Expr2Arr & "<=" & Trim(Str(Val(mdef.RemNumSepr(_FKVal))))
            ElseIf Left(FKExpr, 2) = "$." Then
                qry_Tail = qry_Tail & SQLInStr(Right(FKExpr, Len(FKExpr) - 2), _FKVal)
            Else
                ' Any other "$" form is a raw condition, with each "@" replaced by the converted
                ' value.
                qry_Tail = qry_Tail & Replace(Right(FKExpr, Len(FKExpr) - 1), "@", SQLCharConvert(_FKVal))
            End If
        ElseIf _FKVal = "NULL" Then
            ' The literal value NULL matches both null and empty-string columns.
            qry_Tail = qry_Tail & "(" & tabAlias & FKExpr & " IS NULL Or " & tabAlias & FKExpr & "='')"
        Else
            qry_Tail = qry_Tail & tabAlias & FKExpr & "=" & SQLCharConvert(_FKVal)
        End If

    End Sub

    ''' <summary>
    ''' A single code updates the flags for each call. Flags are only ever set to True, so repeated
    ''' calls accumulate denials. Codes 1–3, 4–6 and 7–9 deny insert, update and delete always, only
    ''' outside POS, and only in POS respectively. X, Y and Z do the same for F, and C, K and L for
    ''' update and delete together.
    ''' </summary>
    Sub calcPermission(PermStr As String, ByRef U_P As String, ByRef U_Denied_I As Boolean, ByRef U_Denied_U As Boolean, ByRef U_Denied_D As Boolean, ByRef U_Denied_F As Boolean, ByRef isAppLocPOS As Boolean)

        Select Case PermStr
            Case "1"
                U_Denied_I = True
            Case "4"
                If Not isAppLocPOS Then U_Denied_I = True
            Case "7"
                If isAppLocPOS Then U_Denied_I = True
            Case "2"
                U_Denied_U = True
            Case "5"
                If Not isAppLocPOS Then U_Denied_U = True
            Case "8"
                If isAppLocPOS Then U_Denied_U = True
            Case "3"
                U_Denied_D = True
            Case "6"
                If Not isAppLocPOS Then U_Denied_D = True
            Case "9"
                If isAppLocPOS Then U_Denied_D = True
            Case "X"
                U_Denied_F = True
            Case "Y"
                If Not isAppLocPOS Then U_Denied_F = True
            Case "Z"
                If isAppLocPOS Then U_Denied_F = True
            Case "C"
                U_Denied_U = True
                U_Denied_D = True
            Case "K"
                If Not isAppLocPOS Then
                    U_Denied_U = True
                    U_Denied_D = True
                End If
            Case "L"
                If isAppLocPOS Then
                    U_Denied_U = True
                    U_Denied_D = True
                End If
            ' U_P keeps the strongest of D, U and I. For example, "U" then "I" leaves "U", and "I"
            ' then "D" gives "D".
            Case "D"
                U_P = "D"
            Case "U"
                If U_P <> "D" Then U_P = "U"
            Case "I"
                If U_P <> "D" AndAlso U_P <> "U" Then U_P = "I"
            Case Else
                ' Any other code is kept only while U_P is empty, and a later I, U or D replaces
                ' it.
                If U_P = "" Then U_P = PermStr
        End Select

    End Sub

End Module
