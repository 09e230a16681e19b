' Provides helpers for a desktop program: an HTML image gallery built from bitmaps, images or
' picture sources, MySQL reads and writes, and small colour, icon, rounding and XML serialization
' utilities. The bitmap and image overloads encode each picture as a JPEG data URI through
' ImageToBase64 and pass the strings to GetHtmlGalleryFromPicturePaths, which wraps each one in a
' box styled by the embedded stylesheet. The SQL class builds its connection string once in the
' constructor and opens a fresh connection on each call. It reports failures through a ByRef
' message or a message box instead of throwing. Serialize and Deserialize are inverse XML round
' trips for the same type.
Imports System.IO
Imports System.Xml.Serialization
Imports Color= System.Drawing.Color
Imports Bmp = System.Drawing.Bitmap
Imports Img = System.Drawing.Image

Namespace SelteRen
    Public Module SelteRenHtml
        ''' <summary>
        ''' These selectors must match the markup the gallery builder writes: the mainwrapper id,
        ''' box plus one of Wide, TwoColumns, ThreeColumns or FourColumns, and simple-caption or
        ''' no-caption. Renaming one side alone breaks the layout.
        ''' </summary>
        Private ReadOnly ImageGalleryCSS As String =
            "<style>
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
        ''' Values start at 1. A value outside the four members matches no Case in the gallery
        ''' builder and leaves the plain box class.
        ''' </summary>
        Public Enum HtmlGalleryOption
            Wide = 1
            TwoColumns
            ThreeColumns
            FourColumns
        End Enum

        ''' <summary>
        ''' Separate overloads exist because a List(Of Bitmap) does not convert to a List(Of Image).
        ''' Both encode every picture as JPEG, so the data URI prefix says image/jpeg whatever the
        ''' source format was.
        ''' </summary>
        Public Function GetHtmlGalleryFromImages(pictures As List(Of Bmp), Captions As List(Of String), Optional IncludeGaleryCss As Boolean = False,
                                                 Optional mode As HtmlGalleryOption = HtmlGalleryOption.Wide) As String
            Dim ListToBase64 As New List(Of String)
            For Each pic As Img In pictures
                ListToBase64.Add("data:image/jpeg;base64," & ImageToBase64(pic, Imaging.ImageFormat.Jpeg))
            Next

            Return GetHtmlGalleryFromPicturePaths(ListToBase64, Captions, IncludeGaleryCss, mode)
        End Function
        Public Function GetHtmlGalleryFromImages(pictures As List(Of Img), Captions As List(Of String), Optional IncludeGaleryCss As Boolean = False,
                                                 Optional mode As HtmlGalleryOption = HtmlGalleryOption.Wide) As String
            Dim ListToBase64 As New List(Of String)
            For Each pic In pictures
                ListToBase64.Add("data:image/jpeg;base64," & ImageToBase64(pic, Imaging.ImageFormat.Jpeg))
            Next

            Return GetHtmlGalleryFromPicturePaths(ListToBase64, Captions, IncludeGaleryCss, mode)
        End Function
        Public Function GetHtmlGalleryFromPicturePaths(pictures As List(Of String), Captions As List(Of String), Optional IncludeGaleryCss As Boolean = False,
                                                       Optional mode As HtmlGalleryOption = HtmlGalleryOption.Wide) As String
            ' A null picture list yields an empty string, with neither stylesheet nor wrapper.
            If pictures Is Nothing Then
                Return String.Empty
            End If

            ' A null caption list is replaced by a new one. A caller's list is padded in place
            ' below, so it grows to the picture count, and captions past the picture count are
            ' never read.
            If Captions Is Nothing Then
                Captions = New List(Of String)
            End If

            ' FILL EMPTY CAPTION AS NEEDED
            While Captions.Count < pictures.Count
                Captions.Add(String.Empty)
            End While

            Dim HtmlResult As String = ""
            If IncludeGaleryCss Then
                HtmlResult = ImageGalleryCSS
            End If


            Dim boxClass As String = "box"
            Select Case mode
                Case HtmlGalleryOption.Wide
                    boxClass = "box Wide"
                Case HtmlGalleryOption.TwoColumns
                    boxClass = "box TwoColumns"
                Case HtmlGalleryOption.ThreeColumns
                    boxClass = "box ThreeColumns"
                Case HtmlGalleryOption.FourColumns
                    boxClass = "box FourColumns"
            End Select

            HtmlResult &= "<div id=""mainwrapper"">" & vbCrLf

            For idx As Integer = 0 To pictures.Count - 1
                ' A fresh GUID in N format (32 hex digits, no hyphens) gives every box and image
                ' its own id, so the ids differ between calls on the same input.
                Dim BoxId As String = System.Guid.NewGuid.ToString("N")
                Dim pic As String = pictures.Item(idx)

                Dim BoxHtmlCode As String = String.Format("<div id=""box-{0}"" class=""{2}"">{1}",
                                                          BoxId, vbCrLf, boxClass)

                ' Empty captions get the no-caption class, which the stylesheet sizes to zero and
                ' moves below the box. Source and caption are HTML-encoded, so quotes or angle
                ' brackets in them are written as entities instead of ending the attribute.
                BoxHtmlCode &= String.Format("<img id=""image-{0}"" src=""{1}""/>{2}<span class=""caption {4}"">{2}<p>{3}</p>{2}</span>{2}</div>{2}{2}",
                                              BoxId, System.Net.WebUtility.HtmlEncode(pic), vbCrLf, System.Net.WebUtility.HtmlEncode(Captions.Item(idx)), IIf(String.IsNullOrEmpty(Captions.Item(idx)), "no-caption", "simple-caption"))

                HtmlResult &= BoxHtmlCode
            Next

            HtmlResult &= "</div>"
            ' END OD HTML GALLERY CONTAINER

            Return HtmlResult
        End Function

        ''' <summary>
        ''' The whole encoded image is held in memory before conversion, and the Base64 text takes
        ''' four characters for every three bytes.
        ''' </summary>
        Public Function ImageToBase64(ByVal image As Img, ByVal format As Imaging.ImageFormat) As String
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
        ''' Convert.FromBase64String throws FormatException on text that is not valid Base64. The
        ''' stream is not disposed here, and Image.FromStream needs its stream to stay open for the
        ''' life of the image.
        ''' </summary>
        Public Function Base64ToImage(ByVal base64String As String) As Img
            Dim bytes As Byte() = Convert.FromBase64String(base64String)
            Dim ImgStream As New MemoryStream(bytes, 0, bytes.Length)

            ImgStream.Write(bytes, 0, bytes.Length)

            Dim image As Img = Img.FromStream(ImgStream, True)
            Return image
        End Function


    End Module

    ''' <summary>
    ''' Holds one MySQL connection string. Each method opens and closes its own connection, so an
    ''' instance keeps no open connection between calls and can be reused.
    ''' </summary>
    Public Class SelteRen_SqlConnexion
#Region "Properties"
        Property DB_Path As String
        Private ReadOnly Property MessageFirewallWhiteList As String
            Get
                ' Appended to every error text so that the message names the server given in
                ' DB_Path.
                Return vbCrLf & "Check your firewall and whitelist """ & DB_Path & """"
            End Get
        End Property
        Property ConnexionSql As String
#End Region

#Region "Methods"
        Public Sub New(DB_Name As String, DB_Path As String, DB_UserID As String, DB_Password As String)
            Me.DB_Path = DB_Path
            ' Connection Timeout is in seconds, so opening a connection waits up to 20 seconds.
            ConnexionSql = $"Database={DB_Name};Data Source={DB_Path};User Id={DB_UserID};Password={DB_Password};Connection Timeout=20"
        End Sub

        ''' <summary>
        ''' Returns one string per row from the named column. Errors are appended to ErrorMessage
        ''' without clearing it first, so several calls can collect their messages in one variable.
        ''' On failure, the rows read before the error stay in the returned list.
        ''' </summary>
        Public Function ReadDataBase(query As String, ColumnName As String, ByRef ErrorMessage As String, Optional SqlTimeout As Integer = 3000) As List(Of String)
            Dim Result As New List(Of String)

            Try
                ' Prepare connection
                Using connection As New MySql.Data.MySqlClient.MySqlConnection(_ConnexionSql)
                    Dim sqlQuery As New MySql.Data.MySqlClient.MySqlCommand(query, connection)
                    ' CommandTimeout is in seconds, so the default of 3000 lets a query run for up
                    ' to 50 minutes.
                    sqlQuery.CommandTimeout = SqlTimeout

                    'Connect to databse
                    connection.Open()

                    'read the query replies
                    Using reader As MySql.Data.MySqlClient.MySqlDataReader = sqlQuery.ExecuteReader()
                        While reader.Read()
                            ' A column name the result does not contain throws, which ends reading
                            ' through the catch.
                            Result.Add(reader.GetString(ColumnName))
                        End While

                        'close connection
                        reader.Close()
                    End Using
                    connection.Close()
                End Using
            Catch ex As Exception
                ErrorMessage &= vbCrLf & "Error with SQL function ReadDatabase(): " & ex.Message & MessageFirewallWhiteList
            End Try

            Return Result
        End Function
        ''' <summary>
        ''' Unlike ReadDataBase, this clears ErrorMessage first, so afterwards it holds only this
        ''' call's error, which begins with a line break. No command timeout is set, so the client
        ''' default applies. On failure the caller gets the rows read so far.
        ''' </summary>
        Public Function ReadDataBaseBool(query As String, ColumnName As String, ByRef ErrorMessage As String) As List(Of Boolean)
            ErrorMessage = Nothing
            Dim Result As New List(Of Boolean)
            Try
                ' Prepare connection
                Using connection As New MySql.Data.MySqlClient.MySqlConnection(_ConnexionSql)
                    Dim sqlQuery As New MySql.Data.MySqlClient.MySqlCommand(query, connection)

                    'Connect to databse
                    connection.Open()

                    'read the query replies
                    Using reader As MySql.Data.MySqlClient.MySqlDataReader = sqlQuery.ExecuteReader()
                        While reader.Read()
                            Result.Add(reader.GetBoolean(ColumnName))
                        End While

                        'close connection
                        reader.Close()
                    End Using
                    connection.Close()
                End Using
            Catch ex As Exception
                ErrorMessage &= vbCrLf & "Error with SQL function ReadDatabaseBool(): " & ex.Message & MessageFirewallWhiteList
            End Try

            Return Result
        End Function
        ''' <summary>
        ''' Follows the same pattern as ReadDataBaseBool, converting the column with GetDateTime and
        ''' resetting ErrorMessage first.
        ''' </summary>
        Public Function ReadDataBaseDate(query As String, ColumnName As String, ByRef ErrorMessage As String) As List(Of DateTime)
            ErrorMessage = Nothing
            Dim Result As New List(Of DateTime)
            Try
                ' Prepare connection
                Using connection As New MySql.Data.MySqlClient.MySqlConnection(_ConnexionSql)
                    Dim sqlQuery As New MySql.Data.MySqlClient.MySqlCommand(query, connection)

                    'Connect to databse
                    connection.Open()

                    'read the query replies
                    Using reader As MySql.Data.MySqlClient.MySqlDataReader = sqlQuery.ExecuteReader()
                        While reader.Read()
                            Result.Add(reader.GetDateTime(ColumnName))
                        End While

                        'close connection
                        reader.Close()
                    End Using
                    connection.Close()
                End Using
            Catch ex As Exception
                ErrorMessage &= vbCrLf & "Error with SQL function ReadDatabaseDate(): " & ex.Message & MessageFirewallWhiteList
            End Try

            Return Result
        End Function
        ''' <summary>
        ''' Runs a statement that returns no rows and returns the affected row count. On failure it
        ''' returns 0, which a caller cannot tell apart from a statement that matched no rows.
        ''' Silent suppresses the message box.
        ''' </summary>
        Public Function WriteDataBase(query As String, Silent As Boolean) As Integer
            Try
                ' Prepare connection
                Using connection As New MySql.Data.MySqlClient.MySqlConnection(_ConnexionSql)
                    Dim sqlQuery As New MySql.Data.MySqlClient.MySqlCommand(query, connection)

                    'Connect to databse
                    connection.Open()

                    'read the number of lines affected
                    Dim NumberLinesAffected As Integer = sqlQuery.ExecuteNonQuery()

                    'close connection
                    connection.Close()

                    Return NumberLinesAffected
                End Using
            Catch ex As Exception
                If Not Silent Then
                    ' The exception text is the message body, and the method name with the
                    ' firewall hint forms the title.
                    MsgBox(ex.Message, MsgBoxStyle.MsgBoxSetForeground + MsgBoxStyle.Critical, "Error with SQL function WriteDataBase()" & MessageFirewallWhiteList)
                End If
            End Try

            Return 0
        End Function
