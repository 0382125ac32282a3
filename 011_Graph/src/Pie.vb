' Draws a fixed five-slice pie chart with percentage labels and a caption onto a new white bitmap.
' The constructors only store the caption and sizes. CreatePie converts each value in chart to
' degrees, fills the slices one after another, places each label by the quadrant of the slice's
' middle angle, and returns the bitmap, which is also kept in objBitmap.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Math
Public Class Pie

    Private txtPie As String
    Private HeightPie As Integer
    Private WidthPie As Integer
    Private HeightImage As Integer
    Private WidthImage As Integer
    Private objBitmap As Bitmap
    ''' <summary>
    ''' These percentages sum to 100, and each point is 3.6 degrees. The loop runs over chart, so
    ''' only the first five colors are used.
    ''' </summary>
    Dim chart() As Double = {10, 20, 35, 5, 30}
    Dim chartColor() As Color = {Color.Black, Color.BlanchedAlmond, Color.Blue, Color.Brown, Color.Cyan, Color.Red}

    Public Sub New()
        txtPie = "NONE"
        HeightPie = 200
        WidthPie = 200
        HeightImage = 300
        WidthImage = 300

    End Sub
    Public Sub New(ByVal iTxt As String)
        txtPie = iTxt
        HeightPie = 200
        WidthPie = 200
        HeightImage = 300
        WidthImage = 300
    End Sub
    Public Sub New(ByVal iTxt As String, ByVal iHeightPie As Integer, ByVal iHeightImage As Integer, ByVal iWidthPie As Integer, ByVal iWidthImage As Integer)
        txtPie = iTxt
        HeightPie = iHeightPie
        WidthPie = iWidthPie
        HeightImage = iHeightImage
        WidthImage = iWidthImage
    End Sub

    Public Function CreatePie() As Bitmap
        Dim MyPen As New Pen(Color.Red)
        Dim MyWhiteBrush As New SolidBrush(Color.White)
        Dim MyBrush As New SolidBrush(Color.Red)
        Dim MyBrushText As New SolidBrush(Color.Red)
        Dim MyFont As New Font("Tahoma", 10)
        objBitmap = New Bitmap(WidthImage, HeightImage)
        Dim grap As Graphics = Graphics.FromImage(objBitmap)
        grap.FillRectangle(MyWhiteBrush, 0, 0, WidthImage, HeightImage)
        Dim startAngle As Integer = 0
        ' Sweeps are rounded to whole degrees and added to startAngle: 36, 72, 126, 18 and 108,
        ' which together close the circle at 360.
        For i As Integer = 0 To UBound(chart)
            ' A new brush is made for each slice and the previous one disposed; the red brush
            ' created above is disposed before it is ever used.
            MyBrush.Dispose()
            MyBrush = New SolidBrush(chartColor(i))
            grap.FillPie(MyBrush, 5, 5, WidthPie - 10, HeightPie - 10, startAngle, CInt(chart(i) * 3.6))

            ' For the first slice the middle angle is 18, so with WidthPie 200, x = y = CInt(16.2)
            ' + 100 = 116. Every quadrant offsets by WidthPie, including for y.
            Dim midAngle As Integer = CInt(chart(i) * 3.6 / 2) + startAngle
            Dim x, y As Integer
            If (midAngle >= 0) And (midAngle < 90) Then
                x = CInt(midAngle * 0.9) + (WidthPie / 2)
                y = CInt(midAngle * 0.9) + (WidthPie / 2)
            ElseIf (midAngle >= 90) And (midAngle < 180) Then
                x = Abs(midAngle - 180) * 0.9
                y = CInt(Abs(midAngle - 180) * 0.9) + (WidthPie / 2)
            ElseIf (midAngle >= 180) And (midAngle < 270) Then
                x = Abs(midAngle - 270) * 0.9
                y = Abs(midAngle - 270) * 0.9
            ElseIf (midAngle >= 270) Then
                x = CInt(Abs(midAngle - 360) * 0.9) + (WidthPie / 2)
                y = Abs(midAngle - 360) * 0.9
            End If
            grap.DrawString(CStr(chart(i)) & "%", MyFont, MyBrushText, x, y)

            startAngle = startAngle + CInt(chart(i) * 3.6)
        Next i

        ' The caption is drawn at y = HeightPie - 5, just above the bottom of the pie's box.
        grap.DrawString(txtPie, MyFont, MyBrushText, 10, HeightPie - 5)

        grap.Dispose()
        MyBrush.Dispose()
        MyWhiteBrush.Dispose()
        MyBrushText.Dispose()
        MyFont.Dispose()
        MyPen.Dispose()
        ' The graphics and drawing objects are disposed first; the returned bitmap passes to the
        ' caller.
        Return objBitmap
    End Function
End Class
