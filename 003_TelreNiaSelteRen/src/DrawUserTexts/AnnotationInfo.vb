Imports Rh = Rhino
Imports Rg = Rhino.Geometry

Namespace DrawUserTexts
''' <summary>
''' One label computed by UserTextGeneration: its text entity, box and outline, and its leader
''' when it is placed off the curve.
''' </summary>
Public Class AnnotationInfo
    Public Property TextEntity As Rg.TextEntity
    Public Property Box As Rg.Box
    Public Property BoundingCurve As Rg.Curve
    Public Property Attributes As Rh.DocObjects.ObjectAttributes
    Public Property TextLeftStartPlane As Rg.Plane
    Public Property IsLongerThanCurve As Boolean
    Public Property IsLeader As Boolean
    Public Property LeaderPath3D As List(Of Rg.Point3d)
    Public Property UnsolvedIntersection As Boolean
    Public Property IsTextUsingFallBackValue As Boolean

    ''' <summary>
    ''' The text box's extent along the text's own X axis.
    ''' </summary>
    Public ReadOnly Property TextBoxWidth As Double
        Get
            Return Box.X.Length
        End Get
    End Property

    ''' <summary>
    ''' The text box's extent along the text's own Y axis.
    ''' </summary>
    Public ReadOnly Property TextBoxHeight As Double
        Get
            Return Box.Y.Length
        End Get
    End Property

    ''' <summary>
    ''' The leader's segments, from one point of LeaderPath3D to the next.
    ''' </summary>
    Public ReadOnly Property LeaderCurves As List(Of Rg.Curve)
        Get
            Dim Result As New List(Of Rg.Curve)
            If LeaderPath3D Is Nothing Then Return Result
            For i As Integer = 0 To LeaderPath3D.Count - 2
                Result.Add(New Rg.LineCurve(LeaderPath3D(i), LeaderPath3D(i + 1)))
            Next
            Return Result
        End Get
    End Property
End Class
End Namespace
