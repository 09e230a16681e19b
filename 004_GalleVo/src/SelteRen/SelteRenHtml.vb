' Builds an HTML image gallery as one string, either from in-memory images or from ready-made
' image sources such as paths or URIs. The two image overloads encode each picture as a JPEG
' base64 data URI through ImageToBase64, then hand the strings to GetHtmlGalleryFromPicturePaths,
' which does all the markup work. That method pads the captions, can prepend the embedded
' stylesheet, picks a box class from the layout mode and emits one box per picture. Base64ToImage
' performs the reverse decode and is independent of the gallery path.
Imports System.IO
Imports System.Drawing.Imaging

Namespace SelteRen
Public Module SelteRenHtml
    ''' <summary>
    ''' The box class names Wide, TwoColumns, ThreeColumns and FourColumns must match the strings
    ''' chosen in GetHtmlGalleryFromPicturePaths. The no-caption rule hides an empty caption by
    ''' giving it zero size and pushing it 50px below the box. This block is prepended only when
    ''' IncludeGaleryCss is True.
    ''' </summary>
    Private ReadOnly ImageGalleryCSS As String = "<style>
  /*IMAGE GALLERY STYLING*/
#mainwrapper {
  font: 10pt normal Arial, sans-serif;
  height: auto;
  margin: 80px auto 0 auto;
  text-align: center;
  width: 90%;
}

#mainwrapper .box {
    border: 2px solid #eaeaea;
    cursor: pointer;
    height: 30%;
    float: left;
    margin: 10px;
    position: relative;
    overflow: hidden;
    width: 30%;
    -webkit-box-shadow: 1px 1px 1px 1px #ccc;
    -moz-box-shadow: 1px 1px 1px 1px #ccc;
    box-shadow: 1px 1px 1px 1px #ccc;
}

#mainwrapper .box.Wide {
    height: 95%;
    width: 95%;
    }

#mainwrapper .box.TwoColumns {
    height: 46%;
    width: 46%;
    }

#mainwrapper .box.ThreeColumns {
    height: 30%;
    width: 30%;
    }

#mainwrapper .box.FourColumns {
    height: 22%;
    width: 22%;
    }
 
#mainwrapper .box img {
  width: 100%;  /*width of parent container*/
  height: 100%; /*height of parent container*/
  object-fit: contain;
  position: relative;
  top: 50%;
  transform: translateY(-50%);
}

#mainwrapper .box .caption {
    background-color: rgba(0,0,0,0.8);
    position: absolute;
    color: #fff;
    z-index: 100;
    -webkit-transition: all 300ms ease-out;
    -moz-transition: all 300ms ease-out;
    -o-transition: all 300ms ease-out;
    -ms-transition: all 300ms ease-out;
    transition: all 300ms ease-out;
    left: 0;
}

#mainwrapper .box .simple-caption {
    height: 30px;
    width: 100%;
    display: block;
    bottom: 0px;
    line-height: 0pt;
    text-align: center;
}

#mainwrapper .box .no-caption {
    height: 0px;
    width: 0px;
    display: block;
    bottom: -50px;
    line-height: 0pt;
    text-align: center;
}

 /*END OF IMAGE GALLERY STYLING*/
</style>

