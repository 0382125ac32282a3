''' <summary>
''' Renders a Code 39 barcode and a pie chart, then checks them by reading pixels: the image size,
''' the bar pattern, the caption under the bars and the slice colours. Each image is first saved as
''' PNG and loaded back, so the checks see the encoded image.
''' </summary>
Public Class GraphTests
    Private Shared Function AsPng(ByVal bmp As Bitmap) As Bitmap
        Dim ms As New MemoryStream()
        bmp.Save(ms, Imaging.ImageFormat.Png)
        ms.Position = 0
        Return New Bitmap(ms)
    End Function

    Private Shared Function IsDark(ByVal c As Color) As Boolean
        Return c.R < 128 AndAlso c.G < 128 AndAlso c.B < 128
    End Function

    ' Reads the bar row back as narrow/wide elements, one element per run of one colour.
    Private Shared Function Elements(ByVal img As Bitmap, ByVal y As Integer) As String
        ' Runs of one colour are read from x = 10, where the bars begin. A 1-pixel run is "n", a
        ' 3-pixel run is "w" and any other width is "?".
        Dim s As String = ""
        Dim x As Integer = 10
        Do While x < img.Width
            Dim dark As Boolean = IsDark(img.GetPixel(x, y))
            Dim run As Integer = 0
            Do While x < img.Width AndAlso IsDark(img.GetPixel(x, y)) = dark
                run += 1
                x += 1
            Loop
            ' The run that reaches the right edge is dropped, so the white margin after the last
            ' bar adds no element.
            If x >= img.Width Then Exit Do
            s &= If(run = 1, "n", If(run = 3, "w", "?"))
        Loop
        Return s
    End Function

    <Fact>
    Public Sub BarcodeIsCode39PngOfTheAskedSize()
        Dim img = AsPng(New Graph.Barcode("ab", 50, 70, 300).createBarcode())
        Assert.Equal(300, img.Width)
        Assert.Equal(70, img.Height)
        ' *, A, B, * each followed by the narrow gap; the last gap runs into the white margin.
        Assert.Equal("nwnnwnwnn" & "n" & "wnnnnwnnw" & "n" & "nnwnnwnnw" & "n" & "nwnnwnwnn", Elements(img, 10))
        ' Column 9 is white, so nothing is drawn before the first bar at 10.
        Assert.False(IsDark(img.GetPixel(9, 10)))
        ' A code of "F" changes only the middle character between the two start/stop stars.
        Assert.Equal("nwnnwnwnn" & "n" & "nnwnwwnnn" & "n" & "nwnnwnwnn", Elements(AsPng(New Graph.Barcode("F", 50, 70, 300).createBarcode()), 10))
        Dim caption As Boolean = False
        ' The bars fill the top 50 rows, so any dark pixel in rows 50 to 69 belongs to the
        ' caption.
        For y As Integer = 50 To 69
            For x As Integer = 10 To 60
                If IsDark(img.GetPixel(x, y)) Then caption = True
            Next
        Next
        Assert.True(caption)
    End Sub

    <Fact>
    Public Sub PieIsPngWithSlicesInOrder()
        Dim img = AsPng(New Graph.Pie("Sales").CreatePie())
        Assert.Equal(300, img.Width)
        Assert.Equal(300, img.Height)
        ' Slice 1 (0-36 degrees) black, slice 3 (108-234) blue, slice 5 (252-360) cyan.
        Dim at = Function(deg As Double) img.GetPixel(CInt(100 + 45 * Math.Cos(deg * Math.PI / 180)), CInt(100 + 45 * Math.Sin(deg * Math.PI / 180)))
        Assert.Equal(Color.Black.ToArgb(), at(18).ToArgb())
        Assert.Equal(Color.Blue.ToArgb(), at(171).ToArgb())
        Assert.Equal(Color.Cyan.ToArgb(), at(306).ToArgb())
        ' (250,100) lies outside the pie and keeps the background colour.
        Assert.Equal(Color.White.ToArgb(), img.GetPixel(250, 100).ToArgb())
    End Sub
End Class
