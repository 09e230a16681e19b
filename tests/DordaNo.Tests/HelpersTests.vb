Public Class HelpersTests

    <Fact>
    Public Sub HtmlGallery_FromBitmapsImagesAndPaths()
        Dim captions As New List(Of String) From {"first"}
        Dim html = New List(Of Bitmap) From {New Bitmap(4, 4), New Bitmap(4, 4)}.GetHtmlGalleryFromImages(captions, True)
        Assert.StartsWith("<style>", html)
        Assert.Equal(2, captions.Count)
        Assert.Equal(2, html.Split({"src=""data:image/jpeg;base64,"}, StringSplitOptions.None).Length - 1)
        Assert.Contains("<span class=""caption simple-caption"">" & vbCrLf & "<p>first</p>", html)
        Assert.Contains("caption no-caption", html)
        Assert.Contains("class=""box Wide""", html)
        html = New List(Of Image) From {New Bitmap(4, 4)}.GetHtmlGalleryFromImages(Nothing, False, HtmlGalleryOption.FourColumns)
        Assert.StartsWith("<div id=""mainwrapper"">", html)
        Assert.Contains("class=""box FourColumns""", html)
        html = New List(Of String) From {"a.png"}.GetHtmlGalleryFromPicturePaths(Nothing, False, 0)
        Assert.Contains("class=""box""", html)
        Assert.Contains("src=""a.png""", html)
        Assert.Equal("", GetHtmlGalleryFromPicturePaths(Nothing, Nothing, True))
    End Sub

    <Fact>
    Public Sub Base64_RoundTripsAnImage()
        Dim bmp As New Bitmap(3, 2)
        bmp.SetPixel(1, 1, Color.Red)
        Dim back = CType(Base64ToImage(ImageToBase64(bmp, Imaging.ImageFormat.Png)), Bitmap)
        Assert.Equal(bmp.Size, back.Size)
        Assert.Equal(Color.Red.ToArgb(), back.GetPixel(1, 1).ToArgb())
    End Sub

    <Fact>
    Public Sub CreateOrIncrement_AddsMargin_RoundTo_FloorsToStep()
        Dim dict As New SortedDictionary(Of String, Double)
        dict.CreateOrIncrement("a", 10, 5)
        Assert.Equal(10.5, dict("a"), 6)
        dict.CreateOrIncrement("a", 10, 5)
        Assert.Equal(21.0, dict("a"), 6)
        Assert.Equal(6.0, 7.3.RoundTo(2), 6)
        Assert.Equal(-2.0, (-1.0).RoundTo(2), 6)
        Assert.Equal(5.5, 5.5.RoundTo(0), 6)
    End Sub

    <Fact>
    Public Sub Serialize_XmlAndYamlRoundTrip_SilentFailureGivesNothing()
        Dim data As New List(Of String) From {"x", "y"}
        For Each mode In {SerializationType.xml, SerializationType.yaml}
            Assert.Equal(data, data.Serialize(mode).Deserialize(Of List(Of String))(mode:=mode))
            Assert.Null("[: not {valid".Deserialize(Of List(Of String))(Silent:=True, mode:=mode))
        Next
    End Sub

    <Fact>
    Public Sub ToIcon_MakesAnIconFromABitmap()
        Dim icon = New Bitmap(16, 16).ToIcon(True, Color.White)
        Assert.Equal(16, icon.Width)
        Assert.Null(CType(Nothing, Bitmap).ToIcon(False, Color.White))
    End Sub

    <Fact>
    Public Sub Colors_IsCloseToByHue_ContrastForGreyAndSaturated()
        Assert.True(Color.Red.IsCloseTo(Color.FromArgb(255, 20, 0), 0.05))
        Assert.False(Color.Red.IsCloseTo(Color.Blue, 0.05))
        Assert.False(Color.Red.IsCloseTo(Color.Red, 0))
        Assert.True(Color.Red.IsCloseTo(New List(Of Color) From {Color.Blue, Color.FromArgb(255, 20, 0)}, 0.05))
        Assert.False(Color.Red.IsCloseTo(New List(Of Color) From {Color.Blue}, 0.05))
        Assert.Equal(Color.White.ToArgb(), Color.FromArgb(128, 128, 128).GetContrastColor().ToArgb())
        Assert.Equal(Color.Cyan.ToArgb(), Color.Red.GetContrastColor().ToArgb())
    End Sub

End Class
