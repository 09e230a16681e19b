' Builds and draws a live preview of text labels for a set of curve objects, each label showing a
' value read from its curve object. Assigning InputCurveObjects, TextHeight or AttributeKey clears
' and rebuilds every label through ComputeAnnotations, which passes each curve to
' UserTextGeneration.CreateAnnotationInfo. FontName, UseCurveLayer and LayerID are only read
' during a rebuild, so they must be set before one of those three properties to take effect.
' PostDrawObjects draws the stored labels on each redraw without recomputing them.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports Rh = Rhino
Imports Ri = Rhino.Input
Imports Rg = Rhino.Geometry

Namespace DrawUserTexts
Public Class DrawUserTextsPreview
    Inherits Rh.Display.DisplayConduit

    Private ReadOnly IconUndefinedBitmap As New Rhino.Display.DisplayBitmap(New Bitmap(My.Resources.Icon_Undefined))

    ''' <summary>
    ''' Passed into every rebuild. A curve whose value is empty shows this text instead of being
    ''' left out; an empty string here drops such curves. Changing it does not trigger a rebuild.
    ''' </summary>
    Private _MissingTextFallbackValue As String = "<?>"
    Public Property MissingTextFallbackValue() As String
        Get
            Return _MissingTextFallbackValue
        End Get
        Set(ByVal value As String)
            _MissingTextFallbackValue = value
        End Set
    End Property

    Private _InputCurveObjects As New List(Of Rhino.DocObjects.CurveObject)
    ''' <summary>
    ''' Builds a new list of the objects' geometries on every read.
    ''' </summary>
    Public ReadOnly Property InputCurves() As List(Of Rhino.Geometry.Curve)
        Get
            If _InputCurveObjects Is Nothing Then Return Nothing
            Dim _InputCurves = New List(Of Rhino.Geometry.Curve)
            For Each CurveObj In _InputCurveObjects
                _InputCurves.Add(CurveObj.CurveGeometry)
            Next
            Return _InputCurves
        End Get
    End Property
    Public Property InputCurveObjects() As List(Of Rhino.DocObjects.CurveObject)
        Get
            Return _InputCurveObjects
        End Get
        Set(ByVal value As List(Of Rhino.DocObjects.CurveObject))
            ' Every assignment, even of the same list, clears and rebuilds all labels.
            _InputCurveObjects = value
            ComputeAnnotations(MissingTextFallbackValue)
        End Set
    End Property

    Private _TextHeight As Double
    Public Property TextHeight() As Double
        Get
            Return _TextHeight
        End Get
        Set(ByVal value As Double)
            _TextHeight = value
            ComputeAnnotations(MissingTextFallbackValue)
        End Set
    End Property

    Private _AttributeKey As String
    Public Property AttributeKey() As String
        Get
            Return _AttributeKey
        End Get
        Set(ByVal value As String)
            _AttributeKey = value
            ComputeAnnotations(MissingTextFallbackValue)
        End Set
    End Property

    Private _FontName As String
    Public Property FontName() As String
        Get
            Return _FontName
        End Get
        Set(ByVal value As String)
            _FontName = value
        End Set
    End Property

    Private _UseCurveLayer As Boolean
    Public Property UseCurveLayer() As Boolean
        Get
            Return _UseCurveLayer
        End Get
        Set(ByVal value As Boolean)
            _UseCurveLayer = value
        End Set
    End Property


    Private _LayerID As Guid
    Public Property LayerID() As Guid
        Get
            Return _LayerID
        End Get
        Set(ByVal value As Guid)
            ' Comparing a Guid with Nothing tests against Guid.Empty, so an empty or unknown id
            ' falls back to the active document's current layer at the moment of assignment.
            Dim doc = Rh.RhinoDoc.ActiveDoc
            If value = Nothing OrElse doc.Layers.FindId(value) Is Nothing Then
                _LayerID = doc.Layers.CurrentLayer.Id
            Else
                _LayerID = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Also passed to each CreateAnnotationInfo call as the existing labels. Each new label
    ''' therefore avoids the labels added before it, and the order of InputCurveObjects decides
    ''' which curves get the clearer spots.
    ''' </summary>
    Private _CreatedAnnotationsInfos As New List(Of AnnotationInfo)
    Public ReadOnly Property CreatedAnnotationsInfos() As List(Of AnnotationInfo)
        Get
            Return _CreatedAnnotationsInfos
        End Get
    End Property

    Private Sub ComputeAnnotations(Optional ByVal MissingTextFallbackValue As String = "")
        _CreatedAnnotationsInfos.Clear()
        If InputCurves Is Nothing OrElse InputCurves.Count = 0 Then Exit Sub
        Dim doc = Rh.RhinoDoc.ActiveDoc
        ' The meter runs from 0 to Count - 1 and advances by one per entry, Nothing entries
        ' included.
        Rh.UI.StatusBar.ShowProgressMeter(0, InputCurveObjects.Count - 1, "Generating Annotations...", True, True)
        For Each CurveObj In InputCurveObjects
            Rh.UI.StatusBar.UpdateProgressMeter(1, False)
            If CurveObj Is Nothing Then Continue For
            ' Every input curve, including the one being labelled, is a curve to avoid, and no
            ' ignore list is passed.
            Dim singleAnnotationInfo = TelreNia.SelteRen.DrawUserTexts.UserTextGeneration.CreateAnnotationInfo(CurveObj, TextHeight, _FontName, InputCurves, , _CreatedAnnotationsInfos, AttributeKey, MissingTextFallbackValue)
            If singleAnnotationInfo Is Nothing Then Continue For
            ' Replaces the layer in the copied attributes with the layer of LayerID, which must
            ' then exist in the active document.
            If Not UseCurveLayer Then
                singleAnnotationInfo.Attributes.LayerIndex = _
                    doc.Layers.FindId(LayerID).Index
            End If
            _CreatedAnnotationsInfos.Add(singleAnnotationInfo)
        Next
        Rh.UI.StatusBar.HideProgressMeter()
    End Sub

    Protected Overrides Sub PostDrawObjects(ByVal e As Rhino.Display.DrawEventArgs)
        Dim doc = Rh.RhinoDoc.ActiveDoc
        ' Drawn in front so that labels are not hidden behind geometry.
        e.Display.DepthMode = Rh.Display.DepthMode.AlwaysInFront
        For Each annotationInfo In _CreatedAnnotationsInfos
            ' Colors come from the label's layer, or from the current layer if that index is no
            ' longer found.
            Dim layer = doc.Layers.FindIndex(annotationInfo.Attributes.LayerIndex)
            If layer Is Nothing Then layer = doc.Layers.CurrentLayer
            If annotationInfo.IsLeader = False Then
                e.Display.DrawAnnotation(annotationInfo.TextEntity, layer.Color)
            Else
                ' Point 0 of LeaderPath3D lies on the curve, point 1 is the elbow and point 2 is
                ' the shelf end next to the text. The arrow points from the elbow to the curve.
                e.Display.DrawArrow(New Rg.Line(annotationInfo.LeaderPath3D.Item(1), annotationInfo.LeaderPath3D.Item(0)), layer.Color, 15, 0)
                e.Display.DrawLine(New Rg.Line(annotationInfo.LeaderPath3D.Item(1), annotationInfo.LeaderPath3D.Item(2)), layer.Color)
                e.Display.DrawAnnotation(annotationInfo.TextEntity, layer.Color)
            End If
        Next
    End Sub
End Class
End Namespace
