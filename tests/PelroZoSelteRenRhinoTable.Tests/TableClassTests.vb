''' <summary>
''' ComputeTable, PreviewTable, ComputedTable.Draw and reading a table back, on a
''' stand-in document. The stand-in's text is 0.6 text heights wide per character, and GetWidth takes
''' the larger of width and height: with text height 2 "abcde" is 6 wide and one character 2.
''' </summary>
Public Class TableClassTests

    ''' <summary>
    ''' Each test gets its own empty document, so dimension styles and objects from other tests are
    ''' not present.
    ''' </summary>
    Private Shared Function NewDoc() As RhinoDoc
        Return RhinoDoc.Create(Nothing)
    End Function

    ''' <summary>
    ''' Text height 2 and Arial under TableClass's base name; in a new document this style is the
    ''' one later found as TableDimStyle0.
    ''' </summary>
    Private Shared Function Style(doc As RhinoDoc) As DimensionStyle
        Return RhinoFunctions.GetUniqueDimStyle(2, "Arial", doc, TableClass.TableDimStyleBaseName)
    End Function

    ''' <summary>
    ''' Two columns and two rows. With height 2, "abcde" is column A's widest text at 6 wide and "x"
    ''' is column B's at 2 wide. The DBNull cell checks how an empty value is drawn.
    ''' </summary>
    Private Shared Function Data(Optional name As String = "T") As DataTable
        Dim t As New DataTable(name)
        t.Columns.Add("A")
        t.Columns.Add("B")
        t.Rows.Add("abcde", "x")
        t.Rows.Add("ab", DBNull.Value)
        Return t
    End Function

    ''' <summary>
    ''' Values are rounded to 6 decimals in the invariant culture, so points are compared as text
    ''' without float noise or a comma separator.
    ''' </summary>
    Private Shared Function Fmt(ParamArray v As Double()) As String
        Return String.Join(" ", v.Select(Function(d) Math.Round(d, 6).ToString(Globalization.CultureInfo.InvariantCulture)))
    End Function

    Private Shared Function Fmt(p As Point3d) As String
        Return Fmt(p.X, p.Y, p.Z)
    End Function

    Private Shared Function Fmt(c As Curve) As String
        Return Fmt(c.PointAtStart) & " > " & Fmt(c.PointAtEnd)
    End Function

    ''' <summary>min X, max X, min Y, max Y of the table's lines</summary>
    Private Shared Function Extents(t As TableClass.ComputedTable) As String
        ' Only line end points count, so these are the frame's extents, not the texts'.
        Dim pts = t.Curves.SelectMany(Function(c) {c.PointAtStart, c.PointAtEnd}).ToList
        Return Fmt(pts.Min(Function(p) p.X), pts.Max(Function(p) p.X), pts.Min(Function(p) p.Y), pts.Max(Function(p) p.Y))
    End Function

    <Fact>
    Public Sub ComputeTable_ColumnsFromWidestTextAndOneLinePerRow()
        Dim doc = NewDoc()
        ' Column A spans 0 to 9 with its text at 1, 6 wide, and column B spans 9 to 14 with its
        ' text at 10, 2 wide. Two rows 3 high give a height of -6, growing downward from the
        ' origin.
        Dim t = New TableClass(doc).ComputeTable(Data(), Style(doc))
        Assert.Equal(4, t.Texts.Count) ' no title row
        ' The three horizontal lines at y 0, -3 and -6 come first, then the verticals at x 0, 9
        ' and 14: Curves(2) is the bottom line and Curves(4) the column divider.
        Assert.Equal(6, t.Curves.Count)
        Assert.Equal(Fmt(14, -6), Fmt(t.TableWidth, t.TableHeigth))
        Assert.Equal(Fmt(1, -2.5, 0), Fmt(t.Texts(0).Plane.Origin))
        Assert.Equal(Fmt(10, -2.5, 0), Fmt(t.Texts(2).Plane.Origin)) ' second column after 1 + 6 + 3
        Assert.Equal(" ", t.Texts(3).PlainText) ' DBNull
        Assert.Equal(Fmt(0, -6, 0) & " > " & Fmt(14, -6, 0), Fmt(t.Curves(2)))
        Assert.Equal(Fmt(9, 0, 0) & " > " & Fmt(9, -6, 0), Fmt(t.Curves(4)))
    End Sub

    <Fact>
    Public Sub ComputeTable_TitleRow()
        Dim doc = NewDoc()
        Dim tc As New TableClass(doc)

        ' With the title below, the data keep 0 to -6 and the title row takes -6 to -9; here the
        ' title is Texts(2), at 1, -8.5.
        Dim below = tc.ComputeTable(Data(), Style(doc), TitleRowMode:=TableClass.TitleRowOpt.Below)
        Assert.Equal("T", below.Texts(2).PlainText)
        Assert.Equal(Fmt(1, -8.5, 0), Fmt(below.Texts(2).Plane.Origin))
        Assert.Equal(-9, below.TableHeigth, 6)
        ' Four horizontal lines now come first, so the divider is Curves(5); it stops at -6,
        ' leaving the title row one undivided cell.
        Assert.Equal(Fmt(9, 0, 0) & " > " & Fmt(9, -6, 0), Fmt(below.Curves(5))) ' open across the title row

        ' With the title above, the title takes 0 to -3 and the data move down one row: the first
        ' data text sits at -5.5 and the divider runs from -3 to -9.
        Dim above = tc.ComputeTable(Data(), Style(doc), TitleRowMode:=TableClass.TitleRowOpt.Above)
        Assert.Equal("T", above.Texts(0).PlainText)
        Assert.Equal(Fmt(1, -2.5, 0), Fmt(above.Texts(0).Plane.Origin))
        Assert.Equal(Fmt(1, -5.5, 0), Fmt(above.Texts(1).Plane.Origin))
        Assert.Equal(Fmt(9, -3, 0) & " > " & Fmt(9, -9, 0), Fmt(above.Curves(5)))

        ' The 18-character title is 21.6 wide at 1.2 per character, wider than the columns' 14, so
        ' the table widens to 23.6.
        Dim wide = tc.ComputeTable(Data("A long table title"), Style(doc), TitleRowMode:=TableClass.TitleRowOpt.Above)
        Assert.Equal(18 * 1.2 + 2, wide.TableWidth, 6) ' the title stretches the table

        ' A title made only of a space counts as none: four texts and a height of -6, as without a
        ' title row.
        Dim blank = tc.ComputeTable(Data(" "), Style(doc), TitleRowMode:=TableClass.TitleRowOpt.Above)
        Assert.Equal(4, blank.Texts.Count) ' no title
        Assert.Equal(-6, blank.TableHeigth, 6)
    End Sub

    <Fact>
    Public Sub ComputeTable_CornerAtOrigin()
        Dim doc = NewDoc()
        Dim tc As New TableClass(doc)
        ' The chosen corner is put at the origin, so the 14 by 6 frame lies right of, left of,
        ' below or above it accordingly.
        Assert.Equal(Fmt(0, 14, -6, 0), Extents(tc.ComputeTable(Data(), Style(doc), TableClass.CornerLocation.UpperLeft)))
        Assert.Equal(Fmt(-14, 0, -6, 0), Extents(tc.ComputeTable(Data(), Style(doc), TableClass.CornerLocation.UpperRight)))
        Assert.Equal(Fmt(0, 14, 0, 6), Extents(tc.ComputeTable(Data(), Style(doc), TableClass.CornerLocation.LowerLeft)))
        Dim lr = tc.ComputeTable(Data(), Style(doc), TableClass.CornerLocation.LowerRight)
        Assert.Equal(Fmt(-14, 0, 0, 6), Extents(lr))
        ' Texts shift by the same amount as the frame: 1 - 14 = -13 and -2.5 + 6 = 3.5.
        Assert.Equal(Fmt(-13, 3.5, 0), Fmt(lr.Texts(0).Plane.Origin)) ' texts move with the lines
    End Sub

    <Fact>
    Public Sub ComputeTable_NoDataOrNoStyle()
        Dim doc = NewDoc()
        ' No data still gives a table, only an empty one, while no style gives Nothing.
        Dim empty = New TableClass(doc).ComputeTable(CType(Nothing, DataTable), Style(doc))
        Assert.Empty(empty.Texts)
        Assert.Empty(empty.Curves)
        Assert.Null(New TableClass(doc).ComputeTable(Data(), Nothing))
    End Sub

    <Fact>
    Public Sub ComputeTable_ObsoleteArrayOverload()
        Dim doc = NewDoc()
        Dim cells(,) As String = {{"abcde", "x"}, {"ab", Nothing}}
