' Builds an HTML image gallery string, with an optional embedded style sheet, from images or image
' sources. Both image overloads encode each picture as JPEG Base64 and wrap it in a data URI. They
' then hand the list to GetHtmlGalleryFromPicturePaths, which produces the markup. Each picture
' becomes a box div holding an img and a caption span. The layout mode becomes a CSS class that
' the ImageGalleryCSS rules size.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.CompilerServices

Namespace SelteRen
Public Module SelteRenHtml

    ''' <summary>
    ''' Generate an Html Image Gallery from a list of System.Image
    ''' </summary>
    ''' <param name="pictures"></param>
    ''' <param name="Captions"></param>
    ''' <param name="IncludeGaleryCss"></param>
    ''' <param name="mode"></param>
    ''' <returns></returns>
    <Extension()>
    Public Function GetHtmlGalleryFromImages(pictures As List(Of Bitmap), Captions As List(Of String), Optional IncludeGaleryCss As Boolean = False,
                                        Optional mode As HtmlGalleryOption = HtmlGalleryOption.Wide) As String


        Dim AllPath As New List(Of String)
        For Each pic As Drawing.Image In pictures
            ' Every picture is re-encoded as JPEG whatever its source format, so transparency is
            ' lost and the data URI always declares image/jpeg.
            AllPath.Add("data:image/jpeg;base64," & ImageToBase64(pic, Imaging.ImageFormat.Jpeg))
        Next

        Return GetHtmlGalleryFromPicturePaths(AllPath, Captions, IncludeGaleryCss, mode)
    End Function

    <Extension()>
    Public Function GetHtmlGalleryFromImages(pictures As List(Of Drawing.Image), Captions As List(Of String), Optional IncludeGaleryCss As Boolean = False,
                                        Optional mode As HtmlGalleryOption = HtmlGalleryOption.Wide) As String


        Dim AllPath As New List(Of String)
        For Each pic As Drawing.Image In pictures
            AllPath.Add("data:image/jpeg;base64," & ImageToBase64(pic, Imaging.ImageFormat.Jpeg))
        Next

        Return GetHtmlGalleryFromPicturePaths(AllPath, Captions, IncludeGaleryCss, mode)
    End Function

    ''' <summary>
    ''' Generate an Html Image Gallery from a list of path
    ''' </summary>
    ''' <param name="pictures"></param>
    ''' <param name="Captions"></param>
    ''' <param name="IncludeGaleryCss"></param>
    ''' <param name="mode"></param>
    ''' <returns></returns>
    <Extension()>
    Public Function GetHtmlGalleryFromPicturePaths(pictures As List(Of String), Captions As List(Of String), Optional IncludeGaleryCss As Boolean = False,
                                        Optional mode As HtmlGalleryOption = HtmlGalleryOption.Wide) As String

        ' A null picture list gives an empty string, not an empty wrapper div.
        If pictures Is Nothing Then Return String.Empty

        Dim AllCaptions As New List(Of String)
        If Captions Is Nothing Then
            AllCaptions = New List(Of String)
        Else : AllCaptions = Captions
        End If
        ' Captions are padded with empty strings so that AllCaptions(i) exists for every picture.
        ' When a list is passed, padding is added to the caller's own list. Extra captions beyond
        ' the picture count are ignored.
        While AllCaptions.Count < pictures.Count
            AllCaptions.Add(String.Empty)
        End While


        Dim rst As String = ""

        ' The style block goes before the wrapper, so the returned fragment is self-contained only
        ' when IncludeGaleryCss is True.
        If IncludeGaleryCss = True Then
            rst = ImageGalleryCSS
        End If

        Dim box_mode = "box"
        ' Values outside the enum, such as 0, leave plain "box", which the base .box rule sizes at
        ' 30%.
        Select Case mode
            Case HtmlGalleryOption.Wide
                box_mode = "box Wide"
            Case HtmlGalleryOption.TwoColumns
                box_mode = "box TwoColumns"
            Case HtmlGalleryOption.ThreeColumns
                box_mode = "box ThreeColumns"
            Case HtmlGalleryOption.FourColumns
                box_mode = "box FourColumns"

        End Select


        rst &= "<div id=""mainwrapper"">" & vbCrLf

        For i As Integer = 0 To pictures.Count - 1
            ' A new GUID per box keeps the box and image ids unique, even across galleries placed
            ' on the same page.
            Dim GuidName As String = Guid.NewGuid().ToString("N")
            Dim str As String = String.Format("<div id=""box-{0}"" class=""{2}"">{1}", GuidName, vbCrLf, box_mode)
            ' Placeholders are {0} guid, {1} encoded source, {2} line break, {3} encoded caption
            ' and {4} caption class. An empty caption gets "no-caption", which the CSS shrinks to
            ' zero size and moves below the box. Otherwise it gets a 30px bar along the bottom.
            str &= String.Format("<img id=""image-{0}"" src=""{1}""/>{2}<span class=""caption {4}"">{2}<p>{3}</p>{2}</span>{2}</div>{2}{2}", GuidName, System.Net.WebUtility.HtmlEncode(pictures(i)), vbCrLf, System.Net.WebUtility.HtmlEncode(AllCaptions(i)), IIf(String.IsNullOrEmpty(AllCaptions(i)), "no-caption", "simple-caption"))

            rst &= str

        Next

        rst &= "</div>"

        Return rst
    End Function


    ''' <summary>
    ''' Saves the image in the requested format into a memory buffer and returns those bytes as
    ''' Base64, so every 3 bytes become 4 characters.
    ''' </summary>
    Public Function ImageToBase64(image As System.Drawing.Image,
  format As System.Drawing.Imaging.ImageFormat) As String

        Using ms As MemoryStream = New MemoryStream()

            ' Convert Image to byte[]
            image.Save(ms, format)
            Dim imageBytes As Byte() = ms.ToArray()

            ' Convert byte[] to Base64 String
            Dim base64String As String = Convert.ToBase64String(imageBytes)
            Return base64String
        End Using

    End Function


    Public Function Base64ToImage(base64String As String) As System.Drawing.Image

        ' Convert Base64 String to byte[]
        Dim imageBytes As Byte() = Convert.FromBase64String(base64String)
        Dim ms As MemoryStream = New MemoryStream(imageBytes, 0, imageBytes.Length)

        ms.Write(imageBytes, 0, imageBytes.Length)
        Dim image As System.Drawing.Image = System.Drawing.Image.FromStream(ms, True)

        Return image
    End Function

    ''' <summary>
    ''' The values run from 1 to 4, so the default 0 falls through to the plain "box" class.
    ''' </summary>
    Public Enum HtmlGalleryOption
        Wide = 1
        TwoColumns = 2
        ThreeColumns = 3
        FourColumns = 4
    End Enum


    ''' <summary>
    ''' Each mode class overrides the base 30% box size. For example, Wide gives 95% and FourColumns
    ''' 22%, so four 22% boxes plus margins fit in one row.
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


End Module
End Namespace
