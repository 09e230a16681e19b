''' <summary>
''' 006: the table tool's flow on a stand-in Rhino document. Reads the .csv/.xlsx/.xls file given,
''' places the table with the answers typed on standard input (separator or sheet, then options
''' such as Corner=LowerRight, then a point x,y,z), draws it as a block, selects it back and
''' prints its data and the drawn objects.
''' </summary>
Module Example006
    Function Run(args As String()) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: Examples.exe 006 FILE.csv|FILE.xlsx|FILE.xls  (answers on standard input)")
            Return 2
        End If
        Dim doc = Rhino.RhinoDoc.Create(Nothing)
        Dim filePath = IO.Path.GetFullPath(args(0))
        ' -1 lets ReadTableFile ask for the sheet when a workbook has several; the index chosen
        ' comes back here, and Draw stores it with the table.
        Dim sheetIndex As Integer = -1
        ' ";" is the separator offered for a .csv file, and True has it confirmed or replaced from
        ' standard input, so the first answer typed may be the separator.
        Dim data = PelroZo.SelteRen.RhinoTable.TableTools.ReadTableFile(filePath, ";", True, sheetIndex)
        ' Nothing comes back for an empty .csv, a missing file, or an extension other than .csv,
        ' .xlsx and .xls.
        If data Is Nothing Then
            Console.WriteLine("No table read from " & filePath)
            Return 1
        End If
        Console.WriteLine("Read table '{0}': {1} rows, {2} columns", data.TableName, data.Rows.Count, data.Columns.Count)

        Dim fontHeight As Double = 2.5
        Dim fontName As String = "Arial"
        Dim table As PelroZo.SelteRen.RhinoTable.TableClass.ComputedTable = Nothing
        Dim basePlane As Rhino.Geometry.Plane
        ' PreviewTable reads option answers such as FontHeight=3 or Corner=LowerRight until it
        ' gets a point. Through its ByRef arguments it hands back the updated height and font, the
        ' computed table and a plane at that point.
        Dim res = PelroZo.SelteRen.RhinoTable.TableClass.PreviewTable(fontHeight, fontName, data, doc, table, basePlane, PelroZo.SelteRen.RhinoTable.TableClass.TitleRowOpt.Above)
        If res <> Rhino.Commands.Result.Success Then
            Console.WriteLine("Placement: " & res.ToString)
            Return 1
        End If
        Console.WriteLine("Placed at {0} with font '{1}', height {2}, corner {3}, title row {4}", basePlane.Origin, fontName, fontHeight, table.Corner, table.TitleRowMode)

        ' True draws the table as one block instance; the serialized data, file path and sheet
        ' index are kept with it, and the selection below reads them back.
        table.Draw(basePlane, True, GalleVo.SelteRen.SelteRen_DotNetExtensions.Serialize(data), False, filePath, sheetIndex)

        ' GetTableObject lets through only table blocks, so loose curves and other blocks are not
        ' picked; GetMultiple(1, 0) asks for one or more.
        Dim go As New PelroZo.SelteRen.RhinoTable.TableClass.GetTableObject(doc)
        go.GetMultiple(1, 0)
        For i = 0 To go.ObjectCount - 1
            Dim inst = DirectCast(go.Object(i).Object(), Rhino.DocObjects.InstanceObject)
            Dim back As DataTable = Nothing
            ' Blocks without stored table data give False and are skipped.
            If Not PelroZo.SelteRen.RhinoTable.TableClass.GetTableData(inst.InstanceDefinition, back) Then Continue For
            Console.WriteLine("Table block '{0}' ({1}), user strings TableCorner={2} TitleRow={3} SpreadSheetIndex={4}, rows:",
                              inst.InstanceDefinition.Name, back.TableName, inst.Attributes.GetUserString("TableCorner"),
                              inst.Attributes.GetUserString("TitleRow"), inst.Attributes.GetUserString("SpreadSheetIndex"))
            For Each row As DataRow In back.Rows
                Console.WriteLine("  " & String.Join(" | ", row.ItemArray))
            Next
            Console.WriteLine("Drawn objects:")
            ' The block's sub-objects are the table's lines and texts, printed according to their
            ' kind.
            For Each obj In inst.GetSubObjects()
                Dim crv = TryCast(obj, Rhino.DocObjects.CurveObject)
                Dim txt = TryCast(obj, Rhino.DocObjects.AnnotationObjectBase)
                If crv IsNot Nothing Then
                    Console.WriteLine("  line {0} -> {1}", crv.CurveGeometry.PointAtStart, crv.CurveGeometry.PointAtEnd)
                ElseIf txt IsNot Nothing Then
                    Console.WriteLine("  text '{0}' at {1}", txt.AnnotationGeometry.PlainText, txt.AnnotationGeometry.Plane.Origin)
                End If
            Next
        Next
        Return 0
    End Function
End Module