"

    ''' <summary>
    ''' Behaves the same as the Image overload. Every picture is re-encoded as JPEG whatever its
    ''' source format, so any alpha channel is lost.
    ''' </summary>
    Public Function GetHtmlGalleryFromImages(pictures As List(Of Bitmap), Captions As List(Of String), Optional IncludeGaleryCss As Boolean = False, Optional mode As HtmlGalleryOption = HtmlGalleryOption.Wide) As String
        Dim picturepaths As New List(Of String)
        For Each img As Image In pictures
            ' The MIME type in the prefix must agree with the format passed to ImageToBase64.
            ' Captions are matched to pictures by index.
            picturepaths.Add("data:image/jpeg;base64," & ImageToBase64(img, Imaging.ImageFormat.Jpeg))
        Next
        Return GetHtmlGalleryFromPicturePaths(picturepaths, Captions, IncludeGaleryCss, mode)
    End Function

    Public Function GetHtmlGalleryFromImages(pictures As List(Of Image), Captions As List(Of String), Optional IncludeGaleryCss As Boolean = False, Optional mode As HtmlGalleryOption = HtmlGalleryOption.Wide) As String
        Dim picturepaths As New List(Of String)
        For Each img As Image In pictures
            picturepaths.Add("data:image/jpeg;base64," & ImageToBase64(img, Imaging.ImageFormat.Jpeg))
        Next
        Return GetHtmlGalleryFromPicturePaths(picturepaths, Captions, IncludeGaleryCss, mode)
    End Function

    ''' <summary>
    ''' Returns an empty string when pictures is Nothing. A caption list passed in by the caller is
    ''' padded in place, so it grows to pictures.Count. Captions beyond the picture count are
    ''' ignored, because the loop stops at the last picture.
    ''' </summary>
    Public Function GetHtmlGalleryFromPicturePaths(pictures As List(Of String), Captions As List(Of String), Optional IncludeGaleryCss As Boolean = False, Optional mode As HtmlGalleryOption = HtmlGalleryOption.Wide) As String
        If pictures Is Nothing Then Return String.Empty

        If Captions Is Nothing Then
            Captions = New List(Of String)
        End If
        'make sure to have enough captions for the number of pics in the list
        While Captions.Count < pictures.Count
            Captions.Add(String.Empty)
        End While

        Dim result As String = ""

        If IncludeGaleryCss Then result &= ImageGalleryCSS

        Dim boxclass As String = "box"
        ' An undefined mode value leaves the plain "box" class, which falls back to the 30%
        ' default size in the CSS.
        Select Case mode
            Case HtmlGalleryOption.Wide
                boxclass = "box Wide"
            Case HtmlGalleryOption.TwoColumns
                boxclass = "box TwoColumns"
            Case HtmlGalleryOption.ThreeColumns
                boxclass = "box ThreeColumns"
            Case HtmlGalleryOption.FourColumns
                boxclass = "box FourColumns"
        End Select

        result &= "<div id=""mainwrapper"">" & vbCrLf

        For i = 0 To pictures.Count - 1
            ' The "N" format gives 32 hex digits with no hyphens. Because the id is new for each
            ' box, box and image ids stay distinct even when several galleries share one page.
            Dim boxid As String = Guid.NewGuid.ToString("N")
            Dim unit As String = String.Format("<div id=""box-{0}"" class=""{2}"">{1}", boxid, vbCrLf, boxclass)
            ' Both the source and the caption are HTML-encoded before insertion. An empty or null
            ' caption gets "caption no-caption" and a non-empty one gets "caption simple-caption".
            ' For example, Captions(2) = "" hides the third box's caption bar.
            unit &= String.Format("<img id=""image-{0}"" src=""{1}""/>{2}<span class=""caption {4}"">{2}<p>{3}</p>{2}</span>{2}</div>{2}{2}", boxid, System.Net.WebUtility.HtmlEncode(pictures(i)), vbCrLf, System.Net.WebUtility.HtmlEncode(Captions(i)), IIf(String.IsNullOrEmpty(Captions(i)), "no-caption", "simple-caption"))
            result &= unit
        Next

        result &= "</div>"
        Return result
    End Function

    Public Enum HtmlGalleryOption As Integer
        Wide = 1
        TwoColumns = 2
        ThreeColumns = 3
        FourColumns = 4
    End Enum

    ''' <summary>
    ''' Returns bare base64 with no data-URI prefix. Callers add the prefix, as the gallery
    ''' overloads do.
    ''' </summary>
    Public Function ImageToBase64(ByVal image As Image, ByVal format As Imaging.ImageFormat) As String

        Using ms As New MemoryStream()
            ' Convert Image to byte[] 
            image.Save(ms, format)
            Dim imageBytes As Byte() = ms.ToArray()

            ' Convert byte[] to Base64 String 
            Dim base64String As String = Convert.ToBase64String(imageBytes)
            Return base64String
        End Using
    End Function

    ''' <summary>
    ''' The MemoryStream is deliberately not disposed, because an Image created by Image.FromStream
    ''' needs its stream to stay open for the Image's lifetime. Invalid base64 throws a
    ''' FormatException from Convert.FromBase64String.
    ''' </summary>
    Public Function Base64ToImage(ByVal base64String As String) As Image
        ' Convert Base64 String to byte[] 
        Dim imageBytes As Byte() = Convert.FromBase64String(base64String)
        Dim ms As New MemoryStream(imageBytes, 0, imageBytes.Length)

        ' Convert byte[] to Image 
        ms.Write(imageBytes, 0, imageBytes.Length)
        Dim returnImage As Image = Image.FromStream(ms, True)
        Return returnImage
    End Function
End Module
End Namespace
