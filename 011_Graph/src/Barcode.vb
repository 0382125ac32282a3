' Renders a text string as a barcode image: each character is looked up in a table of narrow and
' wide patterns and drawn as alternating black bars and white spaces on a white bitmap, with the
' text printed underneath. The constructors only store the text, sizes and offset. createBarcode
' does all the drawing and calls barcode39 once per character, including an asterisk added at each
' end.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Math
Public Class Barcode

    ''' <summary>
    ''' Text to encode. It is uppercased at draw time, and the parameterless constructor sets it to
    ''' NONE.
    ''' </summary>
    Private txtBarcode As String
    ''' <summary>
    ''' Height of the whole bitmap.
    ''' </summary>
    Private HeightBarcode As Integer
    ''' <summary>
    ''' Height of every bar and also the y position of the caption, so the caption is visible only
    ''' when this is less than HeightBarcode.
    ''' </summary>
    Private HeightTextBarcode As Integer
    Private WidthBarcode As Integer
    ''' <summary>
    ''' x offsets only the white background fill, while y sets the top of every bar; the bars and
    ''' the caption always start at a fixed x.
    ''' </summary>
    Private x As Integer
    Private y As Integer

    Public Sub New()
        txtBarcode = "NONE"
        HeightBarcode = 70
        HeightTextBarcode = 50
        WidthBarcode = 300
        x = 0
        y = 0
    End Sub
    Public Sub New(ByVal strBarcode As String)
        txtBarcode = strBarcode
        HeightBarcode = 70
        HeightTextBarcode = 50
        WidthBarcode = 300
        x = 0
        y = 0
    End Sub
    ''' <summary>
    ''' In this parameter order, the bar and caption height comes before the bitmap height.
    ''' </summary>
    Public Sub New(ByVal strBarcode As String, ByVal HeightTxt As Integer, ByVal Height As Integer, ByVal Width As Integer)
        txtBarcode = strBarcode
        HeightBarcode = Height
        HeightTextBarcode = HeightTxt
        WidthBarcode = Width
        x = 0
        y = 0
    End Sub
    Public Sub New(ByVal strBarcode As String, ByVal HeightTxt As Integer, ByVal Height As Integer, ByVal Width As Integer, ByVal xb As Integer, ByVal yb As Integer)
        txtBarcode = strBarcode
        HeightBarcode = Height
        HeightTextBarcode = HeightTxt
        WidthBarcode = Width
        x = xb
        y = yb
    End Sub

    Public Function createBarcode() As Bitmap
        ' Assigning to the function name sets the return value, so the bitmap drawn on below is
        ' the one returned when the function ends.
        createBarcode = New Bitmap(WidthBarcode, HeightBarcode)

        Dim newGrap = Graphics.FromImage(createBarcode)
        newGrap.FillRectangle(New SolidBrush(System.Drawing.Color.White), x, y, WidthBarcode, HeightBarcode)

        Dim i As Integer
        Dim j As Integer
        Dim tmpBarcodeStr, tmpStr As String
        Dim BarcodeDefaultX As Integer

        ' The asterisks wrap the text as start and stop characters, so even empty text yields two
        ' patterns.
        Dim tmpBarcodeStr2 As String = "*" & txtBarcode & "*"
        Dim X_Scale As Integer = 1
        Dim CharaterGap As Integer = 3
        j = Len(tmpBarcodeStr2)
        tmpBarcodeStr2 = tmpBarcodeStr2.ToUpper

        ' Bars start 10 pixels from the left. X_Scale is the narrow width in pixels, and a wide
        ' element is CharaterGap times that.
        BarcodeDefaultX = 10 * X_Scale
        For i = 1 To j
            tmpStr = Mid(tmpBarcodeStr2, i, 1)
            tmpBarcodeStr = barcode39(tmpStr)

            ' barchk flips after every element, starting True, so elements 1, 3, 5, 7 and 9 are
            ' drawn as black bars and elements 2, 4, 6 and 8 are spaces that only advance the
            ' position. A pattern with three w and six n therefore spans 3*3 + 6*1 = 15 pixels.
            Dim barchk As Boolean = True
            For k = 1 To Len(tmpBarcodeStr)
                If barchk = True Then
                    If Mid(tmpBarcodeStr, k, 1) = "w" Then
                        newGrap.FillRectangle(New SolidBrush(System.Drawing.Color.Black), BarcodeDefaultX, y, CharaterGap * X_Scale, HeightTextBarcode)
                        BarcodeDefaultX = BarcodeDefaultX + CharaterGap * X_Scale
                    End If
                    If Mid(tmpBarcodeStr, k, 1) = "n" Then
                        newGrap.FillRectangle(New SolidBrush(System.Drawing.Color.Black), BarcodeDefaultX, y, X_Scale, HeightTextBarcode)
                        BarcodeDefaultX = BarcodeDefaultX + X_Scale
                    End If
                Else
                    If Mid(tmpBarcodeStr, k, 1) = "w" Then
                        BarcodeDefaultX = BarcodeDefaultX + CharaterGap * X_Scale
                    End If
                    If Mid(tmpBarcodeStr, k, 1) = "n" Then
                        BarcodeDefaultX = BarcodeDefaultX + X_Scale
                    End If
                End If
                If barchk = True Then
                    barchk = False
                Else
                    barchk = True
                End If
            Next

            ' One narrow space separates characters, so a 15-pixel pattern takes 16 pixels in all.
            ' For example, "*A*" runs from x = 10 to x = 58.
            BarcodeDefaultX = BarcodeDefaultX + X_Scale
        Next

        Dim Font1 = New Font("Tahoma", 10)
        ' The caption drops every asterisk, including any in the input, and is drawn at x = 10 and
        ' y = HeightTextBarcode, directly below the bars.
        newGrap.DrawString(Replace(tmpBarcodeStr2, "*", ""), Font1, New SolidBrush(Color.Black), 10, HeightTextBarcode)

    End Function

    ''' <summary>
    ''' Returns the nine-element pattern for one character. Any character not listed, including
    ''' lowercase that was not uppercased, returns an empty string, which draws nothing but still
    ''' receives the one-pixel gap.
    ''' </summary>
    Private Function barcode39(ByVal A As String) As String
        barcode39 = ""
        Select Case A
            Case "0"
                barcode39 = "nnnwwnwnn"
            Case "1"
                barcode39 = "wnnwnnnnw"
            Case "2"
                barcode39 = "nnwwnnnnw"
            Case "3"
                barcode39 = "wnwwnnnnn"
            Case "4"
                barcode39 = "nnnwwnnnw"
            Case "5"
                barcode39 = "wnnwwnnnn"
            Case "6"
                barcode39 = "nnwwwnnnn"
            Case "7"
                barcode39 = "nnnwnnwnw"
            Case "8"
                barcode39 = "wnnwnnwnn"
            Case "9"
                barcode39 = "nnwwnnwnn"
            Case "A"
                barcode39 = "wnnnnwnnw"
            Case "B"
                barcode39 = "nnwnnwnnw"
            Case "C"
                barcode39 = "wnwnnwnnn"
            Case "D"
                barcode39 = "nnnnwwnnw"
            Case "E"
                barcode39 = "wnnnwwnnn"
            Case "F"
                barcode39 = "nnwnwwnnn"
            Case "G"
                barcode39 = "nnnnnwwnw"
            Case "H"
                barcode39 = "wnnnnwwnn"
            Case "I"
                barcode39 = "nnwnnwwnn"
            Case "J"
                barcode39 = "nnnnwwwnn"
            Case "K"
                barcode39 = "wnnnnnnww"
            Case "L"
                barcode39 = "nnwnnnnww"
            Case "M"
                barcode39 = "wnwnnnnwn"
            Case "N"
                barcode39 = "nnnnwnnww"
            Case "O"
                barcode39 = "wnnnwnnwn"
            Case "P"
                barcode39 = "nnwnwnnwn"
            Case "Q"
                barcode39 = "nnnnnnwww"
            Case "R"
                barcode39 = "wnnnnnwwn"
            Case "S"
                barcode39 = "nnwnnnwwn"
            Case "T"
                barcode39 = "nnnnwnwwn"
            Case "U"
                barcode39 = "wwnnnnnnw"
            Case "V"
                barcode39 = "nwwnnnnnw"
            Case "W"
                barcode39 = "wwwnnnnnn"
            Case "X"
                barcode39 = "nwnnwnnnw"
            Case "Y"
                barcode39 = "wwnnwnnnn"
            Case "Z"
                barcode39 = "nwwnwnnnn"
            Case "-"
                barcode39 = "nwnnnnwnw"
            Case "."
                barcode39 = "wwnnnnwnn"
            Case " "
                barcode39 = "nwwnnnwnn"
            Case "*"
                barcode39 = "nwnnwnwnn"
            Case "$"
                barcode39 = "nwnwnwnnn"
            Case "/"
                barcode39 = "nwnwnnnwn"
            Case "+"
                barcode39 = "nwnnnwnwn"
            Case "%"
                barcode39 = "nnnwnwnwn"
        End Select
    End Function

End Class
