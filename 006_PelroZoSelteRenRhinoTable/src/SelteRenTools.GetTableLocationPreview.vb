' Shows a table following the cursor while a point is picked. On each dynamic draw it reads the
' active viewport's construction plane and moves its origin to the cursor projected onto that
' plane. It then maps the source geometry from world XY onto that plane, draws the copies in black
' and collects them in TranslatedTable. Table itself is never transformed, so every redraw starts
' from the same source. BasePlane keeps the last plane computed.
Imports System.Drawing
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.Display
Imports RenvaRel.SelteRen

Partial Public Class TableClass
    'PREVIEW MOVEMENT
    Public Class GetTableLocationPreview
        Inherits GetPoint

        Public Property Table As ComputedTable


        ''' <summary>
        ''' Table avec points transalté
        ''' </summary>
        Public Property TranslatedTable As ComputedTable


        Public Property BasePlane As Plane = Nothing

        Public Sub New(ByVal Table As ComputedTable, Optional ByVal FontName As String = Nothing, Optional ByVal doc As Rhino.RhinoDoc = Nothing)
            MyBase.New()

            If doc Is Nothing Then doc = Rhino.RhinoDoc.ActiveDoc


            _Table = Table
            ' TranslatedTable gets only the source's size here; its curves and texts are filled in
            ' during drawing.
            _TranslatedTable = New ComputedTable(doc) With {.TableHeigth = Table.TableHeigth, .TableWidth = Table.TableWidth}

            _BasePlane = Plane.WorldXY

        End Sub

        Protected Overrides Sub OnDynamicDraw(ByVal e As GetPointDrawEventArgs)
            MyBase.OnDynamicDraw(e)

            ' Define BasePlane and update the position
            Dim cplane As Plane = e.RhinoDoc.Views.ActiveView.ActiveViewport.ConstructionPlane()

            _BasePlane = cplane

            ' project point to base plane
            Dim pt As Point3d = _BasePlane.ClosestPoint(e.CurrentPoint)


            _BasePlane.Origin = pt


            Dim xForm As Transform = Transform.PlaneToPlane(Plane.WorldXY, _BasePlane)

            ' The lists are replaced on every frame so that copies from earlier cursor positions
            ' do not pile up.
            _TranslatedTable.Curves = New List(Of Curve)
            _TranslatedTable.Texts = New List(Of TextEntity)


            For Each txtEntity As TextEntity In _Table.Texts

                Dim newTxtEntity As TextEntity = txtEntity.Duplicate()
                newTxtEntity.Transform(xForm)

                e.Display.DrawText(newTxtEntity, Color.Black)
                _TranslatedTable.Texts.Add(newTxtEntity)
            Next

            For Each crvTable As Curve In _Table.Curves

                Dim newcrv As Curve = crvTable.DuplicateCurve
                newcrv.Transform(xForm)

                e.Display.DrawCurve(newcrv, Color.Black)
                _TranslatedTable.Curves.Add(newcrv)
            Next

        End Sub

        ''' <summary>
        ''' Only the source changes here; the preview uses the new table on the next dynamic draw.
        ''' </summary>
        Public Sub SetTable(ByVal table As [ComputedTable])
            _Table = table
        End Sub


    End Class

End Class
