''' <summary>
''' Exercises block and G-centre code on a fresh document. Helpers build a block definition named
''' "Part" holding one line, place instances of it by pure translation from the origin, and run an
''' object getter to collect what its filter accepts. The getter tests check that only model-space
''' instances and closed meshes or solids pass. The G tests show that a centre given in world
''' coordinates through an instance is stored in block coordinates, read back from the definition,
''' and marked by a single coloured point. The grouping test sums mass, centre and inertia over
''' instances, optionally filtered by layer, and lists the definitions used on a layer.
''' </summary>
Public Class BlockTests
    ''' <summary>A closed tetrahedron, or open without its last face.</summary>
    Private Shared Function Tetrahedron(closed As Boolean) As Mesh
        Dim m As New Mesh()
        m.Vertices.Add(0, 0, 0) : m.Vertices.Add(1, 0, 0) : m.Vertices.Add(0, 1, 0) : m.Vertices.Add(0, 0, 1)
        m.Faces.AddFace(0, 2, 1) : m.Faces.AddFace(0, 1, 3) : m.Faces.AddFace(1, 2, 3)
        ' The fourth face closes the shell. Without it, both the mesh and the brep made from it
        ' are open, and GetSolid must refuse them.
        If closed Then m.Faces.AddFace(0, 3, 2)
        Return m
    End Function

    Private Shared Function AddBlock(doc As RhinoDoc) As Integer
        ' The base point is the origin, so an instance's translation is exactly its insertion
        ' offset. The returned index is what Place needs.
        Return doc.InstanceDefinitions.Add("Part", "", Point3d.Origin, New GeometryBase() {New LineCurve(Pt(0, 0), Pt(4, 0))})
    End Function

    Private Shared Function Place(doc As RhinoDoc, index As Integer, x As Double, y As Double, Optional attributes As ObjectAttributes = Nothing) As RhinoObject
        ' With no attributes, the instance gets default ones, which place it in model space. The
        ' id from AddInstanceObject is turned back into its object.
        Return doc.Objects.Find(doc.Objects.AddInstanceObject(index, Transform.Translation(New Vector3d(x, y, 0)), If(attributes, New ObjectAttributes)))
    End Function

    Private Shared Function Selected(go As Rhino.Input.Custom.GetObject) As List(Of Guid)
        ' A minimum of 1 and a maximum of 0 means no upper limit, so the getter returns every
        ' object its filter accepts.
        go.GetMultiple(1, 0)
        Return go.Objects().Select(Function(o) o.ObjectId).ToList()
    End Function

    <Fact>
    Public Sub GetInstanceRefAndGetSolid_SelectOnlyWhatTheyFilter()
        Dim doc = NewDoc()
        Dim index = AddBlock(doc)
        Dim model = Place(doc, index, 5, 0)
        ' The page-space instance must be filtered out, so only the model-space instance is
        ' expected.
        Place(doc, index, 9, 0, New ObjectAttributes With {.Space = ActiveSpace.PageSpace})
        AddLine(doc, 0, 0, 1, 1)
        Dim closedMesh = doc.Objects.Add(Tetrahedron(True), New ObjectAttributes)
        doc.Objects.Add(Tetrahedron(False), New ObjectAttributes)
        Dim solid = doc.Objects.Add(Brep.CreateFromMesh(Tetrahedron(True), False), New ObjectAttributes)
        ' The open mesh and the open brep are both excluded, leaving only the closed mesh and the
        ' solid.
        doc.Objects.Add(Brep.CreateFromMesh(Tetrahedron(False), False), New ObjectAttributes)

        Assert.Equal({model.Id}, Selected(New GetInstanceRef()))
        Assert.Equal({closedMesh, solid}, Selected(New GetSolid()))
    End Sub

    <Fact>
    Public Sub GBlockData_WrittenThroughAnInstance_ReadBack_AndMarked()
        Dim doc = NewDoc()
        Dim index = AddBlock(doc)
        Dim inst = Place(doc, index, 10, 0)
        ' G given in world coordinates is stored in block coordinates.
        Assert.True(GCenterBlockDataClass.SetGBlockData(inst, 12.5, Pt(12, 3), "Part"))
        Dim data As GCenterBlockDataClass = Nothing
        Dim world As Point3d
        ' The instance sits at x = 10, so the world G (12, 3) is stored as (2, 3) in block
        ' coordinates and mapped back to (12, 3) on read.
        Assert.True(GCenterBlockDataClass.GetGBlockData(inst, data, world))
        Assert.Equal(12.5, data.Mass)
        Assert.Equal("Part", data.Name)
        Near(Pt(2, 3), data.GLocationBlock)
        Near(Pt(12, 3), world)
        ' Reading straight from the definition gives the same mass and name as reading through the
        ' instance.
        Dim read = GCenterBlockDataClass.ReadFromGBlockDef(doc.InstanceDefinitions.Find("Part"), doc)
        Assert.Equal(12.5, read.Mass)
        Assert.Equal("Part", read.Name)

        ' One marker at G, green for a positive mass, however often the block is refreshed.
        GCenterBlockDataClass.RefreshBlockDef(doc.InstanceDefinitions.Find("Part"))
        GCenterBlockDataClass.RefreshBlockDef(doc.InstanceDefinitions.Find("Part"))
        Dim Markers = Function() doc.InstanceDefinitions.Find("Part").GetObjects().Where(Function(o) o.Name = "GPointDefinition").ToList()
        ' The definition holds its original line plus exactly one marker after two refreshes, so
        ' each refresh replaces the marker instead of adding one.
        Assert.Equal(2, doc.InstanceDefinitions.Find("Part").GetObjects().Length)
        Assert.Single(Markers())
        Near(Pt(2, 3), Markers()(0).Geometry.GetBoundingBox(True).Min)
        Assert.Equal(Color.Green.ToArgb(), Markers()(0).Attributes.ObjectColor.ToArgb())
        ' Writing a mass of 0 recolours the single marker red instead of green.
        Call New GCenterBlockDataClass(0, Pt(2, 3), "Part").WriteToGBlockDef(inst)
        Assert.Single(Markers())
        Assert.Equal(Color.Red.ToArgb(), Markers()(0).Attributes.ObjectColor.ToArgb())

        ' Any other object is refused.
        Dim curve As RhinoObject = AddLine(doc, 0, 0, 1, 0)
        ' A curve is not an instance: both setter overloads return False, and the getter also
        ' resets data to Nothing.
        Assert.False(GCenterBlockDataClass.SetGBlockData(curve, New GCenterBlockDataClass()))
        Assert.False(GCenterBlockDataClass.SetGBlockData(curve, 1, Pt(0, 0), "Curve"))
        Assert.False(GCenterBlockDataClass.GetGBlockData(curve, data, world))
        Assert.Null(data)
    End Sub

    <Fact>
    Public Sub GroupedData_SumsTheInstances_AndFiltersByLayer()
        Dim doc = NewDoc()
        Dim frame = doc.Layers.Add(New Layer With {.Name = "Frame *ALU*"})
        Dim empty = doc.Layers.Add(New Layer With {.Name = "Empty"})
        Dim index = AddBlock(doc)
        Dim inst = Place(doc, index, 10, 0)
        Place(doc, index, 14, 2, New ObjectAttributes With {.LayerIndex = frame})
        GCenterBlockDataClass.SetGBlockData(inst, 12.5, Pt(12, 3), "Part")
        Dim def = doc.InstanceDefinitions.Find("Part")

        ' G of the two instances: (12,3,0) and (16,5,0).
        Dim name As String = Nothing, mass As Double, g As Point3d, unit As Double, qty As Integer, inertia As Point3d
        ' The two instances of 12.5 give a total of 25, and G is their mean: ((12 + 16)/2, (3 +
        ' 5)/2) = (14, 4). The inertia (2, 8, 10) equals the summed squared offsets from G: dy of
        ' ±1 gives 2 about X, dx of ±2 gives 8 about Y, and Z takes both, 10.
        Assert.True(GCenterBlockDataClass.GetGblockDefinitionGroupedData(def, name, mass, g, unit, qty, inertia))
        Assert.Equal("Part", name)
        Assert.Equal(25, mass, 6)
        Assert.Equal(12.5, unit, 6)
        Assert.Equal(2, qty)
        Near(Pt(14, 4), g)
        Near(Pt(2, 8, 10), inertia)

        ' The layer filter keeps only the instance on "Frame *ALU*", 12.5 at (16, 5). The name is
        ' prefixed with the layer's short name, with its *ALU* tag cut, followed by " // ".
        Assert.True(GCenterBlockDataClass.GetGblockDefinitionGroupedData(def, name, mass, g, unit, qty, inertia, True, frame))
        Assert.Equal("Frame // Part", name)
        Assert.Equal(1, qty)
        Assert.Equal(12.5, mass, 6)
        Near(Pt(16, 5), g)

        ' Only definitions with an instance on the given layer are listed, so the layer with no
        ' objects gives none.
        Assert.Equal({def.Id}, GCenterBlockDataClass.GetModelUsedBlockDefsByLayer(frame).Select(Function(d) d.Id))
        Assert.Empty(GCenterBlockDataClass.GetModelUsedBlockDefsByLayer(empty))
    End Sub
End Class