#End Region

    End Class

    Public Module SelteRen_DotNetExtensions
        ''' <summary>
        ''' Win32 call that ToIcon uses to free the icon handle created by GetHicon.
        ''' </summary>
        Private Declare Auto Function DestroyIcon Lib "user32.dll" (handle As IntPtr) As Boolean

#Region "Colors"
        ''' <summary>
        ''' MakeTransparent alters the caller's bitmap itself. Icon.FromHandle does not take
        ''' ownership of the handle, so the icon is cloned first and the handle is destroyed
        ''' afterwards, leaving the returned icon independent of it.
        ''' </summary>
        Public Function ToIcon(img As Bmp, makeTransparent As Boolean, colorToMakeTransparent As Color) As Drawing.Icon
            If img Is Nothing Then Return Nothing

            If makeTransparent Then
                img.MakeTransparent(colorToMakeTransparent)
            End If

            Dim Hicon = img.GetHicon()
            Dim newIcon As Drawing.Icon = CType(Drawing.Icon.FromHandle(Hicon).Clone(), Drawing.Icon)
            DestroyIcon(Hicon)
            Return newIcon
        End Function


        Public Function IsCloseTo(Color0 As Color, color1 As Color, Tolerance As Double) As Boolean
            ' GetHue returns degrees from 0 to 360, so the tolerance is passed through MapValue
            ' with the ranges 0–1 and 0–360 before comparing. The bounds are strict: a hue exactly
            ' MatchedTolerance away is not close. Saturation and brightness are ignored. Hues wrap
            ' at 360, so 358 and 2 lie 4 apart.
            Dim MatchedTolerance As Double = SelteRen_DotNetFunctions.MapValue(0, 1, 0, 360, Tolerance)
            Dim HueDistance As Double = Math.Abs(Color0.GetHue - color1.GetHue)
            If Math.Min(HueDistance, 360 - HueDistance) < MatchedTolerance Then Return True
            Return False
        End Function

        ''' <summary>
        ''' Returns True at the first listed colour within tolerance, and False for an empty list.
        ''' The arguments are passed in swapped order, which gives the same result because the hue
        ''' distance is symmetric.
        ''' </summary>
        Public Function IsCloseTo(Color0 As Color, colors As List(Of Color), Tolerance As Double) As Boolean
            For Each item As Color In colors
                If IsCloseTo(item, Color0, Tolerance) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Channels are unpacked from the Win32 value, which keeps red in the low byte, green next
        ''' and blue above. For example, (200,100,50) has red 72 away from 128, so it is not gray,
        ''' and the XOR gives (55,155,205).
        ''' </summary>
        Public Function GetContrastColor(clr As Color) As Color
            ' https://stackoverflow.com/questions/4340793/how-to-find-the-foreground-color-to-contrast-with-a-background-color/4341050
            Dim theColor As Integer = Drawing.ColorTranslator.ToWin32(clr)
            Dim r As Integer = theColor And 255
            Dim g As Integer = theColor >> 8 And 255
            Dim b As Integer = theColor >> 16 And 255

            ' A colour counts as gray when every channel is within 64 of 128. Then 127 is added to
            ' each channel, modulo 256: (128,128,128) becomes (255,255,255), white. Otherwise XOR
            ' flips every channel, so black becomes white.
            If Math.Abs(r - 128) <= 64 AndAlso
                Math.Abs(g - 128) <= 64 AndAlso
                Math.Abs(b - 128) <= 64 Then
                ' the color is too gray, lighten 50% if possible
                Return Color.FromArgb((r + 127) And 255, (g + 127) And 255, (b + 127) And 255)
            Else
                ' invert & return color
                Return Drawing.ColorTranslator.FromWin32(theColor Xor 16777215)
            End If
        End Function

