' Approximates a curve's length, centroid and second moments by sampling points evenly spaced
' along its arc length, treating the curve as a wire of unit density. The centroid is computed
' before the inertia because the inertia sums squared distances measured from it.
Imports Rhino.Geometry

Public Class CurveMassProperties

  Private ReadOnly _Inertia As Point3d
  Public ReadOnly Property Inertia As Point3d
    Get
      Return _Inertia
    End Get
  End Property

  Private ReadOnly _Centroid As Point3d
  Public ReadOnly Property Centroid As Point3d
    Get
      Return _Centroid
    End Get
  End Property

  Private ReadOnly _Length As Double
  Public ReadOnly Property Length As Double
    Get
      Return _Length
    End Get
  End Property

  Private ReadOnly _Crv As Curve
  Public Sub New(Crv As Curve)
    _Crv = Crv
    _Length = Crv.GetLength
    _Centroid = GetCurveCentroid(_Crv)
    _Inertia = CType(GetCurveInertia(_Crv, _Centroid), Point3d)
  End Sub

  Private Function GetCurveCentroid(crv As Rhino.Geometry.Curve) As Point3d

    Dim CentroidPoint As Point3d
    CentroidPoint = New Point3d(0, 0, 0)

    For i As Double = 1 To 199
      CentroidPoint = CentroidPoint + crv.PointAtNormalizedLength(i / 200)
    Next

    ' Endpoints get half weight, as in the trapezoid rule over 200 arc-length steps. For a line
    ' from (0,0,0) to (10,0,0), the sum is 995+0+5=1000, and 1000/200 gives x=5.
    CentroidPoint = CentroidPoint + (crv.PointAtStart) / 2
    CentroidPoint = CentroidPoint + (crv.PointAtEnd) / 2
    CentroidPoint /= 200
    ' centre de gravité du panneau
    Return CentroidPoint

  End Function

  Private Function GetCurveInertia(crv As Rhino.Geometry.Curve, G As Point3d) As Vector3d

    Dim p As Point3d
    Dim Inertia As Vector3d
    Inertia = New Vector3d(0, 0, 0)

    'Incrémentation de 1000 pour calcul d'inertie précis 
    For i As Double = 0.5 To 999.5

      p = crv.PointAtNormalizedLength(i / 1000)

      Inertia.X += (p.Y - G.Y) ^ 2 + (p.Z - G.Z) ^ 2
      Inertia.Y += (p.X - G.X) ^ 2 + (p.Z - G.Z) ^ 2
      Inertia.Z += (p.X - G.X) ^ 2 + (p.Y - G.Y) ^ 2

    Next
    ' Multiplying by the step length L/1000 turns the 1000 midpoint samples into an integral of
    ' squared distance from each axis through G. A line of length 10 along X, centred on G, gives
    ' X=0 and Y=Z≈10³/12≈83.3.
    Inertia *= crv.GetLength / 1000

    Return Inertia


  End Function

End Class
