' General helpers used across the program. They cover accumulating percentage-adjusted totals in a
' sorted dictionary, rounding down to a step, and turning a bitmap into an icon through a native
' handle. They also provide XML or YAML serialization chosen by an enum, with an optional error
' box on failed reads. Two hue-based color comparisons and a contrast-color picker round out the
' module. The members are independent except that the list form of IsCloseTo delegates to the
' single-color form.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace SelteRen
Public Module SelteRen_DotNetExtensions

    ''' <summary>
    ''' The value is inflated by margin percent before being added or stored. For example, value 10
    ''' with margin 5 adds 10.5, and a second call with the same key brings the total to 21.
    ''' </summary>
    Public Sub CreateOrIncrement(ByRef dict As SortedDictionary(Of String, Double), key As String, value As Double, Optional margin As Double = 0)
        If dict.ContainsKey(key) Then
            dict(key) += value + value * margin / 100
        Else
            dict.Add(key, value + value * margin / 100)
        End If
    End Sub

    ''' <summary>
    ''' Int floors toward negative infinity, so results round down rather than toward zero.
    ''' RoundTo(7.3, 0.5) gives 7.0, and RoundTo(-7.3, 0.5) gives 0.5 * Int(-14.6) = -7.5. A zero
    ''' step returns d unchanged.
    ''' </summary>
    Public Function RoundTo(d As Double, RoundingStep As Double) As Double
        If RoundingStep = 0 Then Return d
        Return RoundingStep * Int(d / RoundingStep)
    End Function

    ''' <summary>
    ''' Returns Nothing for a null bitmap. When makeTransparent is True, the caller's bitmap itself
    ''' is modified.
    ''' </summary>
    Public Function ToIcon(img As Bitmap, makeTransparent As Boolean, colorToMakeTransparent As Color) As Icon
        If img Is Nothing Then
            Return Nothing
        Else
            If makeTransparent Then
                img.MakeTransparent(colorToMakeTransparent)
            End If

            Dim handle = img.GetHicon()
            ' The clone is taken before DestroyIcon frees the HICON created by GetHicon, so the
            ' returned Icon is not the wrapper bound to the freed handle.
            Dim Result = DirectCast(Icon.FromHandle(handle).Clone(), Icon)
            DestroyIcon(handle)
            Return Result
        End If
    End Function

    ''' <summary>
    ''' Native call that releases the HICON obtained from GetHicon.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Private Function DestroyIcon(handle As IntPtr) As Boolean
    End Function

    Public Enum SerializationType
        xml
        yaml
    End Enum

    ''' <summary>
    ''' On any read error, this returns Nothing, which is the default of T, so a value type comes
    ''' back as its zero value. A message box appears only when Silent is False and ErrorMessage is
    ''' non-empty. An unlisted mode falls through and also returns the default.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function Deserialize(Of T)(toDeserialize As String,
                                      Optional ErrorMessage As String = "Impossible to read the data",
                                      Optional Silent As Boolean = False,
                                      Optional mode As SerializationType = SerializationType.xml) As T
        Select Case mode
            Case SerializationType.xml
                'XML CODE
                Dim XML_Serializer As New System.Xml.Serialization.XmlSerializer(GetType(T))
                Dim obj As Object
                Try
                    Using sr As New StringReader(toDeserialize)
                        obj = XML_Serializer.Deserialize(sr)
                    End Using
                Catch ex As Exception
                    If Not Silent AndAlso Not String.IsNullOrEmpty(ErrorMessage) Then MsgBox(ErrorMessage & vbCrLf & ex.Message, vbOKOnly + vbMsgBoxSetForeground + vbCritical, "Error")
                    Return Nothing
                End Try
                Return obj
            Case SerializationType.yaml
                ' NullNamingConvention keeps member names exactly as declared, so YAML keys match
                ' property names in both directions.
                Dim deserializer = New YamlDotNet.Serialization.DeserializerBuilder() _
                       .WithNamingConvention(YamlDotNet.Serialization.NamingConventions.NullNamingConvention.Instance) _
                       .Build()

                'YAML CODE
                Try
                    Using sr As New StringReader(toDeserialize)
                        Return deserializer.Deserialize(Of T)(sr)
                    End Using
                Catch ex As Exception
                    If Not Silent AndAlso Not String.IsNullOrEmpty(ErrorMessage) Then MsgBox(ErrorMessage & vbCrLf & ex.Message, vbOKOnly + vbMsgBoxSetForeground + vbCritical, "Error")
                    Return Nothing
                End Try
        End Select
    End Function

    ''' <summary>
    ''' In XML mode, the StringWriter makes the XML declaration report utf-16. An unlisted mode
    ''' returns an empty string.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function Serialize(Of T)(toSerialize As T,
                                    Optional mode As SerializationType = SerializationType.xml) As String
        Dim Result As String = ""
        Select Case mode
            Case SerializationType.xml
                'XML Code
                Dim xsp As New System.Xml.Serialization.XmlSerializer(GetType(T))
                Using wr As New StringWriter()
                    xsp.Serialize(wr, toSerialize)
                    Result = wr.ToString
                End Using
            Case SerializationType.yaml
                'YAML CODE
                Dim serializer = New YamlDotNet.Serialization.SerializerBuilder() _
                        .WithNamingConvention(YamlDotNet.Serialization.NamingConventions.NullNamingConvention.Instance) _
                        .Build()
                Result = serializer.Serialize(toSerialize)
        End Select

        Return Result
    End Function

    ''' <summary>
    ''' Only GetHue is compared, so grays and colors of equal hue but different brightness count as
    ''' close. Both bounds are exclusive. Hues wrap at 360, so 358 and 2 lie 4 apart.
    ''' </summary>
    Public Function IsCloseTo(Color0 As Color, color1 As Color, Tolerance As Double) As Boolean
        ' The result serves as a threshold in degrees for the hue distance below.
        Dim margin As Double = SelteRen_DotNetFunctions.MapValue(0, 1, 0, 360, Tolerance)

        Dim hueDistance As Double = Math.Abs(Color0.GetHue - color1.GetHue)
        ' Hue distance is taken around the circle. For 358 and 2, the raw difference is 356, and
        ' 360 - 356 = 4 is used.
        If Math.Min(hueDistance, 360 - hueDistance) < margin Then Return True

        Return False
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function IsCloseTo(Color0 As Color, colors As List(Of Color), Tolerance As Double) As Boolean
        ' The argument order is swapped relative to the call, which does not matter because the
        ' distance is symmetric. The loop returns True on the first close color, and an empty list
        ' gives False.
        For Each otherColor In colors
            If IsCloseTo(otherColor, Color0, Tolerance) Then Return True
        Next

        Return False
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetContrastColor(ByVal clr As System.Drawing.Color) As System.Drawing.Color
        ' ToWin32 puts red in the low byte and blue in bits 16-23.
        Dim colorBGR = System.Drawing.ColorTranslator.ToWin32(clr)
        Dim redComponent = colorBGR And &HFF
        Dim greenComponent = (colorBGR >> 8) And &HFF
        Dim blueComponent = (colorBGR >> 16) And &HFF

        ' When every channel is within 0x40 of 0x80 (64 to 192), inverting would give a similar
        ' color, so 0x7F is added to each channel instead, modulo 256: 0x404040 becomes 0xBFBFBF.
        ' Otherwise every channel is inverted: 0x000000 becomes 0xFFFFFF.
        If (Math.Abs(redComponent - &H80) <= &H40 AndAlso Math.Abs(greenComponent - &H80) <= &H40 AndAlso Math.Abs(blueComponent - &H80) <= &H40) Then
            Return System.Drawing.ColorTranslator.FromWin32(((redComponent + &H7F) And &HFF) Or (((greenComponent + &H7F) And &HFF) << 8) Or (((blueComponent + &H7F) And &HFF) << 16))
        Else
            ' The alpha of clr is not carried over, since ToWin32 keeps only the three color
            ' bytes.
            Return System.Drawing.ColorTranslator.FromWin32(colorBGR Xor &HFFFFFF)
        End If
    End Function

End Module
End Namespace
