Imports TelreNia.SelteRen.DrawUserTexts

Public Class LabelTests
    <Fact>
    Public Sub CreateAnnotationInfo_TakesTheTextFromTheKey()
        Dim doc = NewDoc()
        Dim attributes As New ObjectAttributes With {.Name = "W1", .LayerIndex = doc.Layers.Add(New Layer With {.Name = "Walls"})}
        attributes.SetUserString("Tag", "T-12")
        Dim wall = AddLine(doc, 0, 0, 100, 0, attributes)
        ' Each label uses text height 2 and Arial, leaves the optional placement arguments empty,
        ' and falls back to "<?>".
        Dim Label = Function(key As String) UserTextGeneration.CreateAnnotationInfo(wall, 2, "Arial", , , , key, "<?>")
        ' Keys starting with # read the object's own attributes, its name or its layer name; other
        ' keys read user strings.
        Assert.Equal("W1", Label("#ObjectName").TextEntity.PlainText)
        Assert.Equal("Walls", Label("#ObjectLayerName").TextEntity.PlainText)
        Assert.Equal("T-12", Label("Tag").TextEntity.PlainText)
        ' A missing key gives the fallback text and sets IsTextUsingFallBackValue; a found key
        ' leaves that flag False.
        Dim missing = Label("Missing")
        Assert.Equal("<?>", missing.TextEntity.PlainText)
        Assert.True(missing.IsTextUsingFallBackValue)
        Assert.False(Label("Tag").IsTextUsingFallBackValue)
        ' There is no annotation at all when a missing key has an empty fallback, or when the key
        ' itself is empty.
        Assert.Null(UserTextGeneration.CreateAnnotationInfo(wall, 2, "Arial", , , , "Missing", ""))
        Assert.Null(Label(""))
    End Sub

    <Fact>
    Public Sub CreateAnnotationInfo_PlacesOnTheCurve_MovesAlong_OrUsesALeader()
        Dim doc = NewDoc()
        Dim attributes As New ObjectAttributes()
        attributes.SetUserString("Tag", "T-12") ' 4.8 wide, 2 high
        Dim wall = AddLine(doc, 0, 0, 100, 0, attributes)
        Dim Label = Function(obj As CurveObject, others As List(Of Curve), placed As List(Of AnnotationInfo)) UserTextGeneration.CreateAnnotationInfo(obj, 2, "Arial", others, , placed, "Tag")

        ' Free: centred above the middle, h/4 + h/2 off the curve.
        Dim free = Label(wall, New List(Of Curve) From {wall.CurveGeometry}, Nothing)
        Assert.False(free.IsLeader)
        Near(Pt(50, 1.5), free.TextEntity.Plane.Origin)
        Assert.Equal(4.8, free.TextBoxWidth, 6)
        Assert.Equal(2, free.TextBoxHeight, 6)

        ' A curve crossing the middle pushes it along the wall, clear of the crossing.
        Dim moved = Label(wall, New List(Of Curve) From {wall.CurveGeometry, New LineCurve(Pt(50, -10), Pt(50, 10))}, Nothing)
        Assert.False(moved.IsLeader)
        Assert.True(Math.Abs(moved.TextEntity.Plane.Origin.X - 50) > 2.4)
        Assert.Equal(1.5, moved.TextEntity.Plane.Origin.Y, 6)

        ' Longer than its curve: a leader up and right from the middle; a second one beside it
        ' avoids the first label and turns left.
        Dim shortA = AddLine(doc, 0, 20, 2, 20, attributes)
        Dim shortB = AddLine(doc, 0, 21, 2, 21, attributes)
        Dim curves As New List(Of Curve) From {shortA.CurveGeometry, shortB.CurveGeometry}
        Dim existing As New List(Of AnnotationInfo)
        Dim first = Label(shortA, curves, existing)
        Assert.True(first.IsLongerThanCurve)
        Assert.True(first.IsLeader)
        Assert.Equal(3, first.LeaderPath3D.Count)
        Near(Pt(1, 20), first.LeaderPath3D(0))
        Near(Pt(14, 28), first.LeaderPath3D(2))
        Assert.Equal(2, first.LeaderCurves.Count)
        existing.Add(first)
        Dim second = Label(shortB, curves, existing)
        Assert.True(second.IsLeader)
        Near(Pt(-12, 29), second.LeaderPath3D(2))
        Assert.False(second.UnsolvedIntersection)

        ' Blocked above all along and below at the middle, on a curve whose parameter runs 0 to 1:
        ' the label moves along below it, clear of the crossing and still over the curve.
        Dim blockers As New List(Of Curve) From {New LineCurve(Pt(-10, 2.5), Pt(110, 2.5)), New LineCurve(Pt(50, -10), Pt(50, 10))}
        Dim below = UserTextGeneration.CreateAnnotationInfo(doc, New PolylineCurve({Pt(0, 0), Pt(100, 0)}), New ObjectAttributes, "T-12", 2, "Arial", blockers)
        Assert.False(below.IsLeader)
        Assert.Equal(-1.5, below.TextEntity.Plane.Origin.Y, 6)
        Assert.InRange(below.TextEntity.Plane.Origin.X, 52.4, 97.6)
    End Sub

    <Fact>
    Public Sub Preview_RecomputesOnEachSetting_AndDrawsWhenEnabled()
        Dim doc = NewDoc()
        Dim labels = doc.Layers.Add(New Layer With {.Name = "Labels"})
        Dim walls As New List(Of CurveObject) From {AddLine(doc, 0, 0, 100, 0, New ObjectAttributes With {.Name = "W1"}),
                                                    AddLine(doc, 0, 50, 100, 50, New ObjectAttributes With {.Name = "W2"})}
        ' Each property setter recomputes CreatedAnnotationsInfos, as the checks after every
        ' assignment show.
        Dim preview As New DrawUserTextsPreview With {.UseCurveLayer = True, .AttributeKey = "#ObjectName", .TextHeight = 2}
        Dim Texts = Function() preview.CreatedAnnotationsInfos.Select(Function(i) i.TextEntity.PlainText)
        preview.InputCurveObjects = walls
        Assert.Equal({"W1", "W2"}, Texts())
        preview.AttributeKey = "Tag"
        Assert.Equal({"<?>", "<?>"}, Texts())
        ' Once the curve's layer is no longer used, every label goes to LayerID's layer, and the
        ' new height of 4 is applied.
        preview.UseCurveLayer = False
        preview.LayerID = doc.Layers(labels).Id
        preview.TextHeight = 4
        Assert.Equal(4, preview.CreatedAnnotationsInfos(0).TextBoxHeight, 6)
        Assert.All(preview.CreatedAnnotationsInfos, Sub(i) Assert.Equal(labels, i.Attributes.LayerIndex))

        ' Only an enabled preview draws: the two fallback labels appear during the redraw, and
        ' nothing is drawn once it is disabled.
        preview.Enabled = True
        Dim drawn = WithConsole("", Sub() doc.Views.Redraw())
        preview.Enabled = False
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(drawn, "DrawAnnotation.*<\?>").Count)
        Assert.DoesNotContain("DrawAnnotation", WithConsole("", Sub() doc.Views.Redraw()))
    End Sub
End Class
