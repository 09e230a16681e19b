' Holds a table's texts, curves and size, and adds them to the document. Draw builds a transform
' from world XY to the target plane. It stores the file path, a path relative to the saved
' document's folder, the serialized data, the sheet index, the corner and the title-row mode as
' user strings. It then either defines a block from the geometry and inserts one instance with
' that transform, or adds each piece as its own object. When the geometry is already placed and a
' block is wanted, it is first moved back by the inverse, so the definition sits at world origin.
Imports Rhino
Imports Rhino.FileIO
Imports Rhino.Geometry
Imports Rhino.DocObjects
Imports RenvaRel.SelteRen
Imports GalleVo.SelteRen
Imports System.IO

Partial Public Class TableClass

    Public Class [ComputedTable]
        Dim Doc As RhinoDoc

        ''' <summary>
        ''' Builds a new list on each read, texts first and then curves, and skips a list that is
        ''' Nothing.
        ''' </summary>
        Public ReadOnly Property GeometryList As List(Of GeometryBase)
            Get
                Dim FinalList As New List(Of GeometryBase)
                If Texts IsNot Nothing Then
                    FinalList.AddRange(Texts)
                End If
                If Curves IsNot Nothing Then
                    FinalList.AddRange(Curves)
                End If

                Return FinalList
            End Get
        End Property

        Public Property Texts As New List(Of TextEntity)

        Public Property Curves As New List(Of Curve)

        Public Property TableWidth As Double

        Public Property TableHeigth As Double

        Public Property Corner As CornerLocation = CornerLocation.UpperLeft

        Public Property TitleRowMode As TitleRowOpt = TitleRowOpt.None

        Public Sub New(ByVal doc As RhinoDoc)
            Me.Doc = doc
        End Sub

        Public Function Draw(ByVal TargetPlane As Plane, Optional DrawAsBlock As Boolean = True, Optional SerializedTableValues As String = Nothing, Optional GeometryIsAlreadyTransformed As Boolean = False, Optional filePath As String = "", Optional SpreadSheetIndex As Integer = -1) As Guid

            ' Falls back to the absolute path when the document is unsaved or the relative path
            ' cannot be computed.
            Dim relPath As String = filePath
            'create relative path
            If Not String.IsNullOrEmpty(Doc.Path) Then
                Dim currentDir = Path.GetDirectoryName(Doc.Path)
                Try
                    relPath = SelteRen_PathExtended.GetRelativePath(currentDir, filePath)
                Catch ex As Exception
                    relPath = filePath
                End Try
            End If


            ' This stays an empty Guid unless a block instance is added, because the loose-object
            ' branch never assigns it.
            Dim tableId As New Guid
            Dim attributes As Rhino.DocObjects.ObjectAttributes = Doc.CreateDefaultAttributes

            attributes.SetUserString("FilePath", filePath)
            attributes.SetUserString("RelativeFilePath", relPath)
            attributes.SetUserString("TableData", SerializedTableValues)
            attributes.SetUserString("SpreadSheetIndex", SpreadSheetIndex.ToString())
            attributes.SetUserString("TableCorner", Corner.ToString)
            attributes.SetUserString("TitleRow", TitleRowMode.ToString)
            Dim xForm = Rhino.Geometry.Transform.PlaneToPlane(Plane.WorldXY, TargetPlane)

            'create geolist
            Dim geolist As New List(Of GeometryBase)
            ' The list holds the same objects as Curves and Texts, so the transforms below change
            ' the table's own geometry.
            geolist.AddRange(Me._Curves)
            geolist.AddRange(Me._Texts)

            'transform geolist in order to have the right orientation
            If GeometryIsAlreadyTransformed AndAlso DrawAsBlock Then
                Dim reverseXform As Transform
                xForm.TryGetInverse(reverseXform)
                For Each geo In geolist
                    geo.Transform(reverseXform)
                Next
            End If

            If DrawAsBlock Then
                ' The serialized table text becomes the definition's description, which
                ' GetTableData later reads back as a DataTable.
                Dim blockIndex = Doc.InstanceDefinitions.Add(Doc.InstanceDefinitions.GetUnusedInstanceDefinitionName, SerializedTableValues, Point3d.Origin, geolist)


                tableId = Doc.Objects.AddInstanceObject(blockIndex, xForm, attributes)
            Else
                For Each geo As GeometryBase In geolist

                    ' Geometry already on the target plane is added as it is; anything else gets
                    ' the same plane-to-plane transform.
                    If Not GeometryIsAlreadyTransformed Then
                        geo.Transform(xForm)
                    End If

                    Doc.Objects.Add(geo, attributes)
                Next

            End If

            Doc.Views.Redraw()
            Return tableId

        End Function


    End Class

End Class
