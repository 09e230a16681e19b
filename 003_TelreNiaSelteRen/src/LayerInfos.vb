Imports System.Text.RegularExpressions

Partial Public Class LayerInfos

  'Layer Options Attributes
  Public Property Mass As Double = 0


  Public Property Material As String = ""

  'Marge de tolérance autour de l'objet (prise en compte par la fraiseuse) exprimé en %
  Public Property Margin As Double = 0

  ' Layer Vertical Offset
  Public Property VerticalOffset As Double = 0 'in mm

  ' Layer Name Uniquement
  Private _ShortName As String = ""

  Public Property ShortName As String
    Get
      Return _ShortName
    End Get
    Set(ByVal value As String)
      ' Only spaces are trimmed, not tabs; a Nothing value would throw, so GetLayerInfos checks
      ' L.Name first.
      _ShortName = value.Trim(" "c)
    End Set
  End Property


  ' Full Rhino Layer Name (Uniquement)
  Private _FullName As String = ""

  Public Property FullName As String
    Get
      Return _FullName
    End Get
    Set(ByVal value As String)
      _FullName = value.Trim(" "c)
    End Set
  End Property

  Public ReadOnly Property ShortNameWithStiffener As String
    Get
      ' Adds " [Rib]" when an implicit stiffener name was found; the bracket group itself was
      ' already stripped from _ShortName.
      Return _ShortName.Trim(" "c) & IIf(String.IsNullOrWhiteSpace(_SurfaceImplicitStiffenerName), "", " [" & _SurfaceImplicitStiffenerName.Trim(" "c) & "]")
    End Get
  End Property

  Public ReadOnly Property FullNameWithStiffenner As String
    Get
      Return _FullName.Trim(" "c) & IIf(String.IsNullOrWhiteSpace(_SurfaceImplicitStiffenerName), "", " [" & _SurfaceImplicitStiffenerName.Trim(" "c) & "]")
    End Get
  End Property

  Public Property HasSurfaceImplicitStiffener As Boolean = False ' Layer Có Dạng [rfdf s=200]
  Public Property SurfaceImplicitStiffenerName As String = "" ' Layer Có Dạng [rfdf s=200]
  Public Property SurfaceImplicitStiffenerFactorS As Double = 0 ' Layer Có Dạng [rfdf s=200]
  Public Property SurfaceImplicitStiffenerMaterial As String = "" ' Material de stiffener pour les calculs de coût

  ' Lineic Stiffeners A: 50x10  => Useless if Object thickness is already defined ....
  Public Property HasLineicStiffener As Boolean = False 'Layer have a line stiffener
  Public Property LineicStiffenerDef As String = "" 'Lineic Stiffener Def A: 50x10 Or ...
  Public Property LineicStiffenerWidth As Double = 0 ' Lineic Stiffener Main Section Width

  ' Lineic Stiffeners Foleded A: 50x10 || BT20 => Useless if Object thickness is already defined ....  
  Public Property LineicStiffenerFoldDef As String = ""
  Public Property LineicStiffenerFoldWidth As Double = 0 ' Lineic Stiffener Fold Section Width

  ' Lineic Stiffeners Secondary A: 50x10 || S: 50x10 => Useless if Object thickness is already defined ....
  Public Property LineicStiffenerSecondaryDef As String = ""
  Public Property LineicStiffenerSecondaryWidth As Double = 0 ' Lineic Stiffener Secondary Section Width

  Public ReadOnly Property IsFoldedLineicStiffener As Boolean
    Get
      ' Fold and secondary parts are alternatives in the lineic pattern, so GetLayerInfos sets at
      ' most one of them.
      Return Not String.IsNullOrEmpty(_LineicStiffenerFoldDef) AndAlso String.IsNullOrEmpty(_LineicStiffenerSecondaryDef)
    End Get
  End Property

  'Surfacic Stiffeners A: 50x10  => Useless if Object thickness is already defined ....
  Public Property IsSurfacicStiffener As Boolean = False 'Layer Has Surface Stiffener F: 50x10
  Public Property SurfacicStiffenerWidth As Integer = 0 ' Surface Stiffener Width
  Public Property SurfacicStiffenerDef As String = "" ' Surface Stiffener Def

  ''' <summary>
  ''' Return a new LayerInfo object reading an Layer Info
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Shared Function GetLayerInfos(ByVal L As Rhino.DocObjects.Layer, Optional ByRef LOR As LayerOptions_RegexOptions = Nothing) As LayerInfos

    'If Layer Options are Empty Or Nothing Create Default Value
    If LOR Is Nothing Then LOR = New LayerOptions_RegexOptions

    ' Options are read in a fixed order, and each one found is cut out of ShortName and FullName
    ' before the next pattern runs on the shortened ShortName.
    Dim LI As New LayerInfos 'infos sur le calque

    ' Full Name (Path) + Remove trailing and leading spaces
    LI.FullName = Replace(L.FullPath, ",", ".")

    ' Short Name + Remove trailing and leading spaces
    If L.Name Is Nothing Then
      Rhino.RhinoApp.WriteLine("Warning: The layer ""{0}"" doesn't have a valid name.", L.FullPath)
      ' Falls back to the full path so ShortName is never Nothing.
      LI.ShortName = LI.FullName
    Else
      LI.ShortName = Replace(L.Name, ",", ".")
    End If

    ' All patterns use IgnorePatternWhitespace, so literal spaces in an edited pattern are
    ' ignored; use \s or an escaped space.
    Dim _match As Match
    With LI

      'Looking for surface implicit Stiffener like [My Stifener s=150]
      Dim regexLOR_ImplicitStiffeners = New Regex(LOR.ImplicitStiffeners, RegexOptions.Multiline Or RegexOptions.Compiled Or RegexOptions.IgnorePatternWhitespace Or RegexOptions.CultureInvariant)
      ' Only the first bracket group is read; any other stays in the names.
      _match = regexLOR_ImplicitStiffeners.Match(.ShortName)
      If _match.Success Then
        .HasSurfaceImplicitStiffener = True
        Dim DValue As Double
        'Looking for Stiffener Factor (Groups("StiffenerFactorS").Value) sample: 50, s=150
        If Double.TryParse(_match.Groups("StiffenerFactorS").Value, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, DValue) _
        Then
          .SurfaceImplicitStiffenerFactorS = DValue
        Else
          ' An unparsable factor gives 0 while HasSurfaceImplicitStiffener stays True.
          .SurfaceImplicitStiffenerFactorS = 0
        End If

        'Looking for Stiffener Material (Groups("StiffenerMaterial").Value) sample: 50, s=150, *ALU*
        .SurfaceImplicitStiffenerMaterial = _match.Groups("StiffenerMaterial").Value

        'Get and set Stiffener Name
        .SurfaceImplicitStiffenerName = _match.Groups("StiffenerName").Value

        'Remove Stiffener  Options Group
        .ShortName = .ShortName.Replace(_match.Value, "")
        ' Replace removes every copy of the matched text, so identical text in a parent layer name
        ' is removed from FullName as well.
        .FullName = .FullName.Replace(_match.Value, "")
      End If

      'Get the material parameters look like "*ALU*"
      Dim regex_MaterialParameter = New Regex(LOR.MaterialParameter, RegexOptions.Multiline Or RegexOptions.Compiled Or RegexOptions.IgnorePatternWhitespace Or RegexOptions.CultureInvariant)
      ' Runs on the shortened name, so a starred material inside the removed bracket group is no
      ' longer seen here.
      _match = regex_MaterialParameter.Match(.ShortName)
      If _match.Success Then
        .Material = _match.Groups("Material").Value
        'Remove Material Options Group
        .ShortName = .ShortName.Replace(_match.Value, "")
        .FullName = .FullName.Replace(_match.Value, "")
      Else
        .Material = ""
      End If

      'Get the mass parameters look like "(13.2)"
      Dim mass_MaterialParameter = New Regex(LOR.MassParameter, RegexOptions.Multiline Or RegexOptions.Compiled Or RegexOptions.IgnorePatternWhitespace Or RegexOptions.CultureInvariant)
      _match = mass_MaterialParameter.Match(.ShortName)
      If _match.Success Then
        Dim DMass As Double
        ' The text is only removed when it parses; otherwise it stays in both names and Mass is 0.
        If Double.TryParse(_match.Groups("Mass").Value, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, DMass) Then
          .Mass = DMass
          'Remove Mass Options Group
          .ShortName = .ShortName.Replace(_match.Value, "")
          .FullName = .FullName.Replace(_match.Value, "")
        Else
          .Mass = 0
        End If
      Else
        .Mass = 0
      End If

      'Get the tolerance parameter look like "%50.3%"
      Dim reTolerance = New Regex(LOR.ToleranceParameter, RegexOptions.Multiline Or RegexOptions.Compiled Or RegexOptions.IgnorePatternWhitespace Or RegexOptions.CultureInvariant)
      _match = reTolerance.Match(.ShortName)
      If _match.Success Then
        Dim DTolerance As Double
        If Double.TryParse(_match.Groups("Tolerance").Value, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, DTolerance) Then
          ' Margin is a percentage and may be negative.
          .Margin = DTolerance
          'Remove Margin Options Group
          .ShortName = .ShortName.Replace(_match.Value, "")
          .FullName = .FullName.Replace(_match.Value, "")
        Else
          .Margin = 0
        End If
      Else
        .Margin = 0
      End If

      Dim reStartOffset = New Regex(LOR.VerticalOffsetParameter, RegexOptions.Multiline Or RegexOptions.Compiled Or RegexOptions.IgnorePatternWhitespace Or RegexOptions.CultureInvariant)
      _match = reStartOffset.Match(.ShortName)
      If _match.Success Then
        Dim DVerticalOffset As Double
        If Double.TryParse(_match.Groups("VerticalOffset").Value, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, DVerticalOffset) Then
          ' Kept in mm; for example "|12|" gives 12.
          .VerticalOffset = DVerticalOffset
          'Remove Vertical Offset Options Group
          .ShortName = .ShortName.Replace(_match.Value, "")
          .FullName = .FullName.Replace(_match.Value, "")
        Else
          .VerticalOffset = 0
        End If
      Else
        .VerticalOffset = 0
      End If

      'Looking for Lineic Stiffeners
      Dim regexLOR_LineicStiffeners = New Regex(LOR.LineicStiffeners, RegexOptions.Multiline Or RegexOptions.Compiled Or RegexOptions.IgnorePatternWhitespace Or RegexOptions.CultureInvariant)
      ' Unlike the options above, lineic stiffener text is left in both names.
      _match = regexLOR_LineicStiffeners.Match(.ShortName)
      If _match.Success Then
        .HasLineicStiffener = True
        Dim DValue As Double

        If Double.TryParse(_match.Groups("StiffenerWidth").Value, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, DValue) Then
          .LineicStiffenerWidth = DValue
          .LineicStiffenerDef = _match.Groups("StiffenerDef").Value
        Else
          .LineicStiffenerWidth = 0
          .LineicStiffenerDef = ""
        End If

        ' An empty fold group fails TryParse, which resets fold width and def, so the branch that
        ' did not match is cleared.
        If Double.TryParse(_match.Groups("StiffenerFoldWidth").Value, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, DValue) Then
          .LineicStiffenerFoldWidth = DValue
          .LineicStiffenerFoldDef = _match.Groups("StiffenerFoldDef").Value
        Else
          .LineicStiffenerFoldWidth = 0
          .LineicStiffenerFoldDef = ""
        End If

        If Double.TryParse(_match.Groups("StiffenerSecondaryWidth").Value, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, DValue) Then
          .LineicStiffenerSecondaryWidth = DValue
          .LineicStiffenerSecondaryDef = _match.Groups("StiffenerSecondaryDef").Value
        Else
          .LineicStiffenerSecondaryWidth = 0
          .LineicStiffenerSecondaryDef = ""
        End If

        'Si il y a une épaisseur écrite dans le nom du calque alors on la laisse trainer.....
        If Double.TryParse(_match.Groups("StiffenerThickess").Value, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, DValue) Then
          .LineicStiffenerDef = "th." & DValue.ToString
        End If

      End If

      ' Surfacic Stiffeners : s:80x4 => already defined Obj Thickness is an addition
      Dim regexLOR_SurfacicStiffeners = New Regex(LOR.SurfacicStiffener, RegexOptions.Multiline Or RegexOptions.Compiled Or RegexOptions.IgnorePatternWhitespace Or RegexOptions.CultureInvariant)
      ' Anchored at the start, so earlier removals can bring it into reach: "(13.2) s:80x4"
      ' becomes " s:80x4" and gives width 80.
      _match = regexLOR_SurfacicStiffeners.Match(.ShortName)
      If _match.Success Then
        .IsSurfacicStiffener = True
        Dim value As Double
        If Double.TryParse(_match.Groups("SurfacicStiffenerWidth").Value, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, value) Then
          ' Width is stored as Integer; the pattern allows digits only.
          .SurfacicStiffenerWidth = CInt(value)
          .SurfacicStiffenerDef = _match.Groups("SurfacicStiffenerDef").Value
        Else
          .SurfacicStiffenerWidth = 0
          .SurfacicStiffenerDef = ""
        End If
      End If
    End With

    Return LI

  End Function

End Class
