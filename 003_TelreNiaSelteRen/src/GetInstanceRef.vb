''' <summary>
''' Restricts an object pick to block instance references placed in model space. A missing object or
''' geometry, any other geometry type, or any other space is rejected.
''' </summary>
Public Class GetInstanceRef
  Inherits Rhino.Input.Custom.GetObject

  Public Overrides Function CustomGeometryFilter(ByVal rhObject As Rhino.DocObjects.RhinoObject, ByVal geometry As Rhino.Geometry.GeometryBase,
    ByVal componentIndex As Rhino.Geometry.ComponentIndex) As Boolean

    ' Only block instances placed in model space
    If Not rhObject Is Nothing AndAlso Not geometry Is Nothing AndAlso (TypeOf geometry Is Rhino.Geometry.InstanceReferenceGeometry And
    rhObject.Attributes.Space = Rhino.DocObjects.ActiveSpace.ModelSpace) Then Return True
    Return False

  End Function
End Class
