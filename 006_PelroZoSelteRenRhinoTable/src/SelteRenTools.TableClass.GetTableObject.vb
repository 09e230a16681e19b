' A selection getter that accepts only block instances whose definition description can be read
' back as a DataTable.
Imports System.Data
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Input.Custom
Imports Rhino.Input

Partial Public Class TableClass
    Public Class GetTableObject
        Inherits GetObject

        Private ReadOnly doc As Rhino.RhinoDoc

        Public Sub New()
            MyBase.New()
            Me.doc = Rhino.RhinoDoc.ActiveDoc
        End Sub

        Public Sub New(ByVal doc As Rhino.RhinoDoc)
            MyBase.New()
            Me.doc = doc
        End Sub

        ' Custom geometry filter
        Public Overrides Function CustomGeometryFilter(ByVal rhObject As RhinoObject, ByVal geometry As GeometryBase, ByVal componentIndex As ComponentIndex) As Boolean

            ' Rejects empty picks before the object type is examined.
            If rhObject Is Nothing OrElse rhObject.Geometry Is Nothing Then Return False

            If rhObject.Geometry.ObjectType = ObjectType.InstanceReference Then
                Dim TableData As DataTable = Nothing
                ' This cast depends on the instance-reference check just above.
                Dim Definition As InstanceDefinition = DirectCast(rhObject, InstanceObject).InstanceDefinition

                If Definition Is Nothing Then Return False
                ' The parsed DataTable is thrown away, since only success matters here. A failed
                ' read prints an error line each time the filter runs.
                Return GetTableData(Definition, TableData)
            End If

            Return False
        End Function

    End Class
End Class
