Imports System.Web
Imports System.Text
Imports RPT.RPT1
Imports RPTFuncs.Funcs
Imports BosBase.BUtils
Imports Trx.TR1
Imports BOSG
Imports BOSG.mdef
Imports BOSG.inputParser
Imports BOSL.localsetting
Imports ADODB

''' <summary>
''' Builds a report page from a template held in fields shared by every method, so the call order
''' matters. init1 reads the request. SetRS supplies the recordsets. init2 loads outPrn.
''' ProcessGeneralVars splits it into the form part (outPrn) and the body (SectionPrn).
''' ProcessFormInput renders the inputs. processVARIABLES runs the SQLVAR queries. mainSection
''' renders each [T]...[/T] table. The scratch fields i1, i2, i3, VAR and VAL are overwritten by
''' each parsing loop, so none of them holds a value across method calls.
''' </summary>
Public Class RPT2
#Region "STATIC CONSTANTS"
    ''' <summary>
    ''' "[@]" opens a common tag and "[/]" closes it. The same closing marker also ends the "[%]"
    ''' form input tags, so every "[@]" or "[%]" in a template needs a following "[/]".
    ''' </summary>
    Const sy_CommonTagStart = "[@]", sy_CommonTagEnd = "[/]"
    ''' <summary>
    ''' Markers around inline script blocks. ProcessGeneralVars splits the template after the last
    ''' closing marker, and the HTML branch of ProcessFormInput moves each block into one script
    ''' element.
    ''' </summary>
    Const sy_inlineJSStart = "<!--JS-->", sy_inlineJSEnd = "<!--/JS-->"
    ''' <summary>
    ''' Upper index of the per-section column arrays, so each of them has 101 slots, indexed 0 to
    ''' 100.
    ''' </summary>
    Const max_Section_Cols = 100
#End Region


#Region "PUBLIC VARS & METHODS1"
    ''' <summary>
    ''' errMsg is shared by the init, form, variable and section methods. Each of them returns it,
    ''' so a message set early stays visible to later calls. actb2sStore is passed to isInactb2 so
    ''' that an autocomplete list or search box for the same source is emitted only once per page.
    ''' </summary>
    Private errMsg, actb2sStore As String
    ''' <summary>
    ''' outPrn starts as the whole template; after ProcessGeneralVars it holds only the part up to
    ''' the form or script end marker. SectionPrn holds the rest, which mainSection consumes one [T]
    ''' block at a time.
    ''' </summary>
    Public outPrn, SectionPrn As String
    ''' <summary>
    ''' Set by init1 from the request's outputformat value: 2 and 3 mean Excel, 2 also keeps the
    ''' form header, and 4 means PDF.
    ''' </summary>
    Public isExcel, isPDF, isDebug, ExcelHdr As Boolean
    ''' <summary>
    ''' Filled from the Remarks column in init2 and passed to OpenCache when each section's data is
    ''' read.
    ''' </summary>
    Public SQLCachedExpiredSeconds As Integer
    Public rptid, rptTitle As String
    Public filterWait, useHeader As Boolean
    ''' <summary>
    ''' Expression evaluator shared by default-value evaluation, column formulas and the ~[...]
    ''' expressions between sections.
    ''' </summary>
    Private mEval As New ExprEval.Evaluator
    Private headerIncld, FooterIncld As String
    ''' <summary>
    ''' Holds the name and type of every form input. Its arr_store call returns False for a name
    ''' already stored, and both branches of ProcessFormInput treat that as a duplicate-variable
    ''' error.
    ''' </summary>
    Private inputStore As New arrStore
    ''' <summary>
    ''' Values keyed by name, filled from SQLVAR results and LINECNT counters. Hashtable.Add throws
    ''' on a key that already exists, so two SQLVAR fields with the same name raise an exception.
    ''' </summary>
    Private VARIABLES As New Hashtable
    Public isArrange_NXT_VERT As Boolean
    Public isLineIndexed As Boolean
    ''' <summary>
    ''' Position of the tag currently being parsed. It is shared between ProcessFormInput,
    ''' parseCUSTOMCOLS and mainSection.
    ''' </summary>
    Private ptn As Integer

    ''' <summary>
    ''' Section totals, indexed by section (0 to 10) and by column (0 to 100). processNormal and
    ''' processPivot write them; getRPTSumValue and the helper functions read them.
    ''' </summary>
    Private ValSums(10, max_Section_Cols) As Double
    ''' <summary>
    ''' Number of columns recorded for each section. getRPTSumValue uses it to address columns
    ''' counted from the end.
    ''' </summary>
    Private ValSumsColCount(max_Section_Cols) As Integer
    ''' <summary>
    ''' Passes the lookup to inputStore; the results come back through the ByRef arguments.
    ''' </summary>
    Public Sub getFormInputInfo(ByVal inputname As String, ByRef inputtype As String, ByRef tabname As String, ByRef actbqry As String, ByRef isRequired As Boolean, ByRef inputDesc As String) 'Public ADO Sub
        inputStore.arr_fetchType(inputname, inputtype, tabname, actbqry, isRequired, inputDesc)
    End Sub
    ''' <summary>
    ''' regionCnt and col are 1-based. With col = -1, the column is the stored count plus
    ''' ColCountRelative: if ValSumsColCount(1) = 5, then getRPTSumValue(2, -1, -1) reads ValSums(1,
    ''' 4). After a pivot section with 3 pivot columns, the count is 4, so (n, -1, 0) reads the
    ''' grand total. With col = 3 the call reads ValSums(regionCnt - 1, 2).
    ''' </summary>
    Public Function getRPTSumValue(ByVal regionCnt As Short, ByVal col As Short, ByVal ColCountRelative As Short) As Double
        If col = -1 Then
            Return ValSums(regionCnt - 1, ValSumsColCount(regionCnt - 1) + ColCountRelative)
        Else
            Return ValSums(regionCnt - 1, col - 1)
        End If
    End Function
    ''' <summary>
    ''' The Hashtable indexer returns Nothing for an unknown key instead of throwing.
    ''' </summary>
    Public Function getVARIABLES(ByVal VAR As String) As String
        Return VARIABLES(VAR)
    End Function

    ''' <summary>
    ''' Hands the evaluator, input store, variables and sums to the shared helper so the SQL text
    ''' can be filled from the current page state.
    ''' </summary>
    Public Sub fillSQLVAR(ByRef RS As ADODB.Recordset, ByRef tabSQL As String, ByRef ErrMsg As String)
        mFillSQLVAR(RS, tabSQL, ErrMsg, mEval, inputStore, VARIABLES, ValSums)
    End Sub

    ''' <summary>
    ''' Same pattern as fillSQLVAR: the shared helper receives the page state and may rewrite
    ''' SectionPrn through the ByRef argument.
    ''' </summary>
    Private Function ParseCCOL(ByRef RS As Recordset, ByRef SectionPrn As String) As String
        Return mParseCCOL(RS, SectionPrn, isExcel, mEval, inputStore, VARIABLES, ValSums)
    End Function


    Private Function ValReplace(ByVal VAR As String) As String
        Return mValReplace(VAR, VARIABLES, ValSums)
    End Function
    Private Function EvalVar(ByRef RS As ADODB.Recordset, ByRef VAR As String) As String
        Return mEvalVar(RS, VAR, mEval, VARIABLES, ValSums)
    End Function
#End Region

#Region "PRIVATE VARS"
    'Private simple vars
    Private i1, i2, i3, i4, i, j, k As Integer
    ''' <summary>
    ''' Scratch strings reused by every tag-parsing loop; a value is valid only within the loop that
    ''' set it.
    ''' </summary>
    Private VAR, VAL As String
    ''' <summary>
    ''' Parts of the tag being parsed, split on "[]" for form tags or on ",&gt;" for SQLVAR tags.
    ''' </summary>
    Private syntaxStr() As String 'Private multifunction vars
    ''' <summary>
    ''' ADO recordset used for permission checks, lookups and small queries. It is opened and closed
    ''' many times, so every Open must be preceded by a Close of the previous result, as the code
    ''' does after each use.
    ''' </summary>
    Private RS1 As ADODB.Recordset
    ''' <summary>
    ''' Reader that holds the main data of each table section; SetRS supplies it together with RS1.
    ''' </summary>
    Private RS As BOSG.DBReaderBase
    ''' <summary>
    ''' Reads through the HttpRequest indexer, which looks in the query string, form, cookies and
    ''' server variables. A missing key gives Nothing, which VB string comparison treats as equal to
    ''' "", so checks like Requesti(x) = "" cover both cases.
    ''' </summary>
    Private Function Requesti(ByRef str As String) As String
        Return HttpContext.Current.Request(str)
    End Function
    Private Function Sessioni(ByRef str As String) As String
        Return CStr(HttpContext.Current.Session(str))
    End Function
#End Region

#Region "Public Methods2"

    ''' <summary>
    ''' Must run before init2, which opens RS1 straight away.
    ''' </summary>
    Public Sub SetRS(ByRef RSADO As ADODB.Recordset, ByRef RSG As BOSG.DBReaderBase)
        RS1 = RSADO : RS = RSG
    End Sub
    ''' <summary>
    ''' After this call, any method that uses the evaluator, inputStore or VARIABLES would fail, so
    ''' it belongs at the end of the page.
    ''' </summary>
    Public Sub Destroyi()
        mEval = Nothing
        inputStore = Nothing
        VARIABLES = Nothing
    End Sub

    Private pagestartTicks As Long
    ''' <summary>
    ''' When checkLogin returns a target, errMsg becomes a redirect script; the flags below are
    ''' still set. An empty id sets errMsg to a marker string rather than to readable text.
    ''' </summary>
    Public Function init1() As String
        If checkLogin() <> "" Then
            errMsg = "<script language='javascript'>location.href='" & checkLogin() & "';</script>"
        End If
        isDebug = (Sessioni("debugmode") = "1")
        isExcel = Requesti("outputformat") = "2" Or Requesti("outputformat") = "3"
        ExcelHdr = (Requesti("outputformat") = "2")
        isPDF = (Requesti("outputformat") = "4")
        rptid = Requesti("id")
        If rptid = "" Then errMsg = "!#!"
        ' Single quotes in the id are turned into commas because init2 wraps rptid in quoted SQL
        ' literals. The start tick is taken only in debug mode, which is the only mode that uses
        ' dispPagetime.
        rptid = Replace(rptid, "'", ",") : If isDebug Then pagestartTicks = Now.Ticks
        Return errMsg
    End Function

    ''' <summary>
    ''' DateTime ticks are 100-nanosecond units, so dividing by 10,000 gives milliseconds: 2,500,000
    ''' ticks shows as 250 ms.
    ''' </summary>
    Public Function dispPagetime() As String
        Return "<br>Page process time: <b>" & ((Now.Ticks - pagestartTicks) / 10000) & " ms</b>"
    End Function

    ''' <summary>
    ''' Resolves the template in three permission steps. First a report-to-user-group link is
    ''' checked; failing that, a menu item that points at this report for one of the user's groups;
    ''' failing that, for ids starting with "RPT$", a transaction-type permission on record B in the
    ''' year table. Only when one of these succeeds is the template row loaded.
    ''' </summary>
    Public Function init2(ByVal exposedExpSeconds As Integer) As String
        With RS1
            .Open("Select rpttemps.N, FilterWait, Header, tempFile, headerIncld, footerIncld, isLineCnt, Remarks From MD.rpt2usergroup PT Inner Join MD.rpttemps On PT.R=rpttemps.I Inner Join MD.v_U2G U2G On PT.U = U2G.G Where U2G.U=" & Sessioni("U_ID") & " And rpttemps.C='" & rptid & "'")
            ' No group link was found, so the check falls back to a menu entry whose href matches
            ' this id, compared in upper case.
            If .EOF Then
                .Close()
                'testing accessing report via procedure, menu valid
                .Open("Select MenuItem.I From MD.MenuItem inner Join (Select menuitem From MD.MenuItem2UserGroup MI2 Inner Join MD.v_U2G U2G On MI2.UserGroup = U2G.G Where U2G.U=" & Sessioni("U_ID") & ") UPe On MenuItem.I=UPe.MenuItem Where Upper(menuhref)='../RPT/RPT.ASPX?ID=" & UCase(rptid) & "'")
                If .EOF Then
                    ' The prefix test is case-insensitive because both sides are upper-cased. The
                    ' table name is built from the DBYEAR session value.
                    If UCase(Left(rptid, 4)) = "RPT$" Then
                        .Close()
                        .Open("Select TT.I From T" & Sessioni("DBYEAR") & " TR Inner Join BOS.TT On TT=TT.I Inner Join MD.TT2UG On TT.I=TT2UG.TT Inner Join MD.v_U2G U2G On TT2UG.UG = U2G.G  Where TR.B=" & Val(Requesti("B")) & " And U2G.U=" & Sessioni("U_ID") & " And TT2UG.Op1 Is Not Null")
                    End If
                End If
                ' The menu or transaction check passed, so the template row is reloaded without
                ' the group join; RS1 must be closed before that.
                If .EOF Then
                    errMsg = "<p>No Permissions!"
                Else
                    .Close() : .Open("Select rpttemps.N, FilterWait, Header, tempFile, headerIncld, footerIncld, isLineCnt, Remarks From MD.rpttemps Where rpttemps.C='" & rptid & "'")
                    If .EOF Then errMsg = "<p>Wrong report ID!"
                End If
            End If
        End With
        ' useHeader needs a non-null Header column and no noheader request value. isLineIndexed is
        ' True when isLineCnt IS null, so a filled column hides the line-number cell.
        If errMsg = "" Then
            rptTitle = RS1(0).Value : useHeader = Not IsDBNull(RS1("Header").Value) And Requesti("noheader") = ""
            filterWait = Not IsDBNull(RS1("filterWait").Value)
            isLineIndexed = IsDBNull(RS1("isLineCnt").Value)
            ' The template is stored compressed in the database. When that column gives an empty
            ' string, the template is read from the RPT folder on disk instead.
            outPrn = AyDeCompress(StrNull(RS1("tempFile").Value))
            headerIncld = StrNull(RS1("HeaderIncld").Value) : FooterIncld = StrNull(RS1("FooterIncld").Value)
            SQLCachedExpiredSeconds = CDblNull(RS1("Remarks").Value)
            RS1.Close()
            If outPrn = "" Then
                Dim strFileName As String, mStreamReader As System.IO.StreamReader, bosrptfolder As String
                ' Path example: an id of SALES gives <application root>RPT\SALES.yrpt.
                bosrptfolder = HttpContext.Current.Request.ServerVariables("APPL_PHYSICAL_PATH") & "RPT\"
                strFileName = bosrptfolder & rptid & ".yrpt"
                Try
                    mStreamReader = New System.IO.StreamReader(strFileName)
                    outPrn = mStreamReader.ReadToEnd() : mStreamReader.Close() : mStreamReader = Nothing
                Catch ex As Exception
                    ' A failed read leaves outPrn empty, which becomes the not-found error; any
                    ' exception is absorbed here.
                    If outPrn = "" Then errMsg = "<p>Report File template " & rptid & " was not found on disk/database!"
                End Try
            End If
            ' Header and footer templates are looked up by code, case-insensitively, and are
            ' skipped for Excel output. When a code is not found, a visible notice is written into
            ' the page instead.
            If headerIncld <> "" AndAlso Not isExcel Then
                RS1.Open("Select tempfile From MD.RptTemps Where Upper(C)='" & UCase(headerIncld) & "'")
                If Not RS1.EOF Then
                    outPrn = AyDeCompress(StrNull(RS1(0).Value)) & outPrn
                Else
                    outPrn = headerIncld & " spec file is not found!<p>" & outPrn
                End If
                RS1.Close()
            End If
            If FooterIncld <> "" AndAlso Not isExcel Then
                RS1.Open("Select tempfile From MD.RptTemps Where Upper(C)='" & UCase(FooterIncld) & "'")
                If Not RS1.EOF Then
                    outPrn = outPrn & AyDeCompress(StrNull(RS1(0).Value))
                Else
                    outPrn = outPrn & "<p>" & FooterIncld & " spec file is not found!"
                End If
                RS1.Close()
            End If
            ' Only the first #INCLUDE=name# tag is expanded, but Replace swaps every identical
            ' copy of it. For "#INCLUDE=ABC#" at position 1: "#INCLUDE=" is 9 characters, so the
            ' name starts at 10, the closing "#" is found at 13, and the name is Mid(10, 3) =
            ' "ABC".
            i1 = InStr(outPrn, "#INCLUDE=")
            If i1 > 0 Then
                i2 = InStr(i1 + 10, outPrn, "#")
                outPrn = Replace(outPrn, Mid(outPrn, i1, i2 - i1 + 1), AyDeCompress(GetSQLVal(RS1, "Select tempFile From MD.rpttemps Where C='" & Mid(outPrn, i1 + 9, i2 - i1 - 9) & "'")))
            End If
            ' "<!--RPTTITLE" is 12 characters long. The title is everything from there up to the
            ' next "-->", including any leading space, and the comment itself stays in outPrn.
            i1 = InStr(outPrn, "<!--RPTTITLE")
            If i1 > 0 Then
                i2 = InStr(i1 + 12, outPrn, "-->")
                rptTitle = Mid(outPrn, i1 + 12, i2 - i1 - 12)
            End If
        End If
        ' Language substitution runs on outPrn whether or not an error was set above.
        LanIDReplace(outPrn, False)
        exposedExpSeconds = SQLCachedExpiredSeconds
        Return errMsg
    End Function
    ''' <summary>
    ''' Each [@]NAME[/] tag is replaced by a value. The names PRINTTIME, PRINTYEAR, PRINTMONTH and
    ''' PRINTDAY are matched case-insensitively; any other name is evaluated against RS1. The search
    ''' restarts at the same position because the replacement changes the text there, so a value
    ''' that itself contains "[@]" is parsed again.
    ''' </summary>
    Public Sub ProcessGeneralVars()
        i1 = InStr(outPrn, sy_CommonTagStart) : i3 = Len(sy_CommonTagStart)
        While i1 > 0
            i2 = InStr(i1 + i3, outPrn, sy_CommonTagEnd)
            VAR = Mid(outPrn, i1 + i3, i2 - i1 - i3) : VAL = ""
            Select Case UCase(VAR)
                Case "PRINTTIME" : VAL = AyTime()
                Case "PRINTYEAR" : VAL = Year(Today)
                Case "PRINTMONTH" : VAL = Month(Today)
                Case "PRINTDAY" : VAL = Day(Today)
                Case Else : VAL = EvalVar(RS1, VAR)
            End Select
            outPrn = Replace(outPrn, sy_CommonTagStart & VAR & sy_CommonTagEnd, VAL)
            i1 = InStr(i1, outPrn, sy_CommonTagStart)
        End While
        'build SectionPrn section if it is not in outPrn anyway
        i1 = InStrRev(outPrn, sy_inlineJSEnd) : i2 = Len(sy_inlineJSEnd)
        If i1 = 0 Then i1 = InStr(1, outPrn, "[/FORM]", CompareMethod.Text) : i2 = Len("[/FORM]")
        If i1 > 0 Then SectionPrn = Right(outPrn, Len(outPrn) - i1 - i2 + 1) : outPrn = Left(outPrn, i1 + i2 - 1)
    End Sub


    ''' <summary>
    ''' Replaces every [%] form tag. For Excel, each tag becomes plain text showing the submitted
    ''' choice and the form markup is removed. For HTML, each tag becomes a control filled from the
    ''' request, the session or its default. The HTML branch also collects input names, types and
    ''' inline scripts into outJSHTML.
    ''' </summary>
    Public Function ProcessFormInput(ByRef outJSHTML As StringBuilder, ByRef startJs As String) As String
        Dim k, actbSubJS, actbFieldName, ttMode, RetFunc, topMost As String, startJsbrowser As Boolean
        If isExcel Then

            ' A tag has the form [%]type[]name[]default[]flags[]p4[]p5...[/], and the parts are
            ' addressed by position in syntaxStr.
            ptn = InStr(outPrn, "[%]")
            While (ptn > 0)
                i2 = InStr(ptn + 3, outPrn, sy_CommonTagEnd)
                VAR = Mid(outPrn, ptn + 3, i2 - ptn - 3) : VAL = ""
                'syntaxStr o day gom (0)type[](1)var name[](2)default value[](3)0-Not save a session <> 0-Save session[](4)Special parameter[](5)Set-link-related[](6)CName[][](7)submmit act[](8)dataset[](9)Ensure unique
                syntaxStr = Split(VAR, "[]")
                ' In this branch the name keeps its original case, unlike the HTML branch, which
                ' upper-cases it.
                k = syntaxStr(1)
                actbFieldName = CType(HttpContext.Current.Server.UrlDecode(HttpContext.Current.Request(k)), String)
                actbSubJS = ""
                Select Case syntaxStr(0)
                    Case "J"
                        actbSubJS = syntaxStr(5) : RetFunc = iifarr(syntaxStr, 9) : VAL = actbFieldName
                    Case ">"
                        actbSubJS = syntaxStr(5) : RetFunc = iifarr(syntaxStr, 12) : VAL = actbFieldName
                    Case "~" '/returns : ~[1;;1;;;AMDT;;SELECT I,TRIM(C),N FROM OM.PHASE;;;1]
                        ' The submitted code is looked up in two parallel lists split on "||": the
                        ' codes in part 4 and their labels in part 5.
                        VAL = getInConstantArr(actbFieldName, Split(syntaxStr(4), "||"), Split(syntaxStr(5), "||"))
                    Case "&", "_" '/returns : ~[1;;1;;;AMDT;;SELECT I,TRIM(C),N FROM OM.PHASE;;;1]
                        actbSubJS = syntaxStr(5)
                        ' Part 5 names the table. Doubling single quotes keeps the submitted id
                        ' inside its SQL literal.
                        If actbFieldName <> "" Then VAL = GetSQLVal(RS1, inputParser.parseQry("Select C + ' - ' + N From " & actbSubJS & " Where I='" & Replace(actbFieldName, "'", "''") & "'"))
                    Case "!"
                        ' A checkbox shows "[Choose]" only when the submitted value equals the
                        ' default in part 2; otherwise it stays blank.
                        If actbFieldName = syntaxStr(2) Then VAL = "[Choose]"
                    Case ":"
                        VAL = "Choose " & getInConstantArr(actbFieldName, Split(syntaxStr(4), "||"), Split(syntaxStr(5), "||"))
                    Case "M"
                        actbSubJS = syntaxStr(5)
                        If actbFieldName <> "" Then
                            ' A comma list is turned into a quoted IN list: "a,b" becomes
                            ' ('a','b'). The matching names are joined with <br>.
                            RS1.Open("Select N From " & actbSubJS & " Where I In ('" & Replace(Replace(actbFieldName, "'", "''"), ",", "','") & "')")
                            While Not RS1.EOF : VAL = VAL & RS1(0).Value & "<br>" : RS1.MoveNext() : End While : RS1.Close()
                        End If
                    Case "MDIV"
                        actbSubJS = syntaxStr(5)
                        If actbFieldName <> "" Then
                            ' Same as "M", but the submitted values are matched against column C
                            ' instead of I.
                            RS1.Open("Select N From " & actbSubJS & " Where C In ('" & Replace(Replace(actbFieldName, "'", "''"), ",", "','") & "')")
                            While Not RS1.EOF : VAL = VAL & RS1(0).Value & "<br>" : RS1.MoveNext() : End While : RS1.Close()
                        End If
                    Case Else : VAL = actbFieldName
                End Select
                ' Registering the name also rejects duplicates. A second tag with the same name
                ' stops the loop with an error, leaving later tags unreplaced.
                If Not inputStore.arr_store(k, syntaxStr(0), actbSubJS, RetFunc, False, "") Then errMsg = "Variable " & k & " duplicated" : Exit While
                outPrn = Replace(outPrn, "[%]" & VAR & sy_CommonTagEnd, VAL)
                ptn = InStr(ptn + 3, outPrn, "[%]")
            End While
            ' With ExcelHdr, only the form markers are removed. Otherwise everything up to the
            ' first "<Table>" after "[/FORM]" is dropped, or up to the end of "[/FORM]" when no
            ' table follows. For example, "[/FORM]" at 200 with no table keeps the text from
            ' position 207 on.
            outPrn = Replace(outPrn, "[FORM]", "") : outPrn = Replace(outPrn, "[FORMCTRL]", "")
            If ExcelHdr Then
                outPrn = Replace(outPrn, "[/FORM]", "")
            Else
                i1 = InStr(outPrn, "[/FORM]") : i2 = InStr(i1 + 7, outPrn, "<Table>", CompareMethod.Text)
                If i2 <= 0 Then i2 = i1 + 7
                outPrn = Right(outPrn, Len(outPrn) - i2 + 1)
            End If
        Else
            ' HTML branch: each tag becomes a control wrapped in a span, and the form, print
            ' controls and script arrays are added after the loop.
            Dim pCnt As Integer, fieldVal As String
            Dim valtoSaveInput As Boolean, ValName, nextFocus, ctxt As String
            Dim IsHiddenCtrl As Boolean

            ptn = InStr(outPrn, "[%]")
            While (ptn > 0)
                i2 = InStr(ptn + 3, outPrn, sy_CommonTagEnd)
                VAR = Mid(outPrn, ptn + 3, i2 - ptn - 3)
                'syntaxStr o day gom (0)type[](1)var name[](2)default value[](3)0-Not save a session <> 0-Save session[](4)Special parameter[](5)Set-link-related[](6)CName[][](7)submmit act[](8)dataset[](9)Ensure unique
                syntaxStr = Split(VAR, "[]")
                pCnt = UBound(syntaxStr)
                ' The upper-cased name is used as the request key, the session key and the control
                ' name.
                k = UCase(syntaxStr(1))
                ' Flag part 3: "1" saves the value in the session, "10" marks the input hidden,
                ' "11" does both, and any other value does neither.
                If pCnt >= 3 Then
                    valtoSaveInput = (syntaxStr(3) = "1") Or (syntaxStr(3) = "11") 'further down, check if this var is also a formison stored var
                    IsHiddenCtrl = (syntaxStr(3) = "10") Or (syntaxStr(3) = "11")
                Else : valtoSaveInput = False : IsHiddenCtrl = False
                End If
                ValName = ""

                ' For hidden, "J" and ">" inputs, the nearest <!--NAME-->...<!--/NAME--> block
                ' before the tag is captured. The captured text runs from the opening comment up
                ' to just before the closing one and is stored with the input.
                If IsHiddenCtrl OrElse syntaxStr(0) = "J" OrElse syntaxStr(0) = ">" Then
                    i2 = InStrRev(outPrn, "<!--" & k & "-->", ptn - 1)
                    If i2 > 0 Then
                        i3 = InStr(i2 + 1, outPrn, "<!--/" & k & "-->")
                        If i3 > 0 Then ValName = Mid(outPrn, i2, i3 - i2)
                    End If
                End If

                ' On the first visit, with no value and no formison, a saved session value is
                ' preferred, then the default in part 2, evaluated as an expression. After a
                ' submit, the URL-decoded request value is used and, when flagged, written back to
                ' the session.
                If Requesti(k) = "" AndAlso Requesti("formison") <> "1" Then 'skip putting collected values when both conditions met.
                    If valtoSaveInput And Sessioni(k) <> "" Then
                        fieldVal = Sessioni(k)
                    ElseIf pCnt >= 2 Then
                        fieldVal = syntaxStr(2) : fieldVal = EvalVar(RS1, fieldVal)
                    End If
                Else
                    fieldVal = CType(HttpContext.Current.Server.UrlDecode(HttpContext.Current.Request(k)), String)
                    If valtoSaveInput Then HttpContext.Current.Session(k) = fieldVal
                End If

                actbSubJS = ""
                Select Case syntaxStr(0)
                    Case "D"
                        ' "@" means today, and "@n" means today plus n days: "@-7" gives the date
                        ' a week ago. The first line turns a bare "@" into a date, so the second
                        ' line does not see it.
                        If fieldVal = "@" Then fieldVal = AyDate()
                        If Left(fieldVal, 1) = "@" Then fieldVal = AyDate(DateAdd("d", CInt(Right(fieldVal, Len(fieldVal) - 1)), Today))
                        VAL = UIDate(k, fieldVal, FocusAfter(k), "nextfocus(\'" & k & "\')")
                    Case "O"
                        ' Any value starting with "@" becomes today at 23:59, so a date-time range
                        ' can end at the close of the day.
                        If Left(fieldVal, 1) = "@" Then fieldVal = AyDate() & " 23:59"
                        VAL = UIDateTime(k, fieldVal, FocusAfter(k), "nextfocus(\'" & k & "\')")
                    Case "T"
                        VAL = UITime(k, fieldVal, FocusAfter(k), "nextfocus(\'" & k & "\')")
                    Case "N"
                        ' Part 4 gives the number of decimals used when the value is redisplayed
                        ' after removing number separators.
                        VAL = UINumeric(k, InputFN(RemNumSepr(fieldVal), syntaxStr(4)), FocusAfter(k) & " size=16 maxlength=12", "")
                    Case "I"
                        VAL = "<input name=""" & k & """ " & FocusAfter(k) & " value='" & InputFN(RemNumSepr(fieldVal), 0) & "' size=7 maxlength=10 onChange='this.value=insertSepr(this.value)'>"
                    Case "P"
                        VAL = "<input name=""" & k & """ " & FocusAfter(k) & " value='" & HttpUtility.HtmlAttributeEncode(fieldVal) & "' size=7 maxlength=5>%"
                    Case "."
                        ' Parts 4 and 5 give the box size and maximum length.
                        VAL = "<input name=""" & k & """ " & FocusAfter(k) & " value='" & HttpUtility.HtmlAttributeEncode(fieldVal) & "' size=" & syntaxStr(4) & " maxlength=" & syntaxStr(5) & ">"
                    Case "!"
                        VAL = UICheckBox("", k, "1", fieldVal, FocusAfter(k))
                    Case ":"
                        VAL = UIRadio(syntaxStr(5), k, syntaxStr(4), fieldVal, FocusAfter(k))
                    Case "~"
                        ' Parts 4 and 5 are the value list and label list of the select.
                        ' BuildFilterFunction is given the tag parts, and the resulting topMost is
                        ' passed to the control.
                        BuildFilterFunction(k, syntaxStr, pCnt, max_Section_Cols, 6, topMost, startJs)
                        VAL = UISelectStr(k, syntaxStr(4), syntaxStr(5), fieldVal, FocusAfter(k), topMost)
                    Case "_"
                        actbSubJS = syntaxStr(5) : actbFieldName = syntaxStr(4)
                        If actbFieldName = "" Then
                            ' With no query in part 4, a tree query over the table named in part 5
                            ' is used: id, code, name and parent, ordered by code.
                            actbFieldName = "Select I, C As CCol, N, Parent From " & actbSubJS & " Order By C"
                        End If
                        BuildFilterFunction(k, syntaxStr, pCnt, 5, 6, topMost, startJs)
                        VAL = UITree(k, RS1, inputParser.parseQry(actbFieldName), fieldVal, "", FocusAfter(k), topMost)
                    Case "&"
                        actbSubJS = syntaxStr(5) : actbFieldName = syntaxStr(4)
                        If actbFieldName = "" Then
                            actbFieldName = "Select I, C + ' - ' + N From " & actbSubJS & " Order By C"
                        End If
                        BuildFilterFunction(k, syntaxStr, pCnt, 5, 6, topMost, startJs)
                        VAL = UISelect(k, RS1, inputParser.parseQry(actbFieldName), fieldVal, iifarr(syntaxStr, 8), iifarri(syntaxStr, 9), FocusAfter(k), topMost)
                    Case "M"
                        actbSubJS = syntaxStr(5) : actbFieldName = syntaxStr(4)
                        If actbFieldName = "" Then
                            actbFieldName = "Select I, C + ' - ' + N From " & actbSubJS & " Order By C"
                        End If
                        VAL = UIMultipleSelect(k, RS1, inputParser.parseQry(actbFieldName), fieldVal, "", "")
                    Case "MDIV"
                        actbSubJS = syntaxStr(5) : actbFieldName = syntaxStr(4)
                        If actbFieldName = "" Then
                            actbFieldName = "Select C, C + ' - ' + N From " & actbSubJS & " Order By C"
                        End If
                        topMost = iifarr(syntaxStr, 7) : nextFocus = iifarr(syntaxStr, 8)
                        ' Parts 7 and 8 set the two sizes, each 360 when empty, and part 9 equal
                        ' to "1" turns on the last option of uidd.
                        VAL = uidd(k, RS1, inputParser.parseQry(actbFieldName), fieldVal, iifarr(syntaxStr, 6) & " onKeypress=""cnextfocus(event, '" & k & "')""", IIf(topMost = "", 360, topMost), IIf(nextFocus = "", 360, nextFocus), iifarr(syntaxStr, 9) = "1")
                    Case "J"
                        ' The autocomplete list for the source in part 5 is built from the query
                        ' in part 4 only the first time that source appears on the page. The width
                        ' comes from part 8, or 40 when empty.
                        actbFieldName = syntaxStr(4) : actbSubJS = syntaxStr(5) : ttMode = "actb" & actbSubJS
                        If Not isInactb2(ttMode, actb2sStore) Then outJSHTML.Append(BuildActbVar(RS1, "actb", actbSubJS, inputParser.parseQry(actbFieldName), ""))
                        ctxt = iifarr(syntaxStr, 8) : If ctxt = "" Then ctxt = 40
                        RetFunc = iifarr(syntaxStr, 9)
                        BuildFilterFunction(k, syntaxStr, pCnt, 5, 6, topMost, startJs)
                        ' Quotes are stripped from topMost and it is placed before the nextfocus
                        ' call inside the double-quoted script argument.
                        If topMost <> "" Then topMost = Replace(topMost, """", "") & ";"
                        VAL = "<input name='" & k & "' autocomplete=""off"" size=" & ctxt & " value=""" & fieldVal & """" & FocusAfter(k) & "><img src='../img/Icon_Select.gif' class='imggo' onClick=""actbinvoke(_" & k & "actb);""><script language='javascript'>var _" & k & "actb = new actb(document.bosfrm." & k & ", actb" & Replace(actbSubJS, ".", "") & "_text, """ & topMost & "nextfocus('" & k & "')"");</script>"
                    Case ">"
                        ' Builds a ",>"-joined parameter list for the search box: type, 0, part 4,
                        ' part 2, part 5, parts 6 and 7, the page in part 8 (or the default search
                        ' page), then parts 9 to 11 as far as they exist. For pCnt = 10 the loop
                        ' adds parts 9 and 10.
                        topMost = syntaxStr(0) & ",>0,>" & syntaxStr(4) & ",>" & syntaxStr(2) & ",>" & syntaxStr(5)
                        topMost = topMost & ",>" & iifarr(syntaxStr, 6) & ",>" & iifarr(syntaxStr, 7)
                        actbSubJS = iifarr(syntaxStr, 8) : If actbSubJS = "" Then actbSubJS = "../Basetabs/ajSearchFrm.aspx"
                        topMost = topMost & ",>" & actbSubJS
                        For i = 9 To IIf(pCnt < 11, pCnt, 11)
                            topMost = topMost & ",>" & syntaxStr(i)
                        Next
                        actbSubJS = syntaxStr(5)
                        actbFieldName = "s_" & actbSubJS
                        ' The search box script is emitted once per source. startJsbrowser makes
                        ' the search script and pop-up container get appended after the loop.
                        If Not isInactb2(actbFieldName, actb2sStore) Then outJSHTML.Append(BuildSearchbox("", Split(topMost, ",>"), actbSubJS, topMost)) : startJsbrowser = True
                        ' Dots become underscores so the source can be part of the sbc__ and sb__
                        ' function names. The width is part 11 when present and non-empty,
                        ' otherwise 40.
                        ttMode = Replace(actbSubJS, ".", "_") : RetFunc = iifarr(syntaxStr, 12) : If pCnt > 10 Then topMost = IIf(syntaxStr(11) = "", 40, syntaxStr(11)) Else topMost = 40
                        VAL = "<input name='" & k & "' size=" & topMost & " onKeypress=""sbc__" & ttMode & "(event,'" & k & "','nextfocus(\'" & k & "\')');"" value=""" & fieldVal & """ autocomplete=""off""><img src='../img/browse1.gif' class='imggo' onClick=""sb__" & ttMode & "('" & k & "','nextfocus(\'" & k & "\')');"">"
                    Case "$"
                        VAL = "<input name='" & k & "' type='hidden' value=""" & HttpUtility.HtmlAttributeEncode(fieldVal) & """>"
                End Select
                If Not inputStore.arr_store(k, syntaxStr(0), actbSubJS, RetFunc, IsHiddenCtrl, ValName) Then errMsg = "Variable " & k & " duplicated" : Exit While
                ' Only the first text-compare match of the tag is replaced, and it is wrapped in a
                ' span with id i_NAME.
                outPrn = Replace(outPrn, "[%]" & VAR & sy_CommonTagEnd, "<span id='i_" & k & "'>" & VAL & "</span>", , 1, CompareMethod.Text)
                ptn = InStr(ptn + 3, outPrn, "[%]")
            End While
            ' The form carries the report id and, when present, DBLINK as hidden fields so the
            ' next submit reaches the same report.
            outPrn = Replace(outPrn, "[FORM]", "<form name='bosfrm' onsubmit='return false'>" & inputHiddenStr("id") & IIf(Requesti("DBLINK") <> "", inputHiddenStr("DBLINK"), ""), , 1, CompareMethod.Text)
            ' If the template has no [FORMCTRL], the output-format selector and buttons are placed
            ' just before the form end.
            If InStr(outPrn, "[FORMCTRL]") = 0 Then
                outPrn = Replace(outPrn, "[/FORM]", "[FORMCTRL][/FORM]")
            End If
            ' The close button is shown only without the page header. Both close and print use the
            ' followupjs request value as their script when it is present.
            outPrn = Replace(outPrn, "[FORMCTRL]", "<span id='printctrl'><select name='outputformat'><option value='1'>HTML<option value='2'>Excel full<option value='3'>Excel less form<option value='4'>PDF</select><input type='button' value='' id='goimg' style='display:none'><img src='../img/go.gif' class='imggo' onClick='rptgo()' Title='Ctrl-Enter'>" & IIf(useHeader, "", " &nbsp; <img id='closebtn' src='../img/closeW.gif' class='imggo' onClick='" & IIf(Requesti("followupjs") <> "", Requesti("followupjs"), "window.close()") & "'>") & " &nbsp; &nbsp; <span id='printbtn' style='display:none'><img src='../img/Print2.gif' class='imggo' onClick=""myPrint('" & IIf(Requesti("followupjs") <> "", Requesti("followupjs"), "") & "')"">" & IIf(Requesti("followupjs") = "", "<input type='checkbox' id='closeafterprint' style='border:;background:'>Close after print", "") & "</span>" & "</span>", , 1, CompareMethod.Text)
            ' formison = 1 is what marks a submitted form for the value resolution above, for
            ' processVARIABLES and for the filterWait check in mainSection.
            outPrn = Replace(outPrn, "[/FORM]", inputHiddenStr("noheader") & "<input type='hidden' name='formison' value='1'></form>", , 1, CompareMethod.Text)
            'insert pop-up containers
            If startJsbrowser Then
                outJSHTML.Append("<script language=""javascript"" src=""../Include/ajSearch.js""></script><div class='browsebox' id='_browseprd' onkeydown='escbrowsebox(event);'><div class='browseboxhdr' align=right id='_browseprdhdr'></div><div class='browseboxcontent' id='_prdcontent' onkeydown='selhrefkeypress(event)'></div></div>")
            End If
            ' Writes two JavaScript arrays of the stored input names and types, comma-separated
            ' with no trailing comma: three inputs A, B, C give ['A','B','C'], and none gives [].
            outJSHTML.Append("<script language='javascript'>var jsdbcols = [")
            For i = 0 To inputStore.arrCnt - 2
                outJSHTML.Append("'" & inputStore.inputnames(i) & "',")
            Next : If inputStore.arrCnt - 1 >= 0 Then outJSHTML.Append("'" & inputStore.inputnames(inputStore.arrCnt - 1) & "'")
            outJSHTML.Append("];") : outJSHTML.Append("var jsdbtypes = [")
            For i = 0 To inputStore.arrCnt - 2
                outJSHTML.Append("'" & inputStore.inputTypes(i) & "',")
            Next : If inputStore.arrCnt - 1 >= 0 Then outJSHTML.Append("'" & inputStore.inputTypes(inputStore.arrCnt - 1) & "'")
            outJSHTML.Append("];</script>")
            'shift any common javascript func to the bottom of the form
            outJSHTML.Append("<script language='javascript'>")
            ' Each inline script block is cut out of outPrn and its inner code appended to one
            ' script element after the form. The search restarts at the same position because the
            ' block was removed.
            i1 = InStr(1, outPrn, sy_inlineJSStart, CompareMethod.Text)
            While i1 > 0
                i2 = InStr(i1 + 8, outPrn, sy_inlineJSEnd, CompareMethod.Text)
                VAR = Mid(outPrn, i1, i2 - i1 + Len(sy_inlineJSEnd))
                outPrn = Replace(outPrn, VAR, "")
                If Not isExcel Then outJSHTML.Append(Mid(VAR, Len(sy_inlineJSStart) + 1, Len(VAR) - Len(sy_inlineJSStart) - Len(sy_inlineJSEnd)))
                i1 = InStr(i1, outPrn, sy_inlineJSStart, CompareMethod.Text)
            End While
            outJSHTML.Append("</script>") 'build necessary js functions for each page
        End If
        Return errMsg
    End Function
    Private Sub processVARReplace(ByRef Prn As String)
        i1 = InStr(Prn, "@VAR")
        While i1 > 0
            i2 = InStr(i1 + 4, Prn, "/VAR")
            VAR = Mid(Prn, i1 + 4, i2 - i1 - 4)
            Prn = Replace(Prn, "@VAR" & VAR & "/VAR", VARIABLES(VAR))
            i1 = InStr(i1 + 4, Prn, "@VAR")
        End While
    End Sub

    Public Function processVARIABLES() As String
        'sectionprn= stuff between [T] and [/T]======================
        Dim FD(), tempStr As String, fTypes() As String
        Dim Processing_FSubSectSQL As Boolean
        If Not filterWait Or Requesti("formison") <> "" Then
            i1 = InStr(SectionPrn, "[SQLVAR]")
            ' Both statements belong to the single-line If. Tokens are taken from outPrn only when
            ' SectionPrn has none, and then only outPrn is scanned.
            If i1 = 0 Then i1 = InStr(outPrn, "[SQLVAR]") : Processing_FSubSectSQL = True 'sectionprn= stuff between [T] and [/T] 
            While i1 > 0
                If Processing_FSubSectSQL Then
                    tempStr = ExtractToken(outPrn, "SQLVAR") : syntaxStr = Split(tempStr, ",>")
                    outPrn = Replace(outPrn, "[SQLVAR]" & tempStr & "[/SQLVAR]", "")
                    i1 = InStr(i1 + 2, outPrn, "[SQLVAR]")
                Else
                    tempStr = ExtractToken(SectionPrn, "SQLVAR")
                    syntaxStr = Split(tempStr, ",>")
                    SectionPrn = Replace(SectionPrn, "[SQLVAR]" & tempStr & "[/SQLVAR]", "")
                    i1 = InStr(i1 + 2, SectionPrn, "[SQLVAR]")
                End If
                ' Example token "A,B,>Select x, y From t,>N,D": the names are A and B, and the
                ' optional third part gives their formats (N and D) by position.
                FD = Split(syntaxStr(0), ",")
                If UBound(syntaxStr) > 1 Then fTypes = Split(syntaxStr(2), ",")
                ' When fillSQLVAR sets errMsg, that token's query is skipped, but the loop goes on
                ' with the next token.
                BuildSQLPart(RS1, syntaxStr(1))
                fillSQLVAR(RS1, syntaxStr(1), errMsg)
                If errMsg = "" Then
                    RS1.Open(PreParseQry(syntaxStr(1)))
                    For i2 = 0 To UBound(FD) '2nd loop trough filtercol
                        ' A missing row or a null column stores "0". Formatting by D, O or N
                        ' applies only to real values.
                        tempStr = "0"
                        If Not RS1.EOF AndAlso Not IsDBNull(RS1(i2).Value) Then
                            tempStr = RS1(i2).Value
                            If UBound(syntaxStr) > 1 Then
                                Select Case fTypes(i2)
                                    Case "D" : tempStr = DateStrVN(tempStr)
                                    Case "O" : tempStr = DateTimeStrVN(tempStr)
                                    Case "N" : tempStr = FMN(CDbl(tempStr), 0)
                                End Select
                            End If
                        End If
                        LanIDReplace(tempStr, True)
                        VARIABLES.Add(FD(i2), tempStr)
                    Next : RS1.Close()
                End If
                'sectionprn= stuff between [T] and [/T]======================
            End While : processVARReplace(SectionPrn)
        End If
        Return errMsg
    End Function

    ''' <summary>
    ''' Reads the format tokens of one section. [F] gives the display type per column and [F1]/[F2]
    ''' their arguments; [COLCALC] tokens give per-column calculations. [SUMREQ], [SUMCOLSPAN] and
    ''' [FINALSUM] control the subtotals and the final total, and the results come back through the
    ''' ByRef arguments.
    ''' </summary>
    Public Sub readFormats(ByRef srow As String, ByRef ColCalcF() As String, ByRef ColCalcF1() As String, ByRef ColCalcF2() As String, ByRef DataF() As String, ByRef DataF1() As String, ByRef DataF2() As String, ByRef SumReqSyntax() As String, ByRef SumReq() As Integer, ByRef sumLevel As Integer, ByRef sumColSpan As Integer, ByRef finalNotGo As Boolean, ByRef IgnoredColNo As Integer)
        finalNotGo = False : IgnoredColNo = 0
        DataF = Split(ExtractToken(srow, "F"), "^")
        DataF1 = Split(ExtractToken(srow, "F1"), "^")
        DataF2 = Split(ExtractToken(srow, "F2"), "^")
        If InStr(srow, "[COLCALC]") > 0 Then
            ColCalcF = Split(ExtractToken(srow, "COLCALC"), "^")
            ColCalcF1 = Split(ExtractToken(srow, "COLCALC1"), "^")
            ColCalcF2 = Split(ExtractToken(srow, "COLCALC2"), "^")
        Else
            ' Without [COLCALC], the calculation list gets one empty slot per data column, so the
            ' loop below can fill in defaults.
            ReDim ColCalcF(UBound(DataF))
        End If
        For i = 0 To UBound(DataF)
            If ColCalcF(i) = "" Then
                ' Columns displayed as any numeric type get the calculation "N", so their values
                ' are parsed and can be summed.
                If SetORIndex(DataF(i), "I", "IS", "N", "NS", "NT", "NX") >= 0 Then ColCalcF(i) = "N"
            End If
        Next
        ' F1 and F2 are padded to the length of [F], with empty entries defaulting to "0" and "1",
        ' so every data column has both arguments.
        If UBound(DataF1) < UBound(DataF) Then ReDim Preserve DataF1(UBound(DataF))
        For i = 0 To UBound(DataF1)
            If DataF1(i) = "" Then DataF1(i) = "0"
        Next
        If UBound(DataF2) < UBound(DataF) Then ReDim Preserve DataF2(UBound(DataF))
        For i = 0 To UBound(DataF2)
            If DataF2(i) = "" Then DataF2(i) = "1"
        Next

        ' [SUMREQ]0^1[/SUMREQ] gives SumReq = {0, 1} and sumLevel = 1; without the token, sumLevel
        ' is -1 and subtotals are off.
        sumLevel = -1 : i1 = InStr(srow, "[SUMREQ]")
        If i1 > 0 Then
            i2 = InStr(i1 + 8, srow, "[/SUMREQ]")
            SumReqSyntax = Split(Mid(srow, i1 + 8, i2 - i1 - 8), "^")
            sumLevel = UBound(SumReqSyntax) : ReDim SumReq(sumLevel)
            For i3 = 0 To sumLevel : SumReq(i3) = SumReqSyntax(i3) : Next
        End If
        ' Each "-" (hidden) column lowers IgnoredColNo by one, so two hidden columns give -2,
        ' which shrinks the total label's colspan. Without [SUMCOLSPAN], sumColSpan is -1 and no
        ' total row is written.
        If InStr(srow, "[SUMCOLSPAN]") > 0 Then
            sumColSpan = ExtractToken(srow, "SUMCOLSPAN")
            For i = 0 To UBound(DataF) : If DataF(i) = "-" Then IgnoredColNo = IgnoredColNo - 1
            Next
        Else : sumColSpan = -1
        End If
        ' Only the exact upper-case text FALSE suppresses the final total row.
        If InStr(srow, "[FINALSUM]") > 0 Then finalNotGo = ExtractToken(srow, "FINALSUM") = "FALSE"
    End Sub
    Private Sub readSQL(ByRef srow As String, ByRef tabSQL As String)
        Dim p1, p2 As Integer
        tabSQL = ExtractToken(srow, "SQL") : BuildSQLPart(RS1, tabSQL)
        p1 = InStr(tabSQL, "(%")
        While p1 > 0
            p2 = InStr(p1 + 1, tabSQL, ")") : VAR = Mid(tabSQL, p1 + 2, p2 - p1 - 2)
            tabSQL = Replace(tabSQL, "(%" & VAR & ")", SQLPartBuilder(RS1, VAR))
            p1 = InStr(p1 + 2, tabSQL, "(%")
        End While : processVARReplace(tabSQL)
    End Sub

    ''' <summary>
    ''' When the section text contains a CUSTOMERCOLS comment, the custom columns are parsed first.
    ''' The comment, from "&lt;!--CUSTOMERCOLS" through its "--&gt;", is then cut out: for "--&gt;"
    ''' at position c, the kept tail starts at c + 3. ptn is reset to the first [T] in the new text.
    ''' </summary>
    Public Function parseCUSTOMCOLS() As String
        If InStr(SectionPrn, "<!--CUSTOMERCOLS") > 0 Then
            errMsg = ParseCCOL(RS1, SectionPrn)
            i1 = InStr(SectionPrn, "<!--CUSTOMERCOLS")
            SectionPrn = Left(SectionPrn, i1 - 1) & Right(SectionPrn, Len(SectionPrn) - InStr(i1 + 10, SectionPrn, "-->") - 2)
            ptn = InStr(SectionPrn, "[T]")
        End If
        Return errMsg
    End Function
    ''' <summary>
    ''' A [PIVOTSQL] starting with "@" names a stored statement in MD.rptSQL. Each result row gives
    ''' a pivot key in column 0, stored 1-based in pivots, and a header label in column 1.
    ''' [PIVOTPARAMS] is a caret list of column indexes used by processPivot: the row key, the pivot
    ''' key and the value.
    ''' </summary>
    Public Sub buildPivotParams(ByRef srow As String, ByRef excMsg As String, ByRef debugSQL As String, ByRef pivotparams() As Integer, ByRef pivotCnt As Short, ByRef pivots() As String, ByRef processedPrn As String)
        Dim pivotSQL, pvStr As String, p() As String
        pivotSQL = ExtractToken(srow, "PIVOTSQL") : If Left(pivotSQL, 1) = "@" Then pivotSQL = GetSQLVal(RS1, "Select Stmt From MD.rptSQL Where C='" & Right(pivotSQL, Len(pivotSQL) - 1) & "'")
        fillSQLVAR(RS1, pivotSQL, errMsg)
        If errMsg <> "" Then excMsg = excMsg & errMsg & "<br>" : Exit Sub
        Try
            If isDebug Then debugSQL = debugSQL & "PIVOT SQL :: " & PreParseQry(pivotSQL) & "<p>"
            RS1.Open(PreParseQry(pivotSQL))
        Catch ex As Exception
            excMsg = ex.ToString() & "<p><pre>" & PreParseQry(pivotSQL) & "</pre>" : Exit Sub
        End Try
        pvStr = "" : pivotCnt = 0
        While Not RS1.EOF
            pivotCnt = pivotCnt + 1 : pivots(pivotCnt) = RS1(0).Value
            pvStr = pvStr & "<td>" & RS1(1).Value
            RS1.MoveNext()
        End While : RS1.Close()
        p = Split(ExtractToken(srow, "PIVOTPARAMS"), "^")
        ReDim pivotparams(UBound(p))
        For i = 0 To UBound(p) : pivotparams(i) = CInt(p(i)) : Next
        ' The text before [T] carries a (*PIVOTCOLS) marker, which becomes one header cell per
        ' pivot value plus a total header.
        processedPrn = Replace(processedPrn, "(*PIVOTCOLS)", pvStr & "<td>" & lanFetch("RPT_PIVOT_TOTAL"))
    End Sub

    ''' <summary>
    ''' Merges consecutive rows with the same row-key column into one output line. Each row's value
    ''' goes into the slot whose pivot key matches, with a null key treated as "-1". The data must
    ''' therefore be ordered by row key. Only the first subtotal level is used, through a [=SUMS1]
    ''' placeholder that is filled when the group ends.
    ''' </summary>
    Public Sub processPivot(ByRef RS As DBReaderBase, ByRef irow As StringBuilder, ByRef DataF() As String, ByRef DataF1() As String, ByRef DataF2() As String, ByRef ignoredColNo As Integer, ByRef tabSectionCnt As Integer, ByRef sumLevel As Integer, ByRef SumReq() As Integer, ByRef sumColSpan As Integer, ByRef pivotCnt As Short, ByRef pivotparams() As Integer, ByRef pivots() As String, ByRef pivotrows() As Double)
        Dim lineCnt As Integer, cborderCnt As Integer
        Dim s, e As Integer, sumNRef(100) As Double, grandTotal As Double
        Dim breakCriteriaValue, tempStr As String, pivotkey As String, PivotsTotals(100) As Double
        While Not RS.EOF
            If sumLevel >= 0 AndAlso breakCriteriaValue <> RS.get_rsvalue(SumReq(0)) Then   'compare level 1 first
                lineCnt = 0 : cborderCnt = cborderCnt + 1
                If breakCriteriaValue <> "" Then
                    ' StringBuilder.Replace changes every pending placeholder; earlier groups were
                    ' already filled, so only the current group's placeholder remains.
                    irow.Replace("[=SUMS1]", PivotSum(sumNRef, pivotCnt, pivotparams))
                    For s = 1 To pivotCnt : sumNRef(s) = 0 : Next 'restart pivot counters
                End If
                breakCriteriaValue = RS.get_rsvalue(SumReq(0))
                irow.Append("<tr class='trsum1'><td>" & cborderCnt & "<td colspan=" & sumColSpan & ">" & RS.get_rsvalue(SumReq(0)) & "[=SUMS1]")
            End If
            lineCnt = lineCnt + 1
            irow.Append("<tr><td " & IIf(Not isLineIndexed, " style='display:none' ", "") & ">" & lineCnt)
            ' Only the descriptive columns are written here: with sumLevel = 0 and sumColSpan = 3,
            ' columns 1 to 3.
            For i = sumLevel + 1 To sumColSpan + sumLevel
                Select Case DataF(i)
                    Case "N" : irow.Append("<td align=right>" & FMNullF(RS.get_rsvalue(i), DataF1(i), DataF2(i)))
                    Case "D" : irow.Append("<td>" & DateStrVN(RS.get_rsvalue(i)))
                    Case "DS" : irow.Append("<td>" & DateShortVN(RS.get_rsvalue(i)))
                    Case "T" : irow.Append("<td>" & TimeStr(RS.get_rsvalue(i)))
                    Case "O" : irow.Append("<td>" & DateTimeStrVN(RS.get_rsvalue(i)))
                    Case "OS" : irow.Append("<td>" & DateTimeShortVN(RS.get_rsvalue(i)))
                    Case "-"
                    Case "$!" : irow.Append("<td><input type='checkbox' name='" & DataF1(i) & lineCnt & "' value='" & RS.get_rsvalue(DataF2(i)) & "' onClick='" & DataF1(i) & "hdl(" & lineCnt & ")'>")
                    Case "HREF"
                        If Not isExcel Then
                            If InStr(DataF2(i), ";") > 0 Then
                                Dim p() As String = Split(DataF2(i), ";", , CompareMethod.Binary)
                                tempStr = StrNull(RS.get_rsvalue(p(0))) & ",>"
                                For s = 1 To UBound(p) - 1
                                    tempStr = tempStr & StrNull(RS.get_rsvalue(p(s))) & ",>"
                                Next : tempStr = tempStr & StrNull(RS.get_rsvalue(p(UBound(p))))
                                irow.Append("<td><a href=""" & DataF1(i) & "('" & tempStr & "');"">" & RS.get_rsvalue(i) & "</a>")
                            Else : irow.Append("<td><a href=""" & DataF1(i) & "('" & RS.get_rsvalue(i) & "');"">" & RS.get_rsvalue(DataF2(i)) & "</a>")
                            End If
                        ElseIf InStr(DataF2(i), ";") > 0 Then
                            irow.Append("<td>" & RS.get_rsvalue(i))
                        Else
                            irow.Append("<td>" & RS.get_rsvalue(DataF2(i)))
                        End If
                    Case Else : irow.Append("<td>" & RS.get_rsvalue(i))
                End Select
            Next
            For s = 1 To pivotCnt : pivotrows(s) = 0 : Next
            pivotkey = RS.get_rsvalue(pivotparams(0))
            ' Reads ahead over all rows with the same row key. This loop advances the reader, so
            ' the outer loop does not call MoveNext.
            While Not RS.EOF AndAlso pivotkey = RS.get_rsvalue(pivotparams(0))
                If Not IsDBNull(RS.get_rsvalue(pivotparams(1))) Then tempStr = RS.get_rsvalue(pivotparams(1)) Else tempStr = "-1"
                For e = 1 To pivotCnt
                    ' Assignment, not addition: two rows with the same pivot key in one line keep
                    ' only the later value.
                    If tempStr = pivots(e) Then pivotrows(e) = CDblNull(RS.get_rsvalue(pivotparams(2))) : Exit For
                Next : RS.MoveNext()
            End While
            ' Each slot is added to the group sums (cleared at each group change) and to the grand
            ' totals.
            For s = 1 To pivotCnt
                sumNRef(s) = sumNRef(s) + pivotrows(s) : PivotsTotals(s) = PivotsTotals(s) + pivotrows(s)
            Next : irow.Append(PivotSum(pivotrows, pivotCnt, pivotparams))
        End While
        If sumLevel >= 0 Then irow.Replace("[=SUMS1]", PivotSum(sumNRef, pivotCnt, pivotparams))
        If sumColSpan >= 0 Then irow.Append("<tr class='trtotal'><td><td colspan=" & sumColSpan + ignoredColNo & ">" & lanFetch("RPT_SUMTOTAL") & PivotSum(PivotsTotals, pivotCnt, pivotparams))
        grandTotal = 0
        For s = 1 To pivotCnt
            ' Pivot totals go to columns 1 to pivotCnt of this section, and the grand total to
            ' pivotCnt + 1, which the column count points to. With 3 pivots, ValSums(n, 4) holds
            ' the sum of all three.
            ValSums(tabSectionCnt, s) = PivotsTotals(s) : grandTotal = grandTotal + PivotsTotals(s)
        Next
        ValSums(tabSectionCnt, pivotCnt + 1) = grandTotal : ValSumsColCount(tabSectionCnt) = pivotCnt + 1
    End Sub

    ''' <summary>
    ''' For each row, a numeric value is first computed per column from its calculation type, then
    ''' the cell is written by its display type, and the numeric types add into three totals.
    ''' sumNoTtl is the report total; sumNLTtl and sumMNCRef go to SubTotals and SubTotalsLast.
    ''' </summary>
    Public Sub processNormal(ByRef RS As DBReaderBase, ByRef irow As StringBuilder, ByRef ColCalcF() As String, ByRef ColCalcF1() As String, ByRef ColCalcF2() As String, ByRef DataF() As String, ByRef DataF1() As String, ByRef DataF2() As String, ByRef ignoredColNo As Integer, ByRef tabSectionCnt As Integer, ByRef sumLevel As Integer, ByRef SumReq() As Integer, ByRef sumColSpan As Integer, ByRef finalNotGo As Boolean)
        '============Process Normally =============================
        Dim breakCriteria As String : Dim sumRowCnt As Integer, cborderCnt As Integer, lineCnt As Integer, recCnt As Integer
        Dim s As Integer, sumNoTtl(100) As Double, sumNLTtl(100) As Double, sumNRef(100) As Double, sumMNCRef(100) As Double
        Dim breakCriteriaValue As String
        While Not RS.EOF
            If sumLevel >= 0 Then SubTotals(RS, sumLevel, SumReq, DataF, DataF1, DataF2, sumRowCnt, cborderCnt, lineCnt, sumNLTtl, sumMNCRef, irow, breakCriteria, breakCriteriaValue, sumColSpan, ignoredColNo, recCnt, isLineIndexed)
            recCnt = recCnt + 1 : lineCnt = lineCnt + 1
            ' BUILD TABLE SECTIONS ON THE FLY
            irow.Append("<tr><td " & IIf(Not isLineIndexed, " style='display:none' ", "") & ">" & lineCnt)
            For i = sumLevel + 1 To RS.colCount
                Select Case ColCalcF(i)
                    ' sumNRef keeps its value between rows, so a "~" formula can refer to values
                    ' already computed for earlier columns of the same row.
                    Case "N" : sumNRef(i) = CDblNull(RS.get_rsvalue(i))
                    Case "DTDF" : sumNRef(i) = DTDF(ColCalcF1(i), RS.get_rsvalue(i), RS.get_rsvalue(ColCalcF2(i)))
                    Case "DTDF1" : sumNRef(i) = DTDF(ColCalcF1(i), RS.get_rsvalue(i), RS.get_rsvalue(ColCalcF2(i))) + 1
                    Case "~" : sumNRef(i) = mEval.Eval(ValReplace2(ColCalcF1(i), RS, sumNRef))
                End Select
                Select Case DataF(i)
                    Case "N", "NS" 'default NS = N Short, only contents for current Page totals with this type()Sum[]) will show with decimal digits
                        sumNoTtl(i) = sumNoTtl(i) + sumNRef(i) : sumNLTtl(i) = sumNLTtl(i) + sumNRef(i) : sumMNCRef(i) = sumMNCRef(i) + sumNRef(i)
                        irow.Append("<td align=right>" & FMF(sumNRef(i), DataF1(i), DataF2(i)))
                    Case "I", "IS" 'integer
                        sumNoTtl(i) = sumNoTtl(i) + sumNRef(i) : sumNLTtl(i) = sumNLTtl(i) + sumNRef(i) : sumMNCRef(i) = sumMNCRef(i) + sumNRef(i)
                        irow.Append("<td align=right>" & FMF(sumNRef(i), 0, 1))
                    Case "NX" 'exclude
                        ' All three additions depend on the If. An "NX" column adds only while its
                        ' running value is still 0: values 0, 5, 7 add 0 and 5, then stop, giving
                        ' 5.
                        If sumMNCRef(i) = 0 Then sumNoTtl(i) = sumNoTtl(i) + sumNRef(i) : sumNLTtl(i) = sumNLTtl(i) + sumNRef(i) : sumMNCRef(i) = sumMNCRef(i) + sumNRef(i)
                        irow.Append("<td align=right>")
                    ' "NT" adds like a number but shows an empty cell, so the value appears only
                    ' in totals.
                    Case "NT" 'exclusive total
                        sumNoTtl(i) = sumNoTtl(i) + sumNRef(i) : sumNLTtl(i) = sumNLTtl(i) + sumNRef(i) : sumMNCRef(i) = sumMNCRef(i) + sumNRef(i)
                        irow.Append("<td align=right>")
                    ' A fraction is shown as a percentage: 0.125 with F1 = 1 is formatted from
                    ' 12.5.
                    Case "P" : irow.Append("<td align=right>" & FMF(CDblNull(RS.get_rsvalue(i)) * 100, DataF1(i), 1))
                    Case "D" : irow.Append("<td>" & DateStrVN(RS.get_rsvalue(i)))
                    Case "DS" : irow.Append("<td>" & DateShortVN(RS.get_rsvalue(i)))
                    Case "T" : irow.Append("<td>" & TimeStr(RS.get_rsvalue(i)))
                    Case "O" : irow.Append("<td>" & DateTimeStrVN(RS.get_rsvalue(i)))
                    Case "OS" : irow.Append("<td>" & DateTimeShortVN(RS.get_rsvalue(i)))
                    Case "-"
                    ' The row number is appended to the input name, so the F1 handler can tell the
                    ' rows apart; the value comes from the column named in F2.
                    Case "$!" : irow.Append("<td><input type='checkbox' name='" & DataF1(i) & recCnt & "' value='" & RS.get_rsvalue(DataF2(i)) & "' onClick='" & DataF1(i) & "hdl(" & recCnt & ")'>")
                    Case "$N" : irow.Append("<td><input class='inputnumber' size=" & DataF2(i) & " name='" & DataF1(i) & recCnt & "' value='" & InputFN(RS.get_rsvalue(i), 2) & "' onChange='" & DataF1(i) & "hdl(" & recCnt & ")'>")
                    ' "$$" writes a hidden input without opening a new cell.
                    Case "$$" : irow.Append("<input type='hidden' name='" & DataF1(i) & recCnt & "' value='" & RS.get_rsvalue(i) & "'>")
                    Case "HREF"
                        If Not isExcel Then
                            ' F2 may list several columns separated by ";". Their values are
                            ' joined with ",>" into one argument, so "2;5" passes "v2,>v5" to the
                            ' F1 function. For Excel, only the text is written.
                            If InStr(DataF2(i), ";") > 0 Then
                                Dim p = Split(DataF2(i), ";", , CompareMethod.Binary)
                                Dim tempStr As String = StrNull(RS.get_rsvalue(p(0))) & ",>"
                                For s = 1 To UBound(p) - 1
                                    tempStr = tempStr & StrNull(RS.get_rsvalue(p(s))) & ",>"
                                Next : tempStr = tempStr & StrNull(RS.get_rsvalue(p(UBound(p))))
                                irow.Append("<td><a href=""" & DataF1(i) & "('" & tempStr & "');"">" & RS.get_rsvalue(i) & "</a>")
                            Else : irow.Append("<td><a href=""" & DataF1(i) & "('" & RS.get_rsvalue(i) & "');"">" & RS.get_rsvalue(DataF2(i)) & "</a>")
                            End If
                        Else : irow.Append("<td>" & RS.get_rsvalue(DataF2(i)))
                        End If
                    Case Else : irow.Append("<td>" & RS.get_rsvalue(i))
                End Select
            Next : RS.MoveNext()
        End While
        If sumLevel >= 0 Then SubTotalsLast(sumLevel, DataF, DataF1, DataF2, sumNLTtl, sumMNCRef, irow, sumColSpan)
        'END OF WHILE NOT RS.EOF REPEATING; PUT FINAL SUMTOTAL IF ANY
        If sumColSpan >= 0 AndAlso Not finalNotGo Then
            irow.Append("<tr class='trtotal'><td " & IIf(Not isLineIndexed, " style='display:none' ", "") & "><td colspan=" & sumColSpan + ignoredColNo & ">" & lanFetch("RPT_SUMTOTAL"))
            For i = sumColSpan + sumLevel + 1 To RS.colCount
                Select Case DataF(i)
                    Case "NS", "NT", "NX" : irow.Append("<td align=right>" & FMF(sumNoTtl(i), DataF1(i), DataF2(i)))
                    Case "IS" : irow.Append("<td align=right>" & FMN(sumNoTtl(i), 0))
                    Case "$$"
                    Case Else : irow.Append("<td>")
                End Select
            Next
        End If
        ' Totals are stored by column index for this section, and LINECNT plus the section number
        ' gives the record count, so later expressions can use both.
        For i = sumLevel + 1 To RS.colCount : ValSums(tabSectionCnt, i) = sumNoTtl(i) : Next
        ValSumsColCount(tabSectionCnt) = RS.colCount
        VARIABLES.Add("LINECNT" & tabSectionCnt, recCnt)
    End Sub

    ''' <summary>
    ''' Consumes SectionPrn one [T]...[/T] block at a time. For each block, the text before the tag
    ''' is written, the block's SQL and formats are read, the data is rendered by a custom function,
    ''' as a pivot or normally, and expressions up to the next block are evaluated.
    ''' </summary>
    Public Sub mainSection(ByRef debugSQL As String, ByRef excMsg As String, ByRef warningMsg As String, ByRef outHTML As StringBuilder)
        Dim ColCalcF(), ColCalcF1(), ColCalcF2(), DataF(), DataF1(), DataF2(), tabSQL, processedPrn As String
        Dim finalNotGo As Boolean, IgnoredColNo As Integer, pivotCnt As Short, pivotparams() As Integer
        Dim sumLevel As Integer, sumColSpan As Integer, SumReq() As Integer, SumReqSyntax() As String
        Dim sumNRef(max_Section_Cols) As Double, tabSectionCnt As Integer
        Dim pivots(max_Section_Cols) As String, irow As New StringBuilder, isPivot As Boolean, fset As String
        Dim thisF, tempStr As String
        ptn = InStr(SectionPrn, "[T]")
        ' When the report waits for filters and the form has not been submitted, a prompt is
        ' returned instead of any data.
        If ptn > 0 AndAlso filterWait AndAlso Requesti("formison") = "" Then excMsg = "<p><hr>[PLEASE SELECT PARAMETERS TO RUN THIS REPORT!]" : Return
        errMsg = parseCUSTOMCOLS()
        If errMsg <> "" Then warningMsg = warningMsg & errMsg & "<br>"
        While ptn > 0
            irow.Length = 0
            ' For "intro[T]body[/T]rest", fset is "intro", processedPrn is "body" and SectionPrn
            ' becomes "rest".
            i2 = InStr(ptn + 3, SectionPrn, "[/T]") : processedPrn = Mid(SectionPrn, ptn + 3, i2 - ptn - 3) : fset = Left(SectionPrn, ptn - 1)
            SectionPrn = Right(SectionPrn, Len(SectionPrn) - i2 - 3)
            readSQL(processedPrn, tabSQL)
            ' When CheckSQLQry rejects the query, the method stops at once, with a short marker as
            ' the message.
            If Not CheckSQLQry(tabSQL) Then excMsg = "#):*" : Exit Sub
            fillSQLVAR(RS1, tabSQL, errMsg)
            If errMsg <> "" Then excMsg = excMsg & errMsg & "<br>" : Exit Sub
            readFormats(processedPrn, ColCalcF, ColCalcF1, ColCalcF2, DataF, DataF1, DataF2, SumReqSyntax, SumReq, sumLevel, sumColSpan, finalNotGo, IgnoredColNo)
            isPivot = InStr(processedPrn, "[PIVOTSQL]") > 0
            If isPivot Then buildPivotParams(processedPrn, excMsg, debugSQL, pivotparams, pivotCnt, pivots, fset)
            If excMsg <> "" Then Exit Sub
            outHTML.Append(fset)
            'begin processInfo
            i1 = InStr(processedPrn, "{@FUNC:") : If i1 > 0 Then i2 = InStr(i1 + 7, processedPrn, "}") : thisF = Mid(processedPrn, i1 + 7, i2 - i1 - 7) Else thisF = ""
            If InStr(processedPrn, "[PREPARE]") > 0 Then
                tempStr = ExtractToken(processedPrn, "PREPARE")
                ' [PREPARE] runs a step with the connection, user id, position, year and decoded
                ' query string before the data is read. A positive result code is shown using its
                ' text from MD.ErrMsgs, or the bare code when none is found.
                i4 = Prepare(tempStr, RS1.ActiveConnection, RS, Sessioni("U_ID"), Sessioni("U_POS"), Sessioni("DBYEAR"), HttpContext.Current.Server.UrlDecode(HttpContext.Current.Request.QueryString.ToString()))
                If i4 > 0 Then
                    RS1.Open("Select N From MD.ErrMsgs where C='" & CStr(i4) & "'")
                    If Not RS1.EOF Then
                        excMsg = "<br><font color='red'>" & RS1(0).Value & "</font>" : Exit Sub
                    Else : excMsg = "<br><font color='red'>Error code: " & CStr(i4) & "</font>" : Exit Sub
                    End If
                End If
            End If
            'end processInfo
            '================ACQUIRE DATA ==================
            Try
                ' Results can be cached per report for the expiry seconds read in init2; the
                ' usecache checkbox value "on" is passed on as a flag.
                RS.OpenCache(PreParseQry(tabSQL), SQLCachedExpiredSeconds, rptid, rptTitle, Requesti("usecache") = "on")
            Catch ex As Exception
                excMsg = "</table><pre>" & PreParseQry(tabSQL) & "</pre><p>" & ex.ToString() : Exit Sub
            End Try
            If isDebug Then debugSQL = debugSQL & "<p><pre>DEBUG INFO: " & PreParseQry(tabSQL) & "</pre><p>"

            RSArrange(RS, rptid) 'build arranged column sequence
            If thisF <> "" Then
                RPTRenderer(thisF, RS, RS1, sumLevel, SumReq, DataF, DataF1, DataF2, ValSums, irow, sumColSpan, isExcel)
            ElseIf isPivot Then
                processPivot(RS, irow, DataF, DataF1, DataF2, IgnoredColNo, tabSectionCnt, sumLevel, SumReq, sumColSpan, pivotCnt, pivotparams, pivots, sumNRef)
            Else
                processNormal(RS, irow, ColCalcF, ColCalcF1, ColCalcF2, DataF, DataF1, DataF2, IgnoredColNo, tabSectionCnt, sumLevel, SumReq, sumColSpan, finalNotGo)
            End If

            outHTML.Append(irow)
            ' Evaluates ~[...] expressions up to the next table, so they can use the totals just
            ' stored for this section.
            processIntermediateExpr()
            ptn = InStr(SectionPrn, "[T]")
            ' The section counter is the first index of ValSums and the suffix of LINECNT.
            tabSectionCnt = tabSectionCnt + 1

        End While
        irow = Nothing
    End Sub

    ''' <summary>
    ''' Applies only when isArrange_NXT_VERT is set or the id is NXT_VERT or NXT_VERT_TCAT. Within
    ''' each group of equal column 1, rows with a null column 4 move their columns 6 and 7 up into
    ''' the group's rows in order and are marked for removal. For example, rows 0 and 1 filled and
    ''' rows 2 and 3 null: row 2's values go to row 0, row 3's to row 1, and rows 2 and 3 are
    ''' dropped.
    ''' </summary>
    Private Sub RSArrange(ByRef RS As DBReaderBase, ByRef mcase As String)
        If isArrange_NXT_VERT OrElse mcase = "NXT_VERT" OrElse mcase = "NXT_VERT_TCAT" Then
            Dim mvalArr(,) As Object, thisCriteria As String, thisRCnt As Integer
            RS.borrowrows(mvalArr)
            For k = 0 To RS.rowCount
                If thisCriteria <> mvalArr(1, k) Then thisCriteria = mvalArr(1, k) : thisRCnt = k
                If IsDBNull(mvalArr(4, k)) Then
                    ' A null row that is already at the next target slot keeps its values and is
                    ' not marked, so it remains in the data.
                    If k > thisRCnt Then mvalArr(6, thisRCnt) = mvalArr(6, k) : mvalArr(7, thisRCnt) = mvalArr(7, k) : mvalArr(6, k) = "Œ¿"
                    thisRCnt = thisRCnt + 1
                End If
            Next
            k = 0
            ' Marked rows are removed by shifting later rows up and lowering rowCount. k is not
            ' advanced after a removal, so the row moved into position k is checked too.
            While k <= RS.rowCount
                If StrNull(mvalArr(6, k)) = "Œ¿" Then
                    'negative answer remove row
                    For i = k To RS.rowCount - 1
                        For j = 0 To RS.colCount : mvalArr(j, i) = mvalArr(j, i + 1) : Next
                    Next : RS.rowCount = RS.rowCount - 1
                Else : k = k + 1
                End If
            End While
        End If
    End Sub


    ''' <summary>
    ''' Only ~[...] expressions before the next [T], or anywhere when none remains, are evaluated,
    ''' so later ones wait for their own section's totals. Values are substituted by ValReplace,
    ''' then evaluated. Any exception becomes errMsg with the exception text.
    ''' </summary>
    Public Function processIntermediateExpr() As String
        Try
            Dim strStart As Integer = InStr(SectionPrn, "~[")
            Dim strEnd As Integer
            Dim idx As Integer = InStr(SectionPrn, "[T]")
            Dim slen As Integer = Len("~[")
            While strStart > 0 And (strStart < idx Or idx = 0)

                strEnd = InStr(strStart + slen, SectionPrn, "]")
                VAR = Mid(SectionPrn, strStart + slen, strEnd - strStart - slen)
                VAL = ValReplace(VAR)
                VAL = mEval.Eval(VAL)
                SectionPrn = Replace(SectionPrn, "~[" & VAR & "]", VAL)
                strStart = InStr(strStart, SectionPrn, "~[")
            End While
        Catch ex As Exception
            errMsg = "Incomplete form variable<p>" & ex.ToString()
        End Try
        Return errMsg
    End Function

    ''' <summary>
    ''' Works on its own argument, not on the field of the same name. [@]!name reads the session,
    ''' [@]_name reads the request through ExtractCodePart, [@]^name reads the raw request value,
    ''' and any other tag is removed. The search starts over from the beginning after each
    ''' replacement.
    ''' </summary>
    Public Function MiniEvalVar(ByVal outPrn As String) As String
        Dim tagStart As Integer = InStr(outPrn, sy_CommonTagStart)
        Dim tagEnd As Integer
        Dim tagLen As Integer = Len(sy_CommonTagStart)
        Dim tagVal, tagName As String
        While tagStart > 0
            tagEnd = InStr(tagStart + tagLen, outPrn, sy_CommonTagEnd)
            tagName = Mid(outPrn, tagStart + tagLen, tagEnd - tagStart - tagLen)
            tagVal = ""
            Select Case Left(tagName, 1)
                Case "!" : tagVal = CStr(HttpContext.Current.Session(Right(tagName, Len(tagName) - 1)))
                Case "_" : tagVal = ExtractCodePart(HttpContext.Current.Request(Right(tagName, Len(tagName) - 1)))
                Case "^" : tagVal = HttpContext.Current.Request(Right(tagName, Len(tagName) - 1))
            End Select
            outPrn = Replace(outPrn, sy_CommonTagStart & tagName & sy_CommonTagEnd, tagVal)
            tagStart = InStr(outPrn, sy_CommonTagStart)
        End While
        Return outPrn
    End Function
#End Region

End Class
