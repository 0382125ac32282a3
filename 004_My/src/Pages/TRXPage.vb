''' <summary>
''' TRX/Default.aspx?do=...: the transaction form's script builders and checks (009 TRX).
''' calcjs&amp;formula=&amp;elm=&amp;paramcnt=&amp;types=N,I,P | actb&amp;target=&amp;reftab=[&amp;qry=|&amp;filter=] |
''' actbstr&amp;target=&amp;reftab=&amp;vals=&amp;texts= | searchbox&amp;elm=&amp;syntax=(",&gt;"-separated)&amp;reftab=&amp;inputdef= |
''' params&amp;tt=&amp;amtlabel=&amp;dispamtlabel= (the type's row of BOS.TT) | default&amp;tt=&amp;col=&amp;default= |
''' codecheck&amp;code=&amp;sql=&amp;desc= | glsrc&amp;type= | datetype&amp;d= | editdata&amp;sql=&amp;elm=&amp;col=&amp;row=
''' </summary>
Public Class TRXPage
    Inherits SitePage

    ''' <summary>
    ''' Dispatches on the "do" field and answers each case as plain text. An unknown "do" gets a 400
    ''' that lists the accepted values.
    ''' </summary>
    Protected Overrides Sub Run()
        Response.ContentType = "text/plain; charset=utf-8"
        Select Case Field("do")
            Case "calcjs"
                Dim formula As String = Field("formula")
                ' Val turns a missing or non-numeric paramcnt into 0. The types are split on ",",
                ' so "N,I,P" gives three entries.
                Response.Write(TRX.TR1.Buildcalcjs(formula, Field("elm"), CShort(Val(Field("paramcnt"))), Split(Field("types"), ",")))
            Case "actb" : Response.Write(TRX.TR1.BuildActbVar(NewRS(), Field("target"), Field("reftab"), Field("qry"), Field("filter")))
            Case "actbstr" : Response.Write(TRX.TR1.BuildActbVarStr(Field("target"), Field("reftab"), Field("vals"), Field("texts")))
            ' The syntax is split on the two-character separator ",>", not on a lone comma, so
            ' "a,b,>c" gives "a,b" and "c".
            Case "searchbox" : Response.Write(TRX.TR1.BuildSearchbox(Field("elm"), Split(Field("syntax"), ",>"), Field("reftab"), Field("inputdef")))
            Case "params", "default"
                Dim tt As New BOSG.DBGet(NewRS(), 1)
                tt.Open("Select * From BOS.TT Where C=" & BOSL.databasesys.SQLCharConvert(Field("tt")))
                ' A type code with no row in BOS.TT answers 404 for both "params" and "default".
                If tt.EOF Then
                    Fail(404, "No transaction type " & Field("tt"))
                ElseIf Field("do") = "default" Then
                    Response.Write(TRX.TR1.GetRSValWithDefault(tt, Field("col"), Field("default")))
                Else
                    Dim names() As String = Nothing, waterlabels() As String = Nothing, defs() As String = Nothing, trdefs() As String = Nothing
                    TRX.TR1.parseparams(tt, names, waterlabels, defs, trdefs, Field("amtlabel"), Field("dispamtlabel"))
                    ' The reply has four lines separated by LF, each list joined with "^", for
                    ' example "paramNames=A^B".
                    Response.Write("paramNames=" & Join(names, "^") & vbLf & "waterlabels=" & Join(waterlabels, "^") & vbLf & "paramDefs=" & Join(defs, "^") & vbLf & "TrparamDefs=" & Join(trdefs, "^"))
                End If
            Case "codecheck"
                Dim errCode As String = ""
                ' The check fills errCode by reference. It is sent after "|", so the reply reads
                ' "result|errCode".
                Response.Write(TRX.TR1.ExtractcodePartCheck(NewRS(), Field("code"), Field("sql"), errCode, Field("desc")) & "|" & errCode)
            Case "glsrc"
                Dim isSrc As Boolean, isWater As Boolean
                TRX.TR1.DecideGLSrcWater(Field("type"), isSrc, isWater)
                Response.Write("GLSrc=" & isSrc & ";GLWater=" & isWater)
            Case "datetype"
                ' Both start at -1, and the reply shows -1 for any spec the call leaves as it is.
                Dim d1 As Short = -1, d2 As Short = -1
                TRX.TR1.decideDateType(Field("d"), d1, d2)
                Response.Write("date1Spec=" & d1 & ";date2Spec=" & d2)
            Case "editdata"
                Dim rs As ADODB.Recordset = NewRS()
                ' The statement goes through QryCheckRW before it is opened. An empty result
                ' answers 404.
                rs.Open(BOSL.localsetting.QryCheckRW(Field("sql")))
                If rs.EOF Then
                    Fail(404, "No rows")
                Else
                    ' The row goes through Val, as paramcnt does, so a missing row means row 0.
                    Response.Write(New TRX.TREditVal(rs).getEditData(Field("elm"), Field("col"), CShort(Val(Field("row")))))
                End If
            Case Else
                Fail(400, "do=calcjs|actb|actbstr|searchbox|params|default|codecheck|glsrc|datetype|editdata")
        End Select
    End Sub
End Class
