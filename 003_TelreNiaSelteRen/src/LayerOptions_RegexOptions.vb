' Holds the regular-expression patterns that GetLayerInfos uses to pull stiffener, material, mass,
' tolerance and vertical-offset options out of layer names, and stores them as XML. GetLayerInfos
' reads each named group by its exact name, so renaming a group here stops that option from being
' parsed.
Imports System.IO
Imports GalleVo.SelteRen

Partial Public Class LayerInfos

  'Class To define Regex Expression for Layers Options
  <Serializable()>
  Public Class LayerOptions_RegexOptions

    Public Property HowTo As String = "Edit and test your regular expressions at: https://regex101.com/"

    Public Property ImplicitStiffeners As String = "(?:\[)" & _
            "(?<StiffenerName>(?:.*?))" & _
            "\s*" & _
            "(?=s\=|S\=)" & _
            "(?<StiffenerFactorSGroup>(?:s\=|S\=)" & _
            "(?<StiffenerFactorS>(?:\d)+(?:\.(?:\d)+)?))" & _
            "(?:\s*)" & _
            "(?<StiffenerMaterialGroup>(?:\*)" & _
            "(?<StiffenerMaterial>.*)" & _
            "(?:\*))?" & _
            "(?:\s*)(?:\])"

    ''' <summary>
    ''' The trailing negative lookahead rejects a match that is followed by a closing bracket with
    ''' no opening bracket before it. A value written inside the implicit stiffener brackets is
    ''' therefore not read as the layer's own option.
    ''' </summary>
    Public Property MaterialParameter As String = "(?:(?:\*)\s*(?<Material>(?:.)*?)\s*(?:\*))(?![^\[\]]*\])"

    Public Property MassParameter As String = "(?:(?:\()\s*(?<Mass>(?:\d)+(?:\.(?:\d)+)?)\s*(?:\)))(?![^\[\]]*\])"

    ''' <summary>
    ''' Only the tolerance accepts a leading minus sign; mass and vertical offset match unsigned
    ''' numbers only.
    ''' </summary>
    Public Property ToleranceParameter As String = "(?:(?:\%)\s*(?<Tolerance>-?(?:\d)+(?:\.(?:\d)+)?)\s*(?:\%))(?![^\[\]]*\])"
    Public Property VerticalOffsetParameter As String = "(?:(?:\|)\s*(?<VerticalOffset>(?:\d)+(?:\.(?:\d)+)?)\s*(?:\|))(?![^\[\]]*\])"

    ''' <summary>
    ''' A main section such as A:50x10 must be followed by either a BT/BF fold or an S/F secondary
    ''' section. For example, "A:50x10 BT20" gives width 50, thickness 10 and fold width 20.
    ''' </summary>
    Public Property LineicStiffeners As String = "(?:A|a|w|W)\:(?<StiffenerDef>(?<StiffenerWidth>\d+)x(?<StiffenerThickess>\d+))\s*(?:(?<StiffenerFoldDef>(?:BT|BF)(?<StiffenerFoldWidth>\d+))|(?:S|s|f|F)\:(?<StiffenerSecondaryDef>(?<StiffenerSecondaryWidth>(?:\d)+)x(?:\d)+))"
    ''' <summary>
    ''' The pattern is anchored by ^, which under Multiline matches only at the start of a line of
    ''' the already stripped short name.
    ''' </summary>
    Public Property SurfacicStiffener As String = "^\s*(?:s|S|f|F)\:(?<SurfacicStiffenerDef>(?<SurfacicStiffenerWidth>\d+)x(?:\d)+)\s*"

    Public Function SaveToFile(Path As String) As Boolean
      Try
        IO.File.WriteAllText(Path, Me.Serialize(SelteRen_DotNetExtensions.SerializationType.Xml))
      Catch ex As Exception
        Return False
      End Try
      Return True
    End Function

    Public Shared Function ReadFromFile(Path As String) As LayerOptions_RegexOptions
      If IO.File.Exists(Path) Then
        Try
          Return IO.File.ReadAllText(Path).Deserialize(Of LayerInfos.LayerOptions_RegexOptions)("Impossible to read the data", False, SelteRen_DotNetExtensions.SerializationType.Xml)
        Catch ex As Exception
          ' A file that exists but cannot be read falls back to the defaults and is left unchanged
          ' on disk.
          Return New LayerOptions_RegexOptions
        End Try
      Else
        ' A missing file is created from the defaults so the patterns can be edited afterwards. A
        ' failed write still returns the defaults.
        Dim LOR = New LayerOptions_RegexOptions
        LOR.SaveToFile(Path)
        Return LOR
      End If

    End Function

  End Class

End Class
