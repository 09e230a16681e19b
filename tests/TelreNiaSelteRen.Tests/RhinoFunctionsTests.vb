''' <summary>
''' Exercises the RhinoFunctions helpers, mostly against documents from NewDoc so that objects,
''' layers, styles and block definitions stay inside one fact. Each fact builds its own geometry
''' with the Pt and AddLine helpers, calls the helpers under test, and checks the results with
''' worked numbers or with Near for points. Helpers that write messages are run through WithConsole
''' so their output can be checked. The nested private classes supply a plug-in, a named command and
''' an annotation kind for the cases that need them. The alias fact uses the application-wide alias
''' list instead of a document.
''' </summary>
Public Class RhinoFunctionsTests
    Private Class TestPlugIn
        Inherits Rhino.PlugIns.PlugIn
    End Class

    ''' <summary>An annotation of a kind that GetAnnotationType does not list.</summary>
    Private Class OrdinateDimension
        Inherits AnnotationBase
    End Class

    ''' <summary>
    ''' A command whose English name is fixed when it is built, so the alias fact controls which
    ''' command names exist.
    ''' </summary>
    Private Class NamedCommand
        Inherits Rhino.Commands.Command
        Private ReadOnly _Name As String
        Public Sub New(name As String)
            _Name = name
        End Sub
        Public Overrides ReadOnly Property EnglishName As String
            Get
                Return _Name
            End Get
        End Property
    End Class

    <Fact>
    Public Sub CommandAliases_PrefixEachCommandOnce()
        ' Commands made in this assembly are the test plug-in's.
        Dim commands = {New NamedCommand("Weld"), New NamedCommand("JrTrim"), New NamedCommand("Cut")}
        ' An alias already sits under a prefixed name, and the fact expects it to be replaced by
        ' the plain command name.
        ApplicationSettings.CommandAliasList.Add("JrWeld", "Old")
        RhinoFunctions.AddCommandAliasesWithPrefix(New TestPlugIn(), "Jr")
        Assert.Equal("Weld", ApplicationSettings.CommandAliasList.GetMacro("JrWeld"))
        Assert.Equal("Cut", ApplicationSettings.CommandAliasList.GetMacro("JrCut"))
        ' A command whose name already starts with the prefix gets no second prefix, so no alias
        ' with a doubled prefix exists.
        Assert.False(ApplicationSettings.CommandAliasList.IsAlias("JrJrTrim"))
    End Sub

    <Fact>
    Public Sub UserStrings_AttributesFirst_ThenGeometry_ThenTheBlockParent()
        Dim doc = NewDoc()
        Dim line As New LineCurve(Pt(0, 0), Pt(1, 0))
        line.SetUserString("Zone", "geometry")
        line.SetUserString("Deck", "geometry")
        Dim attributes As New ObjectAttributes()
        attributes.SetUserString("Zone", "attributes")
        Dim obj = CType(doc.Objects.Find(doc.Objects.Add(line, attributes)), CurveObject)
        Assert.Equal("attributes", RhinoFunctions.GetUserString(obj, "Zone"))
        Assert.Equal("geometry", RhinoFunctions.GetUserString(obj, "Deck"))
        ' Keys come from the attributes first and then from the geometry, and the repeated "Zone"
        ' is kept rather than merged.
        Assert.Equal({"Zone", "Zone", "Deck"}, RhinoFunctions.GetUserStrings(obj))

        ' A nested block: the leaf objects of Outer's instance read the instance's strings.
        doc.InstanceDefinitions.Add("Inner", "", Point3d.Origin, New GeometryBase() {line})
        Dim innerInstance As New InstanceReferenceGeometry(doc.InstanceDefinitions.Find("Inner").Id, Transform.Identity)
        Dim outer = doc.InstanceDefinitions.Add("Outer", "", Point3d.Origin, New GeometryBase() {line, innerInstance})
        Dim parentAttributes As New ObjectAttributes()
        parentAttributes.SetUserString("Zone", "parent")
        Dim parent = CType(doc.Objects.Find(doc.Objects.AddInstanceObject(outer, Transform.Translation(New Vector3d(5, 0, 0)), parentAttributes)), InstanceObject)
        Dim map As Dictionary(Of Guid, InstanceObject) = Nothing
        WithConsole("", Sub() map = RhinoFunctions.GetInstanceobjectsParents(doc))
        Dim leaves = RhinoFunctions.GetAllSubObjects(parent)
        ' There are two leaves: the line placed directly in Outer and the line reached through the
        ' nested Inner instance.
        Assert.Equal(2, leaves.Count)
        ' The map sends every leaf, however deeply nested, to the top-level instance and not to an
        ' inner one.
        Assert.All(leaves, Sub(id) Assert.Equal(parent.Id, map(id).Id))
        ' When the map is passed, the leaf's lookup is expected to return the parent instance's
        ' value.
        Assert.Equal("parent", RhinoFunctions.GetUserString(doc.Objects.Find(leaves(0)), "Zone", map))
        Assert.Equal("Outer", RhinoFunctions.GetInstanceDef(CType(parent.Geometry, InstanceReferenceGeometry)).Name)
        ' The lower-case name still finds "Outer", so the lookup is expected to ignore case.
        Assert.Equal(outer, RhinoFunctions.FindInstanceDef(doc, "outer").Index)
    End Sub

    <Fact>
    Public Sub TextBoxes_AndAnnotations()
        Dim doc = NewDoc()
        Dim style = RhinoFunctions.GetUniqueDimStyle(2, "Arial", doc, "Tag")
        ' The first call has already taken "Tag", so the second call is expected to get the name
        ' with a counter appended.
        Assert.Equal("Tag1", RhinoFunctions.GetUniqueDimStyle(2, "Arial", doc, "Tag").Name)
        ' "ABCD" is 4.8 x 2, turned a quarter along world Y.
        Dim text = TextEntity.Create("ABCD", New Plane(Pt(5, 5), Vector3d.YAxis, New Vector3d(-1, 0, 0)), style, False, 0, 0)
        ' GetBox spans the text's own plane, so its X side follows the 4.8 width and its Y side
        ' follows the height of 2.
        Dim box = RhinoFunctions.GetBox(text)
        Assert.Equal({4.8, 2}, {Math.Round(box.X.Length, 6), Math.Round(box.Y.Length, 6)})
        Assert.Equal(4.8, RhinoFunctions.GetWidth(text), 6)
        Near(Pt(5, 5), text.Plane.Origin)
        Dim outline = RhinoFunctions.GetTextEntityBoundingCurve(text)
        Assert.True(outline.IsClosed)
        ' The perimeter is 2 × (4.8 + 2) = 13.6.
        Assert.Equal(13.6, outline.GetLength(), 6)
        Dim corners = outline.DuplicateSegments().Select(Function(s) s.PointAtStart).ToList()
        ' The plane's Y axis is world −X, so the height of 2 runs from X 5 down to 3, while the
        ' width runs from Y 5 up to 9.8.
        Assert.Equal({3.0, 5.0, 5.0, 9.8}, {corners.Min(Function(p) p.X), corners.Max(Function(p) p.X), corners.Min(Function(p) p.Y), corners.Max(Function(p) p.Y)}.Select(Function(v) Math.Round(v, 6)))
        Near(Pt(1, 2, 3), RhinoFunctions.GetTextEntity(Pt(1, 2, 3), "x", doc, style).Plane.Origin)

        Dim note = doc.Objects.Find(RhinoFunctions.AddAnnotationText(doc, Pt(3, 4), "Note", 2.5))
        Assert.Equal("Note", CType(note.Geometry, TextEntity).PlainText)
        Assert.Equal(2.5, CType(note.Geometry, TextEntity).TextHeight)
        Near(Pt(3, 4), CType(note.Geometry, TextEntity).Plane.Origin)
        Assert.Equal(RhinoFunctions.RHAnnotationTypes.TextObject, RhinoFunctions.GetAnnotationType(note))
        Assert.Equal(RhinoFunctions.RHAnnotationTypes.TextObject, RhinoFunctions.GetAnnotationType(note.Geometry))
        Dim leader = doc.Objects.Find(doc.Objects.Add(New Leader()))
        Assert.Equal(RhinoFunctions.RHAnnotationTypes.LeaderObject, RhinoFunctions.GetAnnotationType(leader))
        Assert.Equal(RhinoFunctions.RHAnnotationTypes.OtherObject, RhinoFunctions.GetAnnotationType(AddLine(doc, 0, 0, 1, 0)))
        Dim ordinate = doc.Objects.Find(doc.Objects.Add(New OrdinateDimension()))
        ' Both the object and its bare geometry are expected to fall to OtherObject rather than
        ' fail.
        Assert.Equal(RhinoFunctions.RHAnnotationTypes.OtherObject, RhinoFunctions.GetAnnotationType(ordinate))
        Assert.Equal(RhinoFunctions.RHAnnotationTypes.OtherObject, RhinoFunctions.GetAnnotationType(ordinate.Geometry))

        RhinoFunctions.SetFontName(style, doc, "Courier")
        RhinoFunctions.SetTextHeight(style, doc, 3.5)
        Assert.Equal("Courier", doc.DimStyles.FindId(style.Id).Font.FaceName)
        Assert.Equal(3.5, doc.DimStyles.FindId(style.Id).TextHeight)
        ' The current font is expected to stay Arial even after this style's font was changed.
        Assert.Equal("Arial", RhinoFunctions.GetCurrentFontName(doc))
    End Sub

    <Fact>
    Public Sub Layers_SublayersTwoLevelsDown_AndPaths()
        Dim doc = NewDoc()
        Dim ids As New List(Of Integer)
        For Each name In {"Ship", "Deck", "Plate", "Rib"}
            ' Each layer is a child of the one before, giving the chain Ship, Deck, Plate, Rib,
            ' and each layer gets one line named after it.
            ids.Add(doc.Layers.Add(New Layer With {.Name = name, .ParentLayerId = If(ids.Count = 0, Guid.Empty, doc.Layers(ids.Last()).Id)}))
            AddLine(doc, 0, 0, 1, 0, New ObjectAttributes With {.LayerIndex = ids.Last(), .Name = name})
        Next
        Dim ship = doc.Layers(ids(0))
        ' The recursive search reaches Deck and Plate but stops before Rib, which sits three
        ' levels below Ship.
        Assert.Equal({"Ship", "Deck", "Plate"}, RhinoFunctions.FindByLayer(doc.Objects, ship, True).Select(Function(o) o.Name))
        Assert.Equal({"Ship"}, RhinoFunctions.FindByLayer(doc.Objects, ship, False).Select(Function(o) o.Name))
        ' IsParentLayer is expected to be true for any ancestor, not only a direct parent, and
        ' false the other way round.
        Assert.True(RhinoFunctions.IsParentLayer(ship, doc.Layers(ids(3))))
        Assert.False(RhinoFunctions.IsParentLayer(doc.Layers(ids(3)), ship))
        Assert.Equal(ids(2), RhinoFunctions.FindByFullPath(doc.Layers, "Ship::Deck::Plate"))
        ' A bare name does not match a full path, so the result is -1 with no default and the
        ' given default otherwise.
        Assert.Equal(-1, RhinoFunctions.FindByFullPath(doc.Layers, "Plate"))
        Assert.Equal(99, RhinoFunctions.FindByFullPath(doc.Layers, "Plate", 99))
        Assert.Equal(ids(1), RhinoFunctions.Index(doc.Layers(ids(1))))
    End Sub

    <Fact>
    Public Sub Curves_Centre_Tangency_Split_Blend_Identity()
        Dim a As Curve = New LineCurve(Pt(0, 0), Pt(10, 0))
        Near(Pt(5, 0), RhinoFunctions.GetIsoCenter(a))
        Assert.True(RhinoFunctions.IsTangentWith(a, New LineCurve(Pt(10, 0), Pt(20, 0))))
        Assert.False(RhinoFunctions.CurvesAreTangent(a, New LineCurve(Pt(10, 0), Pt(10, 10))))
        ' A line that meets a's end but runs back towards it is not counted as tangent.
        Assert.False(RhinoFunctions.CurvesAreTangent(a, New LineCurve(Pt(20, 0), Pt(10, 0))))
        ' When the fourth argument is True, an overlapping line counts as tangent.
        Assert.True(RhinoFunctions.CurvesAreTangent(a, New LineCurve(Pt(5, 0), Pt(15, 0)), , True))

        ' Two crossing lines split each other in four; the points keep the pieces that touch them.
        Dim cross As New List(Of Curve) From {a, New LineCurve(Pt(5, -5), Pt(5, 5))}
        RhinoFunctions.SplitCurvesByThemselves(cross)
        ' Both lines cross at (5, 0), so each one breaks into two halves of length 5.
        Assert.Equal({5.0, 5.0, 5.0, 5.0}, cross.Select(Function(c) Math.Round(c.GetLength(), 6)))
        Dim kept As New List(Of Curve) From {a, New LineCurve(Pt(5, -5), Pt(5, 5))}
        ' (1, 0) lies on the left half of a and (5, 4) on the upper half of the vertical line, so
        ' only those two pieces stay.
        RhinoFunctions.SplitCurvesByThemselves(kept, New List(Of Point3d) From {Pt(1, 0), Pt(5, 4)})
        Assert.Equal(2, kept.Count)

        ' The pieces come in reverse order with a gap from 4 to 6, and one merged curve of length
        ' 10 shows the gap is bridged.
        Dim merged = RhinoFunctions.BlendAndMergeCurves(New List(Of Curve) From {New LineCurve(Pt(6, 0), Pt(10, 0)), New LineCurve(Pt(0, 0), Pt(4, 0))})
        Assert.Single(merged)
        Assert.Equal(10, merged(0).GetLength(), 6)

        Assert.True(RhinoFunctions.CurvesAreIdentical(a, New LineCurve(Pt(0, 0), Pt(10, 0))))
        ' The same end points in the opposite direction are not identical, so direction counts.
        Assert.False(RhinoFunctions.CurvesAreIdentical(a, New LineCurve(Pt(10, 0), Pt(0, 0))))
    End Sub

    <Fact>
    Public Sub Sorting_AndSameLists()
        Dim doc = NewDoc()
        Dim objs = {AddLine(doc, 5, 0, 6, 0), AddLine(doc, 0, 0, 1, 0), AddLine(doc, 9, 0, 10, 0)}
        ' The overload for objects orders midpoint X from largest down, unlike the curve overload
        ' below, which orders upward.
        Assert.Equal({9.5, 5.5, 0.5}, RhinoFunctions.SortByXLocation(objs.ToList()).Select(Function(o) o.CurveGeometry.PointAtNormalizedLength(0.5).X))
        Assert.Equal({0.5, 5.5, 9.5}, RhinoFunctions.SortByXLocation(objs.Select(Function(o) o.CurveGeometry).ToArray()).Select(Function(c) c.PointAtNormalizedLength(0.5).X))
        ' SortByID is expected to order objects by the text form of their Id.
        Assert.Equal(objs.Select(Function(o) o.Id.ToString()).OrderBy(Function(s) s), RhinoFunctions.SortByID(objs).Select(Function(o) o.Id.ToString()))
        ' Order is ignored, but a different count or an empty list gives False.
        Assert.True(RhinoFunctions.IsSameCrvObjList(objs.ToList(), objs.AsEnumerable().Reverse().ToList()))
        Assert.False(RhinoFunctions.IsSameCrvObjList(objs.ToList(), objs.Take(2).ToList()))
        Assert.False(RhinoFunctions.IsSameCrvObjList(objs.ToList(), New List(Of CurveObject)))
    End Sub

    <Fact>
    Public Sub Points_Boxes_Colours()
        Dim list As New Rhino.Collections.Point3dList({Pt(0, 0), Pt(10, 0), Pt(4, 4)})
        ' (4, 4) is √2 away from (5, 3), while the other two points are √34 away.
        Near(Pt(4, 4), RhinoFunctions.ClosestPoint(list, Pt(5, 3)))
        Assert.Equal(New Object() {1.0, 2.0, 3.0}, RhinoFunctions.Point3DToVBR(Pt(1, 2, 3)))
        ' Values are rounded to two decimals, trailing zeros are dropped, and the parts are joined
        ' by " ; ".
        Assert.Equal("1.23 ; -4 ; 0.5", RhinoFunctions.LocationToString(Pt(1.23456, -4, 0.5), 2))
        Dim box As New Box(Plane.WorldXY, New Interval(0, 3), New Interval(0, 7), New Interval(0, 1))
        ' The box's Z extent of 1 is not taken as the minimum; only 7 and 3 are expected.
        Assert.Equal({7.0, 3.0}, {RhinoFunctions.GetMaxLength(box), RhinoFunctions.GetMinLength(box)})

        ' Six hues spread round the circle; the two next to red, at 0.36 and 359.64, are left out.
        Dim colours = RhinoFunctions.CreateUniqueColors(4, New List(Of Color) From {Color.Red})
        ' Hues are rounded to the nearest multiple of 4 before comparing, so small conversion
        ' errors do not fail the check.
        Assert.Equal({72, 144, 216, 288}, colours.Select(Function(c) CInt(Math.Round(c.GetHue() / 4) * 4)))
    End Sub

    <Fact>
    Public Sub Units_BothWays_AndTheUnsupportedUnit()
        ' 2 m ÷ 0.3048 m per foot gives 6.5617 ft.
        Assert.Equal(6.5617, RhinoFunctions.ConvertFromMeters(2, UnitSystem.Feet), 4)
        Assert.Equal(1500, RhinoFunctions.ConvertFromMeters(1.5, UnitSystem.Millimeters), 6)
        Assert.Equal(1.5, RhinoFunctions.ConvertToMeters(1500, UnitSystem.Millimeters), 6)
        Assert.Equal(0.9144, RhinoFunctions.ConvertToMeters(1, UnitSystem.Yards), 6)
        Dim result As Double = -1
        ' The unsupported unit writes a message instead of throwing, and the result starts at -1
        ' so the fact can see the helper return 0.
        Assert.Contains("Invalid unit system: None", WithConsole("", Sub() result = RhinoFunctions.ConvertToMeters(1, UnitSystem.None)))
        Assert.Equal(0, result)
        Assert.Equal(0, RhinoFunctions.ConvertFromMeters(1, UnitSystem.None))
    End Sub

    <Fact>
    Public Sub Save_Groups_MainWindow()
        Dim doc = NewDoc()
        ' A fresh Guid in the name keeps runs from overwriting each other's files.
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".3dm")
        Try
            ' UpdateDocumentPath makes the document remember the temp path, so Save writes to that
            ' file.
            doc.WriteFile(path, New Rhino.FileIO.FileWriteOptions With {.UpdateDocumentPath = True})
            AddLine(doc, 0, 0, 1, 0, New ObjectAttributes With {.Name = "Saved"})
            Assert.Contains("Done.", WithConsole("", Sub() RhinoFunctions.Save(doc)))
            ' The object added after the first write must appear in the file, which shows that
            ' Save wrote the document again.
            Assert.Contains("name=Saved", IO.File.ReadAllText(path))
        Finally
            IO.File.Delete(path)
        End Try

        ' Builds attributes that belong to every listed group index.
        Dim Grouped = Function(groups As Integer()) As ObjectAttributes
                          Dim attributes As New ObjectAttributes()
                          For Each g In groups
                              attributes.AddToGroup(g)
                          Next
                          Return attributes
                      End Function
        Dim a = AddLine(doc, 0, 0, 1, 0, Grouped({1}))
        Dim b = AddLine(doc, 0, 0, 1, 0, Grouped({1, 2}))
        Dim c = AddLine(doc, 0, 0, 1, 0, Grouped({2}))
        Dim alone = AddLine(doc, 0, 0, 1, 0)
        Assert.Equal({a.Id, b.Id}, RhinoFunctions.GetGroupedObjects(a).Select(Function(o) o.Id))
        ' b is in groups 1 and 2, so the members of group 1 and then group 2 come back, with b
        ' listed in each.
        Assert.Equal({a.Id, b.Id, b.Id, c.Id}, RhinoFunctions.GetGroupedObjects(b).Select(Function(o) o.Id))
        Assert.Empty(RhinoFunctions.GetGroupedObjects(alone))
        ' With this test document, no main window is expected and the result is Nothing.
        Assert.Null(RhinoFunctions.RhinoMainWindowsRef())
    End Sub
End Class