#Disable Warning BC40000
        Dim t = New TableClass(doc).ComputeTable(cells, Style(doc), TableClass.CornerLocation.UpperLeft)
#Enable Warning BC40000
        Assert.Equal(4, t.Texts.Count)
        ' The caller's array is changed: its Nothing cell now holds " ".
        Assert.Equal(" ", cells(1, 1))
        Assert.Equal(Fmt(14, -6), Fmt(t.TableWidth, t.TableHeigth))
        Assert.Equal(Fmt(9, 0, 0) & " > " & Fmt(9, -6, 0), Fmt(t.Curves(4)))
    End Sub

    <Fact>
    Public Sub PreviewTable_OptionsThenPoint_OrCancel()
        Dim doc = NewDoc()
        Dim font = TableTools.GetWindowsFontNames().Last
        ' The answers set options one per line, pick a font from the list by name, then give the
        ' point that ends the prompt.
        Console.SetIn(New StringReader(String.Join(vbLf, "FontHeight=3", "Corner=LowerRight", "TitleRow=Above", "Font", font, "10,20,0", "")))
        Dim height As Double = 2, fontName = "Arial", table As TableClass.ComputedTable = Nothing, basePlane As Plane
        Assert.Equal(Result.Success, TableClass.PreviewTable(height, fontName, Data(), doc, table, basePlane, TableClass.TitleRowOpt.None))
        Assert.Equal(3.0, height)
        Assert.Equal(font, fontName)
        Assert.Equal(font, doc.DimStyles.FindName("TableDimStyle0").Font.FaceName)
        Assert.Equal(Fmt(10, 20, 0), Fmt(basePlane.Origin))
        Assert.Equal(TableClass.CornerLocation.LowerRight, table.Corner)
        Assert.Equal(TableClass.TitleRowOpt.Above, table.TitleRowMode)
        ' The table is computed at the origin, not at the point. With height 3 every size scales
        ' by 1.5 from the height-2 table: 14 becomes 21 wide, and 9 becomes 13.5 high with the
        ' title above.
        Assert.Equal(Fmt(-21, 0, 0, 13.5), Extents(table)) ' height 3, title above, still at the origin

        ' A font list left with no font picked keeps the font.
        Console.SetIn(New StringReader(String.Join(vbLf, "Font", "no such font", "")))
        doc = NewDoc()
        ' Leaving the font list with no font picked returns Cancel and leaves both the font name
        ' and the style's face as they were.
        Assert.Equal(Result.Cancel, TableClass.PreviewTable(height, fontName, Data(), doc, table, basePlane, TableClass.TitleRowOpt.None))
        Assert.Equal(font, fontName)
        Assert.Equal(font, doc.DimStyles.FindName("TableDimStyle0").Font.FaceName)
    End Sub

    <Fact>
    Public Sub Draw_AsBlock_WithUserStringsAndRelativePath()
        Dim dir = Path.Combine(Path.GetTempPath(), "table006_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(dir, "model"))
        Dim doc = NewDoc()
        ' Saving with UpdateDocumentPath gives the document a path under model, and the relative
        ' file path is taken from it.
        doc.WriteFile(Path.Combine(dir, "model", "m.3dm"), New FileWriteOptions With {.UpdateDocumentPath = True})
        Dim csv = Path.Combine(dir, "data", "t.csv")
        Dim xml = SelteRen_DotNetExtensions.Serialize(Data())
        Dim t = New TableClass(doc).ComputeTable(Data(), Style(doc), TableClass.CornerLocation.LowerRight, TableClass.TitleRowOpt.Above)

        ' Draw returns the block instance's id; the point 5,5,0 goes into the instance transform,
        ' not the geometry.
        Dim id = t.Draw(New Plane(New Point3d(5, 5, 0), Vector3d.ZAxis), True, xml, False, csv, 1)
        ' The folder can go before the checks: the relative path comes from the paths alone, and
        ' the csv file was never written.
        Directory.Delete(dir, True)

        Dim inst = DirectCast(doc.Objects.Find(id), InstanceObject)
        ' The block instance is the only object in the document; the lines and texts live in its
        ' definition.
        Assert.Single(doc.Objects.Cast(Of RhinoObject))
        Assert.Equal(xml, inst.InstanceDefinition.Description)
        Assert.Equal(t.Texts.Count + t.Curves.Count, inst.InstanceDefinition.GetObjects().Length)
        Dim origin = Point3d.Origin
        origin.Transform(inst.InstanceXform)
        Assert.Equal(Fmt(5, 5, 0), Fmt(origin))
        Dim a = inst.Attributes
        ' Seen from model\m.3dm, the csv in data is one level up, giving ..\data\t.csv with the
        ' system's separator.
        Assert.Equal({csv, Path.Combine("..", "data", "t.csv"), xml, "1", "LowerRight", "Above"},
                     {a.GetUserString("FilePath"), a.GetUserString("RelativeFilePath"), a.GetUserString("TableData"),
                      a.GetUserString("SpreadSheetIndex"), a.GetUserString("TableCorner"), a.GetUserString("TitleRow")})
    End Sub

    <Fact>
    Public Sub Draw_AsLooseObjects_InUnsavedDocument()
        Dim doc = NewDoc()
        Dim t = New TableClass(doc).ComputeTable(Data(), Style(doc))
        ' Drawn loose, Draw returns Guid.Empty and adds the 6 lines and 4 texts. The top line runs
        ' from 5,5 to 19,5, shifted by the plane origin.
        Assert.Equal(Guid.Empty, t.Draw(New Plane(New Point3d(5, 5, 0), Vector3d.ZAxis), False, "xml", False, "/d/t.csv"))
        Dim objs = doc.Objects.Cast(Of RhinoObject).ToList
        Assert.Equal(10, objs.Count)
        Assert.Equal(Fmt(5, 5, 0) & " > " & Fmt(19, 5, 0), Fmt(DirectCast(objs(0), CurveObject).CurveGeometry))
        ' An unsaved document has no path to measure from, so the given path is stored unchanged
        ' on every object.
        Assert.All(objs, Sub(o) Assert.Equal("/d/t.csv", o.Attributes.GetUserString("RelativeFilePath")))
    End Sub

    <Fact>
    Public Sub ReadBack_GetTableObject_GetTableData_GetTableDimStyle()
        Dim doc = NewDoc()
        Dim t = New TableClass(doc).ComputeTable(Data(), Style(doc))
        Dim id = t.Draw(Plane.WorldXY, True, SelteRen_DotNetExtensions.Serialize(Data()))
        Dim plain = doc.InstanceDefinitions.Add("plain", "not a table", Point3d.Origin, New List(Of GeometryBase) From {New LineCurve(Point3d.Origin, New Point3d(1, 0, 0))})
        ' A plain block and a loose curve sit beside the table so the object filter has something
        ' to reject.
        doc.Objects.AddInstanceObject(plain, Transform.Translation(New Vector3d(50, 0, 0)), doc.CreateDefaultAttributes)
        doc.Objects.AddCurve(New LineCurve(Point3d.Origin, New Point3d(0, 1, 0)))

        Dim go As New TableClass.GetTableObject(doc)
        go.GetMultiple(1, 0)
        Assert.Equal(1, go.ObjectCount)
        Assert.Equal(id, go.Object(0).ObjectId)

        Dim def = DirectCast(go.Object(0).Object(), InstanceObject).InstanceDefinition
        Dim back As DataTable = Nothing
        Assert.True(TableClass.GetTableData(def, back))
        ' The DBNull cell comes back as an empty string, not the " " drawn for it.
        Assert.Equal("abcde;x|ab;", String.Join("|", back.Rows.Cast(Of DataRow).Select(Function(r) String.Join(";", r.ItemArray))))
        Assert.False(TableClass.GetTableData(doc.InstanceDefinitions.Find("plain"), back))
        ' A failed read also sets the ByRef table to Nothing.
        Assert.Null(back)

        ' The table's style is found from its definition; the plain block gives Nothing.
        Assert.Equal("TableDimStyle0", TableClass.GetTableDimStyle(doc, def).Name)
        Assert.Null(TableClass.GetTableDimStyle(doc, doc.InstanceDefinitions.Find("plain")))
    End Sub
End Class
