Imports System.Drawing
Imports System.Runtime.CompilerServices
Imports System.IO
Imports System.Xml.Serialization
Imports YamlDotNet.Serialization
Imports YamlDotNet.Serialization.NamingConventions
Imports System.Runtime.InteropServices

Namespace SelteRen
Public Module SelteRen_DotNetExtensions

#Region "---------------------------GENERICS----------------------------------"

    ''' <summary>
    ''' Any dictionary string/double can be incremented with this method. if the key is not existing in the dictionary
    ''' it will be created. And if the key already exist, the double value will be added
    ''' </summary>
    ''' <param name="dict"></param>
    ''' <param name="key"></param>
    ''' <param name="value"></param>
    ''' <param name="margin"></param>
    <Extension()>
    Public Sub CreateOrIncrement(ByRef dict As SortedDictionary(Of String, Double), key As String, value As Double, Optional margin As Double = 0)
        If dict.ContainsKey(key) Then
            ' The margin is a percentage added on top of each value. For example, value 10 with
            ' margin 5 adds 10.5.
            dict(key) += value + (value * margin / 100)
        Else
            dict.Add(key, value + (value * margin / 100))
        End If
    End Sub

    ''' <summary>
    ''' 'Round the value to be divided by the rounded step so that for example: for a double probability on 0.05,
    ''' a rounding step of 2 will return 0, 2, 4, 6,8, 10......
    ''' </summary>
    ''' <param name="d"></param>
    ''' <param name="RoundingStep"></param>
    ''' <returns></returns>
    <Extension()>
    Public Function RoundTo(d As Double, RoundingStep As Double) As Double
        ' A zero step returns the value unchanged instead of dividing by zero.
        If RoundingStep = 0 Then Return d
        ' Int rounds down, including for negatives. For example, 7.3 with step 2 gives 6, and -1
        ' with step 2 gives -2.
        Return RoundingStep * Int(d / RoundingStep)
    End Function

    ''' <summary>
    ''' SERIALIZE TO YAML
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="toSerialize"></param>
    ''' <returns></returns>
    <Extension()>
    Public Function Serialize(Of T)(toSerialize As T, Optional mode As SerializationType = SerializationType.xml) As String

        Select Case mode
            Case SerializationType.xml

                ' The serializer is built from the declared type T, not the runtime type of the
                ' object.
                Dim serializer As XmlSerializer = New XmlSerializer(GetType(T))
                Using textWriter As StringWriter = New StringWriter()
                    serializer.Serialize(textWriter, toSerialize)
                    Return textWriter.ToString()
                End Using


            Case SerializationType.yaml
                ' NullNamingConvention keeps member names as they are. Deserialize uses the same
                ' convention so a round trip finds the same keys.
                Dim serializer As ISerializer = New SerializerBuilder() _
                      .WithNamingConvention(NullNamingConvention.Instance) _
                      .Build()

                Dim yaml As String = serializer.Serialize(toSerialize)

                Return yaml

        End Select

        ' This is reached only for a mode the Select does not handle.
        Return ""

    End Function

    ''' <summary>
    ''' DeSERIALIZE FROM YAML
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="toDeserialize"></param>
    ''' <returns></returns>
    <Extension()>
    Public Function Deserialize(Of T)(toDeserialize As String, Optional ErrorMessage As String = "Impossible to read the data",
                                      Optional Silent As Boolean = False, Optional mode As SerializationType = SerializationType.xml) As T

        Select Case mode
            Case SerializationType.xml

                Dim serializer As XmlSerializer = New XmlSerializer(GetType(T))
                Try
                    Using textReader As StringReader = New StringReader(toDeserialize)
                        Return serializer.Deserialize(textReader)

                    End Using

                Catch ex As Exception
                    If Silent = False Then
                        If String.IsNullOrEmpty(ErrorMessage) = False Then
                            ' An empty ErrorMessage suppresses the box even when Silent is False.
                            MsgBox(ErrorMessage & vbNewLine & ex.Message, Microsoft.VisualBasic.MsgBoxStyle.Exclamation Or MsgBoxStyle.SystemModal, "Error")
                        End If

                    End If


                    ' On failure the caller gets Nothing, which is the default value for value
                    ' types.
                    Return Nothing
                End Try

            Case SerializationType.yaml

                Dim deserializer As IDeserializer = New DeserializerBuilder() _
                      .WithNamingConvention(NullNamingConvention.Instance) _
                      .Build()

                Try
                    Using textReader As StringReader = New StringReader(toDeserialize)
                        Return deserializer.Deserialize(Of T)(textReader)
                    End Using

                Catch ex As Exception
                    If Silent = False Then
                        If String.IsNullOrEmpty(ErrorMessage) = False Then
                            MsgBox(ErrorMessage & vbNewLine & ex.Message, Microsoft.VisualBasic.MsgBoxStyle.Exclamation Or MsgBoxStyle.SystemModal, "Error")
                        End If

                    End If


                    Return Nothing
                End Try



        End Select

        Return Nothing


    End Function


    Enum SerializationType
        xml
        yaml
    End Enum


#End Region

#Region "---------------------------COLORS----------------------------------"

    ''' <summary>
    ''' Like C++ DestroyIcon.... because alas the garbage collector does not do his job for windows ico. so we must 
    ''' Explicitely tell windows to release the handle of the icon once used.
    ''' </summary>
    ''' <param name="handle"></param>
    ''' <returns></returns>
    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Private Function DestroyIcon(ByVal handle As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Convert a bitmap to an Icon
    ''' </summary>
    ''' <param name="img"></param>
    ''' <returns></returns>
    <Extension()>
    Public Function ToIcon(img As Bitmap, makeTransparent As Boolean, colorToMakeTransparent As Color) As Icon
        If img Is Nothing Then Return Nothing

        ' MakeTransparent changes the caller's bitmap itself, not a copy.
        If makeTransparent Then img.MakeTransparent(colorToMakeTransparent)
        ' GetHicon creates an unmanaged icon handle. The Icon is cloned first so that the handle
        ' can be destroyed right after without invalidating the returned icon.
        Dim HIcon = img.GetHicon
        Dim MyIcon = CType(System.Drawing.Icon.FromHandle(HIcon).Clone, Icon)
        DestroyIcon(HIcon)


        Return MyIcon
    End Function

    ''' <summary>
    ''' check if two colors have close hue with a given tolerance in percentage
    ''' </summary>
    ''' <param name="Color0"></param>
    ''' <param name="Color1"></param>
    ''' <param name="Tolerance"></param>
    ''' <returns></returns>
    <Extension()>
    Public Function IsCloseTo(Color0 As Color, color1 As Color, Tolerance As Double) As Boolean

        Dim hueTolerance As Double = MapValue(0, 1, 0, 360, Tolerance)

        ' The window is open at both ends, so a zero tolerance never matches, not even for equal
        ' hues. Greys all report hue 0. Hues wrap at 360, so 358 and 2 lie 4 apart.
        Dim hueDistance As Double = Math.Abs(Color0.GetHue - color1.GetHue)
        If Math.Min(hueDistance, 360 - hueDistance) < hueTolerance Then Return True
        Return False
    End Function

    <Extension()>
    Public Function IsCloseTo(Color0 As Color, colors As List(Of Color), Tolerance As Double) As Boolean
        For Each clr In colors
            ' The arguments are swapped, so each candidate's hue is tested against a window around
            ' the input colour's hue.
            If IsCloseTo(clr, Color0, Tolerance) Then Return True
        Next
        Return False
    End Function

#End Region


    <Extension()>
    Public Function GetContrastColor(clr As Color) As Color


        ' ToWin32 packs the colour as 0x00BBGGRR, so red is the low byte.
        Dim Color32 As Int32 = System.Drawing.ColorTranslator.ToWin32(clr)
        Dim R As Int32 = Color32 And &HFF
        Dim G As Int32 = (Color32 >> 8) And &HFF
        Dim B As Int32 = (Color32 >> 16) And &HFF

        ' Mid-range colours have no strong inverse, so 0x7F is added to each channel instead,
        ' modulo 256. For example, grey (128,128,128) becomes 0xFFFFFF, which is white.
        If Math.Abs(R - 128) <= 64 AndAlso Math.Abs(G - 128) <= 64 AndAlso Math.Abs(B - 128) <= 64 Then
            Return Color.FromArgb((R + &H7F) And &HFF, (G + &H7F) And &HFF, (B + &H7F) And &HFF)
        End If


        ' Other colours are inverted channel by channel. For example, red (255,0,0) becomes cyan
        ' (0,255,255).
        Return System.Drawing.ColorTranslator.FromWin32(Color32 Xor &HFFFFFF)

    End Function

End Module
End Namespace
