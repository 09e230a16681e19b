''' <summary>
''' Restricts an object pick to valid closed solids. Brep geometry is tested directly. Meshes are
''' converted to a Brep first, on every candidate the filter sees. Other geometry with a Brep form
''' goes through TryConvertBrep. A conversion that yields nothing, an invalid result or an open
''' shape is rejected, as is a missing object.
''' </summary>
Public Class GetSolid
  Inherits Rhino.Input.Custom.GetObject

  Public Overrides Function CustomGeometryFilter(ByVal rhObject As Rhino.DocObjects.RhinoObject, ByVal geometry As Rhino.Geometry.GeometryBase,
ByVal componentIndex As Rhino.Geometry.ComponentIndex) As Boolean
    If rhObject Is Nothing Then Return False

    If (geometry.ObjectType = Rhino.DocObjects.ObjectType.Brep) Then
      Dim Solid As Rhino.Geometry.Brep = TryCast(geometry, Rhino.Geometry.Brep)
      If Solid IsNot Nothing AndAlso Solid.IsValid AndAlso Solid.IsSolid = True Then Return True
    ElseIf (geometry.ObjectType = Rhino.DocObjects.ObjectType.Mesh) Then
      Dim Solid As Rhino.Geometry.Brep = Rhino.Geometry.Brep.CreateFromMesh(CType(geometry, Rhino.Geometry.Mesh), False)
      If Solid IsNot Nothing AndAlso Solid.IsValid AndAlso Solid.IsSolid = True Then Return True
    ElseIf geometry.HasBrepForm Then
      Dim Solid As Rhino.Geometry.Brep = Rhino.Geometry.Brep.TryConvertBrep(geometry)
      If Solid IsNot Nothing AndAlso Solid.IsValid AndAlso Solid.IsSolid = True Then Return True
    Else : Return False
    End If

    Return False

  End Function
End Class