#End Region

#Region "SerializationDeserialization"
        ''' <summary>
        ''' Adds the value raised by margin percent. For example, value 10 with margin 5 adds 10.5,
        ''' either as a new key or on top of the existing total.
        ''' </summary>
        Public Sub CreateOrIncrement(ByRef dict As SortedDictionary(Of String, Double), key As String, value As Double, Optional margin As Double = 0.0)
            If dict.ContainsKey(key) Then
                dict.Item(key) += value + value * margin / 100
            Else
                dict.Add(key, value + value * margin / 100)
            End If
        End Sub


        ''' <summary>
        ''' Int floors, so values snap down to the multiple below instead of to the nearest one.
        ''' RoundTo(7.9, 2) gives 2 * Int(3.95) = 6, and RoundTo(-1, 2) gives 2 * Int(-0.5) = -2. A
        ''' zero step returns the input unchanged.
        ''' </summary>
        Public Function RoundTo(d As Double, RoundingStep As Double) As Double
            If RoundingStep = 0 Then Return d

            Return RoundingStep * Int(d / RoundingStep)
        End Function

        ''' <summary>
        ''' Returns Nothing, which is the default of T (0 or False for value types), when the text
        ''' is not valid XML for T. It shows ErrorMessage in a message box unless Silent is set or
        ''' the message is empty.
        ''' </summary>
        Public Function Deserialize(Of T)(ByVal toDeserialize As String, Optional ErrorMessage As String = "Impossible to read the data", Optional Silent As Boolean = False) As T
            Dim _xmlSerializer As XmlSerializer = New XmlSerializer(GetType(T))

            Try
                Using textReader As StringReader = New StringReader(toDeserialize)
                    Return CType(_xmlSerializer.Deserialize(textReader), T)
                End Using

            Catch ex As Exception
                If Not Silent AndAlso Not String.IsNullOrEmpty(ErrorMessage) Then MsgBox(ErrorMessage, MsgBoxStyle.MsgBoxSetForeground Or
                       MsgBoxStyle.Critical, "Error")
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Serialize an object to string 
        ''' </summary>
        ''' <typeparam name="T">the type of the object to serialize</typeparam>
        ''' <param name="toSerialize">the object to serialize</param>
        ''' <returns>string</returns>
        Public Function Serialize(Of T)(ByVal toSerialize As T) As String
            ' There is no error handling here, so a type the XmlSerializer cannot handle throws to
            ' the caller. Deserialize with the same T reads the output back.
            Dim _xmlSerializer As XmlSerializer = New XmlSerializer(GetType(T))

            Using writer As StringWriter = New StringWriter()
                _xmlSerializer.Serialize(writer, toSerialize)
                Return writer.ToString()
            End Using
        End Function
#End Region

    End Module
End Namespace
