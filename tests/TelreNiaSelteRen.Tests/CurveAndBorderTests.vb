Imports TrustLevel = TelreNia.SelteRen.SelteRen_BorderDetection.WallDetectionResult.TrustLevel

Public Class CurveAndBorderTests
    <Fact>
    Public Sub CurveMassProperties_StraightAndLShapedCurves()
        ' The line is treated with unit mass per length. About its own X axis the inertia is 0;
        ' about the perpendicular axes through the centroid it is L³/12 = 1000/12 ≈ 83.33.
        Dim straight As New CurveMassProperties(New LineCurve(Pt(0, 0), Pt(10, 0)))
        Assert.Equal(10, straight.Length, 6)
        Near(Pt(5, 0), straight.Centroid)
        Assert.Equal(0, straight.Inertia.X, 6)
        Assert.Equal(83.33, straight.Inertia.Y, 2)
        Assert.Equal(83.33, straight.Inertia.Z, 2)

        ' Legs of 10 along X then Y: centroid (7.5, 2.5), 208.33 about each axis in the plane.
        Dim l As New CurveMassProperties(New Polyline({Pt(0, 0), Pt(10, 0), Pt(10, 10)}).ToPolylineCurve())
        Assert.Equal(20, l.Length, 6)
        Near(Pt(7.5, 2.5), l.Centroid)
        Assert.Equal(208.33, l.Inertia.X, 1)
        Assert.Equal(208.33, l.Inertia.Y, 1)
        Assert.Equal(416.67, l.Inertia.Z, 1)
    End Sub

    ''' <summary>Walls of a 10 x 10 room, the top one left out when open.</summary>
    Private Shared Sub AddRoom(doc As RhinoDoc, open As Boolean)
        ' The corners run counter-clockwise, so i = 2 is the top wall from (10, 10) to (0, 10).
        Dim corners = {Pt(0, 0), Pt(10, 0), Pt(10, 10), Pt(0, 10)}
        For i = 0 To 3
            If open AndAlso i = 2 Then Continue For
            doc.Objects.AddCurve(New LineCurve(corners(i), corners((i + 1) Mod 4)))
        Next
    End Sub

    <Fact>
    Public Sub DetectWalls_ClosedRoom_GivesThePerfectBorder()
        Dim doc = NewDoc()
        AddRoom(doc, False)
        ' With a closed room around the point, all four walls are found and the trust is Perfect.
        ' The border is 40 long and encloses 100, and no artificial section is needed.
        Dim result = SelteRen_BorderDetection.DetectWalls(doc, Pt(3, 6), 2, 1000, 0.001)
        Assert.Equal(4, result.DetectedCurveObjects_All.Count)
        Dim border = result.GetPolyline(0.001)
        Assert.Equal(TrustLevel.Perfect, result.DetectionTrustLevel)
        Assert.True(border.IsClosed)
        Assert.Equal(40, border.GetLength(), 6)
        Assert.Equal(100, Brep.CreatePlanarBreps(border, 0.001)(0).GetArea(), 6)
        Assert.Null(result.ClosedPolylineArtificialSection)
    End Sub

    <Fact>
    Public Sub DetectWalls_OpenSideIsClosedArtificially_NothingInRangeIsLow()
        Dim doc = NewDoc()
        AddRoom(doc, True)
        ' With the top wall missing, three walls are found and the trust drops to Medium. The gap
        ' is closed by an artificial section from (10, 10) to (0, 10), so the border still
        ' measures 40.
        Dim result = SelteRen_BorderDetection.DetectWalls(doc, Pt(5, 5), 2, 1000, 0.001)
        Assert.Equal(3, result.DetectedCurveObjects_All.Count)
        Dim border = result.GetPolyline(0.001)
        Assert.Equal(TrustLevel.Medium, result.DetectionTrustLevel)
        Assert.True(border.IsClosed)
        Assert.Equal(40, border.GetLength(), 6)
        Near(Pt(10, 10), result.ClosedPolylineArtificialSection.PointAtStart)
        Near(Pt(0, 10), result.ClosedPolylineArtificialSection.PointAtEnd)

        ' The walls lie outside a range of 6 around (20, 5).
        Dim far = SelteRen_BorderDetection.DetectWalls(doc, Pt(20, 5), 2, 6, 0.001)
        Assert.Empty(far.DetectedCurveObjects_All)
        Assert.Null(far.GetPolyline(0.001))
        Assert.Equal(TrustLevel.Low, far.DetectionTrustLevel)
        ' With a range of 12 the right wall, 10 away, is within reach of the rays.
        Assert.NotEmpty(SelteRen_BorderDetection.DetectWalls(doc, Pt(20, 5), 2, 12, 0.001).DetectedCurveObjects_All)
    End Sub

    <Fact>
    Public Sub DetectWalls_RaysThatHitNothingAddNoPointAtTheOrigin()
        ' A room with a corner on the origin and a door gap in its right wall.
        Dim doc = NewDoc()
        AddLine(doc, 0, 0, 20, 0)
        AddLine(doc, 10, 0, 10, 10)
        AddLine(doc, 10, 10, 20, 10)
        AddLine(doc, 20, 0, 20, 4)
        AddLine(doc, 20, 6, 20, 10)
        Dim result = SelteRen_BorderDetection.DetectWalls(doc, Pt(15, 5), 2, 1000, 0.001)
        Dim border = result.GetPolyline(0.001)
        Assert.Equal(TrustLevel.Medium, result.DetectionTrustLevel)
        Assert.Equal(100, Brep.CreatePlanarBreps(border, 0.001)(0).GetArea(), 6)
    End Sub

    <Fact>
    Public Sub BorderDetection_PreviewFollowsTheGetPoint()
        Dim doc = NewDoc()
        AddRoom(doc, False)
        Dim detection As New SelteRen_BorderDetection(1000, True, True)
        Dim gp As New Rhino.Input.Custom.GetPoint()
        AddHandler gp.DynamicDraw, AddressOf detection.GetPointBorderDetectionDynamicDraw
        Dim first As Rhino.Input.GetResult
        ' Two identical points are fed in: the first answers the first Get, and the second ends
        ' the pick once detection has run. The returned text gathers the drawing calls made during
        ' the preview.
        Dim drawn = WithConsole("5,5,0" & vbLf & "5,5,0" & vbLf,
            Sub()
                first = gp.Get()
                ' The timer ticks on this thread, the UI thread: it detects nothing while no
                ' messages are pumped, then about 110 ms after the cursor stops.
                Threading.Thread.Sleep(300)
                Assert.Null(detection.rslt)
                ' DoEvents pumps messages so the timer can tick and detect at (5, 5). The 10 s
                ' limit keeps the test from hanging if it never does.
                Dim limit = DateTime.Now.AddSeconds(10)
                Do Until (detection.rslt IsNot Nothing AndAlso detection.rslt.TestedPoint = Pt(5, 5)) OrElse DateTime.Now > limit
                    System.Windows.Forms.Application.DoEvents()
                    Threading.Thread.Sleep(20)
                Loop
                gp.Get()
            End Sub)
        Assert.Equal(Rhino.Input.GetResult.Point, first)
        Assert.Equal(TrustLevel.Perfect, detection.rslt.DetectionTrustLevel)
        Assert.Contains("DrawCircle", drawn)
        Assert.Contains("DrawCurve", drawn)
        ' The dot shows the area of the 10 x 10 room, 100, labelled in mm².
        Assert.Matches("DrawDot.*100mm²", drawn)
    End Sub
End Class
