''' <summary>
''' The shared helpers of 001, 004 and 005, whose copies answer alike: linked into the three test
''' projects, each importing its own part's SelteRen namespace.
''' </summary>
Partial Public Class HelpersTests

    <Fact>
    Public Sub HtmlGallery_FromBitmapsImagesAndPaths()
        Dim captions As New List(Of String) From {"first"}
        ' Two bitmaps with a single caption: the list is padded to one caption per image, so its
        ' count becomes 2. Each image is embedded as a base64 JPEG data URI. The image without a
        ' caption gets the "no-caption" class. With True the output starts with the style block,
        ' and the default layout names the box class "Wide".
        Dim html = GetHtmlGalleryFromImages(New List(Of Bitmap) From {New Bitmap(4, 4), New Bitmap(4, 4)}, captions, True)
        Assert.StartsWith("<style>", html)
        Assert.Equal(2, captions.Count)
        Assert.Equal(2, html.Split({"src=""data:image/jpeg;base64,"}, StringSplitOptions.None).Length - 1)
        Assert.Contains("<span class=""caption simple-caption"">" & vbCrLf & "<p>first</p>", html)
        Assert.Contains("caption no-caption", html)
        Assert.Contains("class=""box Wide""", html)
        ' With False the output starts directly at the wrapper div, with no style block. Nothing
        ' for the captions is accepted, and the layout option is written into the box class.
        html = GetHtmlGalleryFromImages(New List(Of Image) From {New Bitmap(4, 4)}, Nothing, False, HtmlGalleryOption.FourColumns)
        Assert.StartsWith("<div id=""mainwrapper"">", html)
        Assert.Contains("class=""box FourColumns""", html)
        ' Paths and captions are HTML-encoded before use, so & becomes &amp;, " becomes &quot; and
        ' < > become &lt; &gt;. Option 0 leaves the box class with no layout name.
        html = GetHtmlGalleryFromPicturePaths(New List(Of String) From {"a.png", "R&D ""x"".png"}, New List(Of String) From {"", "<b>R&D</b>"}, False, 0)
        Assert.Contains("class=""box""", html)
        Assert.Contains("src=""a.png""", html)
        Assert.Contains("src=""R&amp;D &quot;x&quot;.png""", html)
        Assert.Contains("<p>&lt;b&gt;R&amp;D&lt;/b&gt;</p>", html)
        ' A Nothing path list gives an empty string, even with the style flag set.
        Assert.Equal("", GetHtmlGalleryFromPicturePaths(Nothing, Nothing, True))
    End Sub

    <Fact>
    Public Sub Base64_RoundTripsAnImage()
        Dim bmp As New Bitmap(3, 2)
        bmp.SetPixel(1, 1, Color.Red)
        ' PNG is lossless, so the single red pixel comes back with exactly the same ARGB value,
        ' and the 3 x 2 size is kept.
        Dim back = CType(Base64ToImage(ImageToBase64(bmp, Imaging.ImageFormat.Png)), Bitmap)
        Assert.Equal(bmp.Size, back.Size)
        Assert.Equal(Color.Red.ToArgb(), back.GetPixel(1, 1).ToArgb())
    End Sub

    <Fact>
    Public Sub CreateOrIncrement_AddsMargin_RoundTo_FloorsToStep()
        Dim dict As New SortedDictionary(Of String, Double)
        ' The value is raised by the margin in percent before it is added: 10 with 5 gives 10 ×
        ' 1.05 = 10.5. A second call adds another 10.5 to the existing key, giving 21.
        CreateOrIncrement(dict, "a", 10, 5)
        Assert.Equal(10.5, dict("a"), 6)
        CreateOrIncrement(dict, "a", 10, 5)
        Assert.Equal(21.0, dict("a"), 6)
        ' RoundTo floors to a multiple of the step: 7.3 with step 2 gives 6, and -1 gives -2
        ' (downwards, not towards zero). A step of 0 returns the value unchanged.
        Assert.Equal(6.0, RoundTo(7.3, 2), 6)
        Assert.Equal(-2.0, RoundTo(-1.0, 2), 6)
        Assert.Equal(5.5, RoundTo(5.5, 0), 6)
    End Sub

    <Fact>
    Public Sub ToIcon_MakesAnIconFromABitmap()
        ' The icon keeps the 16 px width of its source bitmap, and a Nothing bitmap gives Nothing
        ' rather than an exception.
        Assert.Equal(16, ToIcon(New Bitmap(16, 16), True, Color.White).Width)
        Assert.Null(ToIcon(Nothing, False, Color.White))
    End Sub

    <Fact>
    Public Sub Colors_IsCloseToByHue_ContrastForGreyAndSaturated()
        Assert.True(IsCloseTo(Color.Red, Color.FromArgb(255, 20, 0), 0.05))
        Assert.False(IsCloseTo(Color.Red, Color.Blue, 0.05))
        ' A tolerance of 0 reports even two identical colours as not close.
        Assert.False(IsCloseTo(Color.Red, Color.Red, 0))
        ' The hue distance wraps around 360, so hues 358 and 2 are only 4 apart.
        Assert.True(IsCloseTo(Color.FromArgb(255, 0, 8), Color.FromArgb(255, 8, 0), 0.05)) ' hues 358 and 2
        ' The list overload is true as soon as any one colour in the list is close.
        Assert.True(IsCloseTo(Color.Red, New List(Of Color) From {Color.Blue, Color.FromArgb(255, 20, 0)}, 0.05))
        Assert.False(IsCloseTo(Color.Red, New List(Of Color) From {Color.Blue}, 0.05))
        ' Mid grey gets white as its contrast colour, while saturated red gets cyan, its
        ' complement.
        Assert.Equal(Color.White.ToArgb(), GetContrastColor(Color.FromArgb(128, 128, 128)).ToArgb())
        Assert.Equal(Color.Cyan.ToArgb(), GetContrastColor(Color.Red).ToArgb())
    End Sub

End Class
