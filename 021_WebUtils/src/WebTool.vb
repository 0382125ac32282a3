' Shared helpers for a web application: HTTP calls to SOAP and JSON services, Vietnamese wording
' of money amounts, number and date formatting, and a reversible letter code for integers.
' CallWebService wraps parameters in a SOAP envelope, posts it, and cuts the reply down with
' ExtractToken. CallJSONService posts a JSON body and reads the first value of the reply with
' ExtractResult. ebang_chu splits an amount into three-digit groups and reads each one with
' DocSoCoBaChuSo and DocHang. EINVEncode and EINVDecode share the module-level alphabetArray, and
' EINVDecode uses CharIndexOf to look symbols up. Failures come back as sentinel values such as
' "ERR:-1", -1 or "-1", with the exception text in a ByRef erMsg.
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml
Imports System.Web


Public Module WebTool
    ''' <summary>
    ''' soapmsgpart1 and soapmsgpart3 hold the same envelope prefix and suffix that CallWebService
    ''' writes inline around the function element.
    ''' </summary>
    Const soapmsgpart1 As String = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>"
    Const soapmsgpart3 As String = "</soap:Body></soap:Envelope>"
    Public Const CDataStart As String = "<![CDATA["
    ''' <summary>
    ''' The value closes one CDATA section after "]]" and opens another before "&gt;". This is the
    ''' XML sequence used to carry a literal "]]&gt;" across CDATA sections.
    ''' </summary>
    Public Const CDataStop As String = "]]]]><![CDATA[>"
    ''' <summary>
    ''' Returns the text between the first "&lt;tokenID&gt;" and the next "&lt;/tokenID&gt;" after
    ''' it, or "" when the opening tag is absent. For srow "&lt;aResult&gt;12&lt;/aResult&gt;" and
    ''' tokenID "aResult", tokenLen is 9, sta is 1 and fin is 12, so Mid(srow, 10, 2) gives "12".
    ''' The caller must pass text in which the closing tag follows the opening one.
    ''' </summary>
    Public Function ExtractToken(ByRef srow As String, ByRef tokenID As String) As String
        Dim sta As Integer
        Dim fin As Integer
        Dim tokenLen As Integer
        ' The two extra characters account for the "<" and ">" around the name.
        tokenLen = Len(tokenID) + 2
        sta = InStr(srow, "<" & tokenID & ">")
        If sta = 0 Then Return ""
        ' The search for the closing tag begins after the opening tag's first characters, so it
        ' cannot match the opening tag itself.
        fin = InStr(sta + 3, srow, "</" & tokenID & ">")
        Return Mid(srow, sta + tokenLen, fin - sta - tokenLen)
    End Function
    ''' <summary>
    ''' Trims num and left-pads it with zeros to ilen characters, so "123" with ilen 7 gives
    ''' "0000123". A value already ilen or longer comes back trimmed but otherwise unchanged, and a
    ''' blank value gives "".
    ''' </summary>
    Public Function EInvNumber(ByVal num As String, ByVal ilen As Integer) As String
        Dim s As String = Trim(num)
        Dim i As Integer
        If s = "" Then Return ""
        Dim sl As Integer = Len(s)
        For i = 1 To ilen - sl
            s = "0" & s
        Next
        Return s
    End Function
    ''' <summary>
    ''' Maps the fixed codes 1 to 10, 20, 21, 999 and 1000 to Vietnamese messages. Any other code
    ''' gets the generic unknown-cause message.
    ''' </summary>
    Public Function GetErrMsg(ByVal erCode As Integer) As String
        ' define the error code and the decription of the code
        Select Case erCode
            Case 1
                Return "Tài khoản đăng nhập sai hoặc không có quyền!"
            Case 2
                Return "Không import được khách hàng vào cơ sở dữ liệu trung tâm!"
            Case 3
                Return "Dữ liệu XML đầu vào sai định dạng, kiểm tra lại!"
            Case 4
                Return "Khách hàng đã có user trong hệ thống!"
            Case 5
                Return "Không phát hành được hóa đơn!"
            Case 6
                Return "Dải hóa đơn không đủ phát hành theo lô gửi!"
            Case 7
                Return "User name không phù hợp, không tìm thấy company tương ứng cho user!"
            Case 8
                Return "Hóa đơn đã được chuyển đổi!"
            Case 9
                Return "Hóa đơn đã được chuyển đổi nhưng chưa thu hồi!"
            Case 10
                Return "Lô có số hóa đơn vượt quá max cho phép!"
            Case 20 ' Invoice create error
                Return "Dải hóa đơn (theo pattern và serial) đã hết hoặc không tồn tại!"
            Case 21
                Return "Dải hóa đơn (theo pattern và serial) đã hết. Báo quản trị bổ sung dải mới!"
            Case 999 ' E-Invoice not available
                Return "E-Invoice không trả về số hóa đơn!"
            Case 1000
                Return "Quá thời gian xử lý!"
            Case Else
                Return "Lỗi không rõ nguyên nhân!"
        End Select
    End Function
    ''' <summary>
    ''' Returns the inner text of the &lt;FuncResult&gt; element of the SOAP reply, or "" if the
    ''' reply has no such element. Any exception, including a non-success HTTP status raised by
    ''' GetResponse, sets erMsg to the full exception text and returns "ERR:-1". timeout is in
    ''' milliseconds.
    ''' </summary>
    Public Function CallWebService(ByRef Host As String, ByRef XmlNs As String, ByRef Func As String, _
            ByRef xmlParams As String, ByVal timeout As Integer, ByRef erMsg As String) As String
        ' call the webservice and return result string
        ' Host: URL of the web service
        ' XmlNs: Name space of the web service
        ' Func: The web service function call
        ' xmlParams: Params required by the function
        Dim retStr As String = ""
        Try
            Dim result As String
            Dim req As HttpWebRequest
            Dim stream As Stream
            Dim eds As Byte()
            ' xmlParams is inserted verbatim inside the function element, so it must already be
            ' well-formed, escaped XML. The element carries XmlNs as its default namespace.
            Dim mystr As String = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body><" & _
                Func & " xmlns=""" & XmlNs & """ >" & xmlParams & "</" & Func & "></soap:Body></soap:Envelope>"
            eds = System.Text.Encoding.UTF8.GetBytes(mystr) 'encode str as utf-8
            req = DirectCast(WebRequest.Create(Host), HttpWebRequest)  'Create a new request to the above mentioned URL
            ' The SOAPAction value is XmlNs and Func joined with no separator, wrapped in quotes.
            req.Headers.Add("SOAPAction:""" + XmlNs + Func + """")
            req.Accept = "text/xml"
            req.Method = "POST"
            req.ContentType = "text/xml;charset=utf-8;"
            ' ContentLength must equal the UTF-8 byte count that is written below, not the
            ' character count of mystr.
            req.ContentLength = eds.Length
            req.Timeout = timeout
            '   Get the request stream. 
            stream = req.GetRequestStream()
            stream.Write(eds, 0, eds.Length)
            stream.Close()
            ' now send it  and retreive response

            Dim response As HttpWebResponse = DirectCast(req.GetResponse(), HttpWebResponse)
            stream = response.GetResponseStream()
            Dim reader As StreamReader = New StreamReader(stream)
            result = reader.ReadToEnd()
            ' The result element name is Func with "Result" appended, so Func "GetInv" reads the
            ' text inside <GetInvResult>.
            retStr = ExtractToken(result, Func & "Result")
            reader.Close()
            stream.Close()
            response.Close()
        Catch ex As Exception
            erMsg = ex.ToString
            retStr = "ERR:-1"
        End Try
        Return retStr
    End Function
    ''' <summary>
    ''' Private helper that builds Vietnamese digit words from the baso table. It adds a hundreds
    ''' word when number / 100 is at least one, then appends further words chosen by the Int(...)
    ''' tests below.
    ''' </summary>
    Private Function tr(ByVal number As Double) As String
        Dim tmpResult As String
        ' Index 0 is empty, so a zero digit taken from this table adds no word.
        Dim baso As String() = {"", "một", "hai", "ba", "bốn", "năm", "sáu", "bảy", "tám", "chín"}
        If Int(number / 100) > 0 Then
            tmpResult = baso(Int(number / 100)) & " trăm "
        Else
            tmpResult = ""
        End If

        If Int(number Mod 100 / 10) = 0 Then
            If Int(number / 10) > 0 Then
                If Int(number Mod 10) > 0 Then tmpResult = tmpResult & " linh "
            End If
        Else
            If Int(number Mod 100 / 10) = 1 Then
                tmpResult = tmpResult & "mười "
            Else
                tmpResult = tmpResult & baso(Int(number Mod 100 / 10)) & " "
            End If
        End If
        If Int(number Mod 10) = 0 Then
            If Int(number Mod 100 / 10) > 0 Then
                If Int(number Mod 100 / 10) > 1 Then tmpResult = tmpResult & "mươi"
            End If
        Else
            If Int(number Mod 100 / 10) > 1 Then
                tmpResult = tmpResult & "mươi "
            End If
            If Int(number Mod 100 / 10) > 0 Then
                If Int(number Mod 10) = 1 Then
                    If Int(number Mod 100 / 10) = 1 Then
                        tmpResult = tmpResult & "một"
                    Else
                        tmpResult = tmpResult & "mốt"
                    End If
                Else
                    If Int(number Mod 10) = 4 Then
                        If Int(number Mod 100 / 10) > 1 Then
                            tmpResult = tmpResult & "tư"
                        Else
                            tmpResult = tmpResult & "bốn"
                        End If
                    Else
                        If Int(number Mod 10) = 5 Then
                            tmpResult = tmpResult & "lăm"
                        Else
                            tmpResult = tmpResult & baso(Int(number Mod 10))
                        End If
                    End If
                End If
            Else
                tmpResult = tmpResult & baso(Int(number Mod 10))
            End If
        End If
        tr = tmpResult
    End Function

    ''' <summary>
    ''' Spells a whole amount in Vietnamese words that start with a capital letter and end in " đồng
    ''' ". Zero gives "". Amounts below 10^13 are read in three-digit groups. For larger amounts,
    ''' the part above the last nine digits is read recursively as a count of "tỷ", and then the
    ''' last nine digits are read.
    ''' </summary>
    Public Function ebang_chu(ByVal Number As Double) As String
        Dim tien_doc As String = ""
        ' Math.Round with no mode rounds halves to even, so 2.5 becomes 2 before it is read.
        Number = Math.Round(Number, 0)
        If Number = 0 Then
            ebang_chu = ""
            Exit Function
        End If
        If Number < 0 Then
            ' The absolute value is read recursively. Its capital first letter is lowered so the
            ' result reads "Âm một ...".
            tien_doc = ebang_chu(-Number)
            Return "Âm " & LCase(Left(tien_doc, 1)) & Mid(tien_doc, 2)
        End If
        Dim bst As String
        Dim bs1 As String
        ' bst becomes the digit string of the rounded amount, and the group split below works on
        ' its length.
        bst = Number
        If (Number < 10000000000000) Then
            Dim ch_so As String
            bst = Number
            Dim len_phan_du As Integer
            ' For 1234567, the length is 7, len_phan_du is 1 and tram is 2. The leading group "1"
            ' is therefore read with " triệu", followed by the full groups "234" and "567". When
            ' the length is a multiple of three, the leading group is a full three digits and tram
            ' drops by one.
            len_phan_du = Len(bst) Mod 3

            Dim tram As Integer
            tram = Len(bst) \ 3
            If len_phan_du = 0 Then
                len_phan_du = 3
                tram -= 1
            End If
            Dim phan_du As String
            phan_du = Left(bst, len_phan_du)
            ' Đọc hàng trăm 

            Dim i As Integer
            ' Start = True marks the leading group, which drops "không trăm" and a bare "linh".
            ' The finished 1234567 reads "Một triệu hai trăm ba mươi tư nghìn năm trăm sáu mươi
            ' bẩy đồng ".
            tien_doc = tien_doc & DocSoCoBaChuSo(CDbl(phan_du), True) & DocHang(tram)
            ' Dọc và tính những phần hàng còn lại
            bst = Right(bst, Len(bst) - len_phan_du)
            For i = 1 To tram

                ' Group i sits tram - i ranks above the units, so DocHang(tram - i) names its
                ' rank.
                ch_so = Mid(bst, (i - 1) * 3 + 1, 3)
                ' An all-zero group adds no words and no rank, so 1000000 reads "Một triệu
                ' đồng ", except the billions below a thousand billions.
                If (CDbl(ch_so) <> 0) Then
                    tien_doc = tien_doc & DocSoCoBaChuSo(CDbl(ch_so), False) & DocHang(tram - i)
                Else
                    ' For 1000000000000, tram is 4 and the first zero group has tram - i = 3. It
                    ' still appends " tỷ", giving "Một nghìn tỷ đồng ".
                    tien_doc = tien_doc & DocSoCoBaChuSo(CDbl(ch_so), False) & IIf(tram - i = 3, DocHang(3), "")
                End If

            Next
        Else
            ' bs1 is everything except the last nine digits. Its recursive reading has " đồng "
            ' stripped before " tỷ " is added.
            bs1 = Left(bst, Len(bst) - 9)
            Dim bs2 As String = Right(bst, 9)
            ' A tail from 1 to 9 gets " không trăm linh" spelled out here, because its own reading
            ' does not supply it.
            If CDbl(bs2) < 10 And CDbl(bs2) <> 0 Then
                tien_doc = ebang_chu(CDbl(bs1)).Replace(" đồng ", "") + " tỷ không trăm linh" + ebang_chu(CDbl(bs2))
            Else
                tien_doc = ebang_chu(CDbl(bs1)).Replace(" đồng ", "") + " tỷ " + ebang_chu(CDbl(bs2))
            End If
        End If

        tien_doc = Trim(tien_doc)
        ebang_chu = UCase(Left(tien_doc, 1)) + Right(tien_doc, Len(tien_doc) - 1) + " đồng "
        ' The recursive reading of bs2 already ends in " đồng ", so the doubled word left by the
        ' final append is collapsed.
        ebang_chu = ebang_chu.Replace("đồng đồng ", " đồng ")

    End Function
    ''' <summary>
    ''' Rank names for group positions counted from the units: 1 and 4 both read " nghìn", because
    ''' rank 4 is thousands of "tỷ" within the 13-digit limit. Rank 0 and any unknown rank add
    ''' nothing.
    ''' </summary>
    Private Function DocHang(ByVal Hang As Integer) As String
        Select Case Hang
            Case 1, 4 : Return " nghìn"
            Case 2 : Return " triệu"
            Case 3 : Return " tỷ"
            Case Else : Return ""
        End Select
    End Function
    ''' <summary>
    ''' Reads a group of 0 to 999 as words, each word preceded by a space. Start marks the leading
    ''' group of an amount. For example, 5 gives " không trăm linh năm" when Start is False, but
    ''' only " năm" when Start is True. A group value of 0 gives "".
    ''' </summary>
    Private Function DocSoCoBaChuSo(ByVal Number As Double, ByVal Start As Boolean) As String
        Dim StrTmp As String
        Dim Tram As Byte
        Dim StrOrg As String
        Dim Chuc As Byte
        Dim Dvi As Byte
        ' The Double is converted to its string form with any minus sign removed, so the length
        ' tests see only digits. Each digit character is then converted implicitly into a Byte.
        StrOrg = Replace(Number, "-", "")
        StrTmp = ""
        If Len(StrOrg) = 3 Then
            Tram = Left(StrOrg, 1)
            Chuc = Mid(StrOrg, 2, 1)
            Dvi = Right(StrOrg, 1)
        ElseIf Len(StrOrg) = 2 Then
            Tram = 0
            Chuc = Left(StrOrg, 1)
            Dvi = Right(StrOrg, 1)
        ElseIf Len(StrOrg) = 1 Then
            Tram = 0
            Chuc = 0
            Dvi = Right(StrOrg, 1)
        End If
        Select Case Tram
            Case 0
                ' Inside an amount, a group with no hundreds but with tens or units still reads
                ' "không trăm". The leading group and an all-zero group do not.
                If Not (Start = True) Then
                    If (Not (Chuc = 0) Or Not (Dvi = 0)) Then
                        StrTmp &= " không trăm"
                    End If
                End If
            Case 1
                StrTmp &= " một trăm"
            Case 2
                StrTmp &= " hai trăm"
            Case 3
                StrTmp &= " ba trăm"
            Case 4
                StrTmp &= " bốn trăm"
            Case 5
                StrTmp &= " năm trăm"
            Case 6
                StrTmp &= " sáu trăm"
            Case 7
                StrTmp &= " bẩy trăm"
            Case 8
                StrTmp &= " tám trăm"
            Case 9
                StrTmp &= " chín trăm"
        End Select
        Select Case Chuc
            Case 0
                ' "linh" bridges a zero tens digit between hundreds and units, as in " một trăm
                ' linh năm". The leading group omits it when there are no hundreds.
                If Start = True Then
                    If Not (Dvi = 0) And Not (Tram = 0) Then
                        StrTmp &= " linh"
                    End If
                Else
                    If Not (Dvi = 0) Then
                        StrTmp &= " linh"
                    End If
                End If
            Case 1
                StrTmp &= " mười"
            Case 2
                StrTmp &= " hai mươi"
            Case 3
                StrTmp &= " ba mươi"
            Case 4
                StrTmp &= " bốn mươi"
            Case 5
                StrTmp &= " năm mươi"
            Case 6
                StrTmp &= " sáu mươi"
            Case 7
                StrTmp &= " bẩy mươi"
            Case 8
                StrTmp &= " tám mươi"
            Case 9
                StrTmp &= " chín mươi"
        End Select
        Select Case Dvi
            Case 1
                ' After tens of two or more, 1 reads "mốt" and 4 reads "tư"; after any tens 5 reads "lăm".
                If Chuc = 0 Or Chuc = 1 Then
                    StrTmp &= " một"
                Else
                    StrTmp &= " mốt"
                End If
            Case 2
                StrTmp &= " hai"
            Case 3
                StrTmp &= " ba"
            Case 4
                If Chuc = 0 Or Chuc = 1 Then
                    StrTmp &= " bốn"
                Else
                    StrTmp &= " tư"
                End If
            Case 5
                If Chuc = 0 Then
                    StrTmp &= " năm"
                Else
                    StrTmp &= " lăm"
                End If
            Case 6
                StrTmp &= " sáu"
            Case 7
                StrTmp &= " bẩy"
            Case 8
                StrTmp &= " tám"
            Case 9
                StrTmp &= " chín"
        End Select
        ' The sign is tested on Number itself, because StrOrg has already lost the minus sign.
        If Number < 0 Then
            StrTmp = "Âm " & StrTmp
        End If
        Return StrTmp
    End Function

    ''' <summary>
    ''' Formats with group separators and up to six decimal places, using the current culture's
    ''' symbols; for example, 1234567.25 gives "1,234,567.25" under an English culture. Zero gives
    ''' "". Negatives get an explicit "-" in front of the formatted absolute value.
    ''' </summary>
    Private Function SpitNumber(ByVal iNumber As Double) As String
        Dim sNumber As String
        sNumber = String.Empty
        If iNumber > 0 Then
            sNumber = iNumber.ToString("0,0.######")
        ElseIf iNumber = 0 Then
            sNumber = String.Empty
        ElseIf iNumber < 0 Then
            sNumber = "-" & Math.Abs(iNumber).ToString("0,0.######")
        End If
        Return sNumber
    End Function


    ''' <summary>
    ''' Treats tmp as a count in fixed units and peels off years, months, days, hours and minutes in
    ''' that order, each from the remainder of the previous unit. Seconds are dropped, and the year
    ''' is offset by 1976. For example, tmp = 2*35942400 + 3*2764800 + 5*86400 + 7*3600 + 9*60 gives
    ''' "05/03/1978 07:09:00". A database null gives "".
    ''' </summary>
    Public Function DateTimeStrVN1(ByVal tmp As Object) As String
        If (IsDBNull(tmp)) Then Return ""
        Dim ngay, thang, nam, gio, phut As Integer
        '35942400	= 12*31*24*3600
        '2764800	= 31*24*3600
        '86400		= 24*3600
        '3600		= 3600

        nam = Int(tmp / 35942400L)
        tmp = tmp - (nam * 35942400L)
        thang = Int(tmp / 2764800)
        tmp = tmp - (thang * 2764800)
        ngay = Int(tmp / 86400)
        tmp = tmp - (ngay * 86400)
        gio = Int(tmp / 3600)
        tmp = tmp - (gio * 3600)
        phut = Int(tmp / 60)
        nam = nam + 1976
        DateTimeStrVN1 = Right("0" & ngay, 2) & "/" & Right("0" & thang, 2) & "/" & nam & " " & Right("0" & gio, 2) & ":" & Right("0" & phut, 2) & ":00"
    End Function
    ' E-Invoice Encode and decode
    ' ============================================================================
    Const constEINVDate As Long = 1520726400
    ''' <summary>
    ''' 33 symbols: the letters A to Z except O, then the digits 2 to 9. The position of a symbol is
    ''' its digit value in EINVEncode and EINVDecode.
    ''' </summary>
    Dim alphabetArray As String() = {"A", "B", "C", "D", "E", "F", "G", "H", "I", "J", _
                                     "K", "L", "M", "N", "P", "Q", "R", "S", "T", "U", _
                                     "V", "W", "X", "Y", "Z", "2", "3", "4", "5", "6", _
                                     "7", "8", "9"}

    ''' <summary>
    ''' Linear search of alphabetArray. It returns the first matching index, or -1 when ch is not in
    ''' the table.
    ''' </summary>
    Public Function CharIndexOf(ByVal ch As Char) As Integer
        Dim i As Integer
        CharIndexOf = -1
        For i = 0 To UBound(alphabetArray)
            If alphabetArray(i) = ch Then
                CharIndexOf = i
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Negative inp gives "". An expDate below constEINVDate gives the "U_COMPANY" session value, a
    ''' dot and the plain number, which requires a current HTTP context with a session. Otherwise
    ''' inp is written in base alphabetLength, least significant symbol first. For example, 70 gives
    ''' 70 Mod 32 = 6 ("G"), then 2 ("C"), so the result is "GC". Zero gives "A".
    ''' </summary>
    Public Function EINVEncode(ByVal inp As Long, ByVal expDate As Long) As String
        ' Return empty string if inp < 0
        ' Return company.inp if expDate < constEINVDate
        ' else calculate alphabet code.
        If inp < 0 Then Return ""
        If expDate < constEINVDate Then
            Return System.Web.HttpContext.Current.Session("U_COMPANY") & "." & CStr(inp)
        End If
        ' alphabetLength is UBound of the table, 32, and both encoding and decoding must use this
        ' same base.
        Dim alphabetLength As Integer = UBound(alphabetArray)
        Dim mResult As String = ""
        Dim model As Integer
        Dim sKem As String
        If inp = 0 Then Return "" & alphabetArray(0)
        Do While inp > 0
            model = inp Mod alphabetLength
            inp = Int(inp / alphabetLength)
            sKem = alphabetArray(model)
            mResult &= sKem
        Loop
        Return mResult
    End Function

    ''' <summary>
    ''' Reverses EINVEncode by reading from the last character back to the first. "GC" gives 2 and
    ''' then 2*32 + 6 = 70. Below constEINVDate the text comes back unchanged. A character not in
    ''' the table contributes a digit of -1.
    ''' </summary>
    Public Function EINVDecode(ByVal encoded As String, ByVal expDate As Long) As String
        If expDate < constEINVDate Then Return encoded
        Dim alphabetLength As Integer = UBound(alphabetArray)
        Dim i As Integer
        Dim result As Long = 0
        Dim ch As Char
        Dim idx As Integer
        For i = encoded.Length - 1 To 0 Step -1
            ch = encoded.Chars(i)
            idx = CharIndexOf(ch)
            result = result * alphabetLength + idx
        Next
        Return CStr(result)
    End Function
    ' ============================================================================
    Public Function CallJSONService(ByRef Host As String, ByVal Schedule As String, ByVal CompPos As String, ByVal brandName As String, ByVal phoneNumber As String, ByVal msgText As String, ByVal timeout As Integer, ByRef erMsg As String) As Integer
        Dim retStr As Integer = -1
        Try
            Dim result As String
            Dim req As HttpWebRequest
            Dim stream As Stream
            Dim eds As Byte()
            ' The values are concatenated into the JSON without escaping, so they must not contain
            ' quotes or backslashes.
            Dim mystr As String = "{""date_scheduled"": """ + Schedule + """,""data"":[{""external_id"": """ + CompPos + """,""brand_name"": """ + brandName + """,""phone"": """ + phoneNumber + """,""message"": """ + msgText + """}]}"
            eds = System.Text.Encoding.UTF8.GetBytes(mystr) 'encode str as utf-8
            req = DirectCast(WebRequest.Create(Host), HttpWebRequest) 'Create a new request to the above mentioned URL
            req.Method = "POST"
            req.ContentType = "application/json"
            ' GetByteCount gives the same UTF-8 length as eds.Length, so the header matches the
            ' bytes written.
            req.ContentLength = System.Text.Encoding.UTF8.GetByteCount(mystr)
            req.Timeout = timeout
            '   Get the request stream. 
            stream = req.GetRequestStream()
            stream.Write(eds, 0, eds.Length)
            stream.Close()
            ' now send it  and retreive response

            Dim response As HttpWebResponse = DirectCast(req.GetResponse(), HttpWebResponse)
            stream = response.GetResponseStream()
            Dim reader As StreamReader = New StreamReader(stream)
            result = reader.ReadToEnd()
            retStr = ExtractResult(result)
            reader.Close()
            stream.Close()
            response.Close()
        Catch ex As Exception
            erMsg = ex.ToString
            Return -1
        End Try
        Return retStr
    End Function
    ''' <summary>
    ''' Removes every space, takes the text before the first comma, and converts the part after its
    ''' first colon to Integer. For example, {"status": 1, "id": 9} gives 1. An empty reply gives
    ''' -1, and a non-numeric value throws.
    ''' </summary>
    Public Function ExtractResult(ByRef result As String) As Integer
        Dim ret = -1
        If result <> "" Then
            Dim mytmp As String() = Split(Replace(result, " ", ""), ",")
            Dim res As String() = Split(mytmp(0), ":")
            ret = res(1)
        Else
            ret = -1
        End If
        Return ret

    End Function
    ''' <summary>
    ''' Host must already end in a query string, because the parameters are appended with "&amp;".
    ''' The values are not URL-encoded. Returns the raw response body, or "-1" after storing the
    ''' exception text in erMsg.
    ''' </summary>
    Public Function CallJSONServiceGet(ByRef Host As String, ByVal status As Integer, ByVal date_started As String, ByVal date_ended As String, ByVal limit As Integer, ByVal timeout As Integer, ByRef erMsg As String) As String
        Dim retStr As String = ""
        Try
            Dim outStream As New MemoryStream
            Dim b() As Byte = Nothing
            Dim chunk(1000) As Byte
            Dim mystr As String = Host & "&status=" & status & "&date_started=" & date_started & "&date_ended=" & date_ended & "&limit=" & limit
            Dim eds As Byte()
            eds = System.Text.Encoding.UTF8.GetBytes(mystr) 'encode str as utf-8
            Dim req As HttpWebRequest = DirectCast(WebRequest.Create(mystr), HttpWebRequest)
            'Create a new request to the above mentioned URL
            req.Method = "GET"
            req.Timeout = timeout 'Now send it and retreive response

            Dim response As HttpWebResponse = DirectCast(req.GetResponse(), HttpWebResponse)
            Dim stream As Stream = response.GetResponseStream()
            Dim reader As StreamReader = New StreamReader(stream)
            retStr = reader.ReadToEnd()
            reader.Close()
            stream.Close()
            response.Close()
        Catch ex As Exception
            erMsg = ex.ToString
            Return "-1"
        End Try
        Return retStr
    End Function
    ''' <summary>
    ''' Splits a reply into records at each "[{" and skips the first two pieces, so the array holds
    ''' one entry fewer than the number of "[{" markers. An input with fewer than two markers gives
    ''' an empty array, and "" gives Nothing.
    ''' </summary>
    Public Function SplitJSON(ByVal str As String) As String()
        If (str <> "") Then
            Dim smstrim As String = str

            ' These remove the two-character escape sequences \n and \r from the JSON text, not
            ' real line breaks.
            smstrim = smstrim.Replace("\n", "")
            smstrim = smstrim.Replace("\r", "")
            smstrim = smstrim.Replace("[{", "^")
            Dim mypart As String() = Split(smstrim, "^")
            Dim myret(Math.Max(mypart.Length - 3, -1)) As String
            For i As Integer = 2 To mypart.Length - 1
                mypart(i) = mypart(i).Replace("}]}", "^")
                mypart(i) = mypart(i).Replace("^]}", "")
                If (mypart(i).IndexOf("sms") > 0) Then
                    myret(i - 2) = Replace(mypart(i).Substring(0, mypart(i).IndexOf("sms") - 2), "|", "Ѡ")
                Else
                    myret(i - 2) = Replace(mypart(i), "|", "Ѡ")
                End If
                If (mypart(i).IndexOf("^") > 0) Then
                    ' Each stored entry is its piece cut at the first "^" (which the "}]}" closing
                    ' became), with every "|" replaced by "Ѡ".
                    myret(i - 2) = Replace(mypart(i).Substring(0, mypart(i).IndexOf("^")), "|", "Ѡ")
                Else
                    myret(i - 2) = Replace(mypart(i), "|", "Ѡ")
                End If
            Next
            Return myret
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Pads the first two "-" separated parts to two characters and the third to four characters
    ''' with a single leading zero, so "5-3-2020" becomes "05-03-2020". The input needs at least
    ''' three parts.
    ''' </summary>
    Public Function DateSpirit(ByRef datestr As String) As String
        Dim myarr As String() = Split(datestr, "-")
        Dim ret As String = IIf(myarr(0).Length = 2, myarr(0), "0" & myarr(0)) & "-" & IIf(myarr(1).Length = 2, myarr(1), "0" & myarr(1)) & "-" & IIf(myarr(2).Length = 4, myarr(2), "0" & myarr(2))
        Return ret
    End Function
    ''' <summary>
    ''' Pads each of the first three ":" separated parts with one leading zero unless it is exactly
    ''' two characters, so "7:5:9" becomes "07:05:09".
    ''' </summary>
    Public Function TimeSpirit(ByRef datestr As String) As String
        Dim myarr As String() = Split(datestr, ":")
        Dim ret As String = IIf(myarr(0).Length = 2, myarr(0), "0" & myarr(0)) & ":" & IIf(myarr(1).Length = 2, myarr(1), "0" & myarr(1)) & ":" & IIf(myarr(2).Length = 2, myarr(2), "0" & myarr(2))
        Return ret
    End Function
    ''' <summary>
    ''' Rearranges an eight-character year-month-day string, so "20200315" gives "15/03/2020". Any
    ''' other length returns -1 converted to the string "-1".
    ''' </summary>
    Public Function VNPTDate2AyDate(ByRef Str As String) As String
        If Len(Str) <> 8 Then Return -1
        Dim retStr As String = ""
        retStr = retStr + Right(Str, 2) + "/"
        retStr = retStr + Mid(Str, 5, 2) + "/"
        retStr = retStr + Left(Str, 4)
        Return retStr
    End Function
End Module
