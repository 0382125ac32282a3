''' <summary>
''' Spells amounts out in words for printing, in Vietnamese (as HTML numeric entities), Lao or
''' English. The two-argument bang_chu splits an amount into a signed whole part and rounded
''' hundredths, then picks a word set by currency code. Each language's driver splits the whole part
''' into billions, millions, thousands and ones groups. It passes each group to a matching
''' three-digit reader (tr, tr_LAO, tr_ENG) and joins the non-empty groups with scale words. Zero is
''' caught before grouping because every reader returns an empty string for zero.
''' </summary>
Public Module Printutils
    'Read 3 digits from 0 - 999
    Private Function tr(ByVal number As Double) As String
        ' Indexed by digit; slot 0 is empty so a zero digit adds nothing.
        Dim nummArr() As String = {"", "m&#7897t", "hai", "ba", "b&#7889n", "n&#259m", _
                        "sáu", "b&#7843y", "tám", "chín"}
        Dim temp As String
        If Int(number / 100) > 0 Then
            temp = nummArr(Int(number / 100)) & " tr&#259m "
        Else
            temp = ""
        End If

        ' With a zero tens digit, the linking word is added only when there are hundreds and a
        ' non-zero units digit: 105 gets the link, while 5 and 100 do not.
        If Int((number Mod 100) / 10) = 0 Then
            If Int(number / 10) > 0 Then
                If (Int(number Mod 10)) > 0 Then
                    temp = temp & " linh "
                End If
            End If
        ElseIf Int((number Mod 100) / 10) = 1 Then
            temp = temp & "m&#432&#7901i "
        Else
            temp = temp & nummArr(Int((number Mod 100) / 10)) & " "
        End If

        ' With a zero units digit, the tens-suffix word is appended only for tens 2-9, so 20 ends
        ' with it and 10 ends after its fixed word.
        If Int(number Mod 10) = 0 Then
            If Int((number Mod 100) / 10) > 0 Then
                If Int((number Mod 100) / 10) > 1 Then
                    temp = temp & "m&#432&#417i"
                End If
            End If
        Else
            ' For tens 2-9 the tens-suffix comes before the units word, e.g. 23 is digit word,
            ' suffix, digit word.
            If (Int((number Mod 100) / 10)) > 1 Then
                temp = temp & "m&#432&#417i "
            End If

            ' Alternate units forms for 1, 4 and 5 apply only after a non-zero tens digit, so 101
            ' uses the plain digit word. The form for one differs between tens 1 and tens 2-9, and
            ' four changes form only for tens 2-9.
            If Int((number Mod 100) / 10) > 0 Then
                If Int((number Mod 10)) = 1 Then
                    If Int((number Mod 100) / 10) = 1 Then
                        temp = temp & "m&#7897t"
                    Else
                        temp = temp & "m&#7889t"
                    End If
                ElseIf Int((number Mod 10)) = 4 Then
                    If Int((number Mod 100) / 10) > 1 Then
                        temp = temp & "t&#432"
                    Else
                        temp = temp & "b&#7889n"
                    End If
                ElseIf Int((number Mod 10)) = 5 Then
                    temp = temp & "l&#259m"
                Else
                    temp = temp & nummArr(Int(number Mod 10))
                End If
            Else
                temp = temp & nummArr(Int(number Mod 10))
            End If
        End If

        tr = temp
    End Function

    ''' <summary>
    ''' Math.Round rounds to even on .5 by default, and any fraction is discarded here.
    ''' </summary>
    Public Function bang_chu(ByVal no As Double) As String
        Dim ty As Integer = 1000000000
        Dim trieu As Integer = 1000000
        Dim ngan As Integer = 1000
        Dim donvi As Integer = 1

        Dim dDouble As Double = Math.Round(no)  ' Fixed the number error.
        Dim num As Double
        Dim Prefix As String

        ' Return "Không" if the number is zero.
        If dDouble = 0 Then
            bang_chu = "Không"
            bang_chu = "Không"
            Exit Function
        End If

        ' Convert negative number to its absolute.
        If dDouble < 0 Then
            Prefix = "Âm "
            dDouble = -1 * dDouble
        Else
            Prefix = ""
        End If

        ' Get the number as int type
        num = dDouble

        Dim So1Double, So2Double, So3Double, So4Double As Integer
        ' Holds the remainder below one billion, taken from the fractional part of num / ty and
        ' converted to Integer. For 1234567 it is 1234567, which then splits into millions 1,
        ' thousands 234 and ones 567.
        So1Double = (num / ty - Int(num / ty)) * ty
        Dim So1, So2, So3, So4 As String
        So1 = tr(Int(num / ty))              ' Read the billions
        So2 = tr(Int(So1Double / trieu))              ' Read the millions
        So3 = tr(Int((So1Double Mod trieu) / ngan))   ' Read the thousands
        So4 = tr(Int(So1Double Mod ngan))              ' Read the ones

        ' Scale words follow only non-empty groups, so zero groups vanish: 1000000 reads as the
        ' millions group plus its scale word and nothing after.
        bang_chu = Prefix & So1
        If So1 <> "" Then bang_chu = bang_chu & " t&#7927 "
        bang_chu = bang_chu & So2
        If So2 <> "" Then bang_chu = bang_chu & " tri&#7879u "
        bang_chu = bang_chu & So3
        If So3 <> "" Then bang_chu = bang_chu & " ngàn "
        bang_chu = bang_chu & So4

        ' Upper-cases the first character, which is the negative prefix's when one is present.
        If bang_chu <> "" Then
            bang_chu = UCase(Left(bang_chu, 1)) & Right(bang_chu, Len(bang_chu) - 1)
        End If
    End Function

    ''' <summary>
    ''' Uses the same three-slot scheme as tr but with no linking word. Tens 0 adds nothing, tens 1
    ''' and 2 have fixed words, and tens 3-9 are a digit word plus the tens word. A units 1 after a
    ''' non-zero tens digit takes a distinct form (21), while 1 and 101 use the plain digit word.
    ''' </summary>
    Private Function tr_LAO(ByVal number As Long) As String
        Dim nummArr() As String = {"", "ໜຶ່ງ", "ສອງ", "ສາມ", "ສີ່", "ຫ້າ", "ຫົກ", "ເຈັດ", "ແປດ", "ເກົ້າ"}

        Dim temp As String
        If Int(number / 100) > 0 Then
            temp = nummArr(Int(number / 100)) & "ຮ້ອຍ"
        Else
            temp = ""
        End If

        If Int((number Mod 100) / 10) = 0 Then

        ElseIf Int((number Mod 100) / 10) = 1 Then
            temp = temp & "ສິບ"
        ElseIf Int((number Mod 100) / 10) = 2 Then
            temp = temp & "ຊາວ"
        Else
            temp = temp & nummArr(Int((number Mod 100) / 10)) & "ສິບ"
        End If

        If Int(number Mod 10) <> 0 Then
            If Int(number Mod 10) = 1 Then
                If Int((number Mod 100) / 10) = 0 Then
                    temp = temp & nummArr(Int(number Mod 10))
                Else
                    temp = temp & "ເອັດ"
                End If
            Else
                temp = temp & nummArr(Int(number Mod 10))
            End If
        End If

        tr_LAO = temp
    End Function

    Private Function bang_chu_LAO(ByVal no As Double) As String
        If no = 0 Then
            Return "ສູນ"
        End If

        Dim ty As Integer = 1000000000
        Dim trieu As Integer = 1000000
        Dim ngan As Integer = 1000
        Dim donvi As Integer = 1
        Dim tmpString As String
        Dim Cents As Double
        ' Int floors, so this is the whole part; Cents is the remaining hundredths rounded to a
        ' whole number, e.g. 0.25 gives 0 and 25.
        Dim dDouble As Double = Int(no)  ' Fixed the number error.

        Cents = Math.Round(Math.Abs(no * 100) - dDouble * 100, 0)

        Dim NumDouble As Double
        Dim Prefix As String
        ' A zero whole part with a fraction gives the zero word, a connector, then the hundredths
        ' read by a recursive call, which has no fraction of its own and stops there.
        If dDouble = 0 Then
            bang_chu_LAO = "ສູນ"
            If Cents > 0 Then
                bang_chu_LAO = bang_chu_LAO & "ຈຳ" & bang_chu_LAO(Cents)
            End If
            Exit Function
        End If

        ' Convert negative number to its absolute.
        If dDouble < 0 Then
            Prefix = "(​ລົ​ບ) "
            dDouble = -1 * dDouble
        Else
            Prefix = ""
        End If

        ' Get the number as int type
        NumDouble = dDouble

        Dim So1Double, So2Double, So3Double, So4Double As Integer
        So1Double = (NumDouble / ty - Int(NumDouble / ty)) * ty
        Dim So1, So2, So3, So4 As String

        So1 = tr_LAO(Int(NumDouble / ty))              ' Read the billions
        So2 = tr_LAO(Int(So1Double / trieu))              ' Read the millions
        So3 = tr_LAO(Int((So1Double Mod trieu) / ngan))   ' Read the thousands
        So4 = tr_LAO(Int(So1Double Mod ngan))              ' Read the ones

        ' Joins groups and scale words with no spaces between them, skipping empty groups as
        ' bang_chu does.
        tmpString = Prefix & So1
        If So1 <> "" Then tmpString = tmpString & "ຕື້"
        tmpString = tmpString & So2
        If So2 <> "" Then tmpString = tmpString & "ລ້ານ"
        tmpString = tmpString & So3
        If So3 <> "" Then tmpString = tmpString & "ພັນ"
        tmpString = tmpString & So4

        If tmpString <> "" Then
            If Right(tmpString, 2) = ", " Then
                tmpString = Left(tmpString, Len(tmpString) - 2) & " "
            End If
            tmpString = UCase(Left(tmpString, 1)) & Right(tmpString, Len(tmpString) - 1)
        End If
        bang_chu_LAO = tmpString
    End Function

    ''' <summary>
    ''' Digit words have no leading space while teen and tens words carry one, so 342 gives "three
    ''' hundred forty-two" and 15 alone gives " fifteen". With tens 0, a space is inserted only
    ''' between a hundreds part and a units word, so 105 gives "one hundred five". Zero gives an
    ''' empty string.
    ''' </summary>
    Private Function tr_ENG(ByVal number As Long) As String
        Dim nummArr() As String = {"", "one", "two", "three", "four", "five", "six", "seven", "eight", "nine"}
        Dim valueTeen() As String = {" ten", " eleven", " twelve", " thirteen", " fourteen", " fifteen", " sixteen", " seventeen", " eighteen", " nineteen"}
        ' Slots 0 and 1 stay empty; tens 1 is read from valueTeen instead.
        Dim tycuoi() As String = {"", "", " twenty", " thirty", " forty", " fifty", " sixty", " seventy", " eighty", " ninety"}

        Dim temp As String
        If Int(number / 100) > 0 Then
            temp = nummArr(Int(number / 100)) & " hundred"
        Else
            temp = ""
        End If

        If Int((number Mod 100L) / 10) = 0 Then
            If temp <> "" AndAlso Int(number Mod 10) > 0 Then temp = temp & " "
            temp = temp & nummArr(Int(number Mod 10))
        ElseIf Int((number Mod 100L) / 10) = 1 Then
            temp = temp & valueTeen(Int(number Mod 10))
        ElseIf Int(number Mod 10) = 0 Then
            temp = temp & tycuoi(Int((number Mod 100L) / 10))
        Else
            temp = temp & tycuoi(Int((number Mod 100L) / 10)) & "-" & nummArr(Int(number Mod 10L))
        End If

        tr_ENG = temp
    End Function

    ''' <summary>
    ''' Mirrors bang_chu_LAO: a zero whole part with hundredths yields "zero point" followed by the
    ''' reading of the hundredths, e.g. 25 for 0.25.
    ''' </summary>
    Private Function bang_chu_ENG(ByVal no As Double) As String
        If no = 0 Then
            Return "zero"
        End If

        Dim ty As Integer = 1000000000
        Dim trieu As Integer = 1000000
        Dim ngan As Integer = 1000
        Dim donvi As Integer = 1

        Dim tmpString As String
        Dim Cents As Double
        Dim dDouble As Double = Int(no)  ' Fixed the number error.

        Cents = Math.Round(Math.Abs(no * 100) - dDouble * 100, 0)

        Dim NumDouble As Double
        Dim Prefix As String
        If dDouble = 0 Then
            bang_chu_ENG = "zero"
            If Cents > 0 Then
                bang_chu_ENG = bang_chu_ENG & " point " & bang_chu_ENG(Cents)
            End If
            Exit Function
        End If

        ' Convert negative number to its absolute.
        If dDouble < 0 Then
            Prefix = "(negative) "
            dDouble = -1 * dDouble
        Else
            Prefix = ""
        End If

        ' Get the number as int type
        NumDouble = dDouble

        Dim So1Double, So2Double, So3Double, So4Double As Integer
        So1Double = (NumDouble / ty - Int(NumDouble / ty)) * ty
        Dim So1, So2, So3, So4 As String
        So1 = tr_ENG(CLng(Int(NumDouble / ty)))              ' Read the billions
        So2 = tr_ENG(CLng(Int(So1Double / trieu)))              ' Read the millions
        So3 = tr_ENG(CLng(Int((So1Double Mod trieu) / ngan)))   ' Read the thousands
        So4 = tr_ENG(CLng(Int(So1Double Mod ngan)))              ' Read the ones

        ' Scale words carry spaces on both sides, so 2000005 reads "two million five".
        tmpString = Prefix & So1
        If So1 <> "" Then tmpString = tmpString & " billion "
        tmpString = tmpString & So2
        If So2 <> "" Then tmpString = tmpString & " million "
        tmpString = tmpString & So3
        If So3 <> "" Then tmpString = tmpString & " thousand "
        tmpString = tmpString & So4

        bang_chu_ENG = tmpString
    End Function

    ''' <summary>
    ''' Splits the absolute value into a whole part and hundredths rounded to an integer, then
    ''' restores the sign on the whole part only. For example, -12.5 gives ForVND -12 and ForUSD 50.
    ''' </summary>
    Public Function bang_chu(ByVal num1 As Double, ByRef Curr As String) As String
        Dim ForVND As Long
        Dim ForUSD As Integer
        Dim Scale As Integer = IIf(num1 < 0, -1, +1)
        ForVND = Int(Math.Abs(num1))
        ForUSD = CInt(Math.Round((Math.Abs(num1) - ForVND) * 100))
        ForVND = ForVND * Scale

        ' An empty code falls back to the Lao reading. LAK and VND read only the whole part, so
        ' the hundredths are dropped; VND goes through the one-argument bang_chu. USD and THB add
        ' a cents or satang clause only when the hundredths are above zero, otherwise they end
        ' with a period.
        If Curr = "" OrElse Curr = "LAK" Then
            Return bang_chu_LAO(CDbl(ForVND)) & " ກີບ."
        ElseIf Curr = "VND" Then
            Return bang_chu(ForVND) & " &#273&#7891ng."
        ElseIf Curr = "USD" Then
            Return (bang_chu_ENG(CDbl(ForVND)) & " dollars ") & IIf(ForUSD > 0, "and " & bang_chu_ENG(CDbl(ForUSD)) & " cents.", ".")
        ElseIf Curr = "THB" Then
            Return (bang_chu_ENG(CDbl(ForVND)) & " baht ") & IIf(ForUSD > 0, "and " & bang_chu_ENG(CDbl(ForUSD)) & " satang.", ".")
        End If

        ' Any other currency code returns this fixed text.
        Return "[Unknown language]"
    End Function

End Module
