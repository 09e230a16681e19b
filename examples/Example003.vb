''' <summary>
''' 003 TelreNiaSelteRen: Examples.exe 003 CURVES.txt X,Y,Z. Each line of CURVES.txt is one
''' polyline, its points written x,y,z and separated by spaces. The curves are added to a
''' stand-in Rhino document and each one's length, centroid and inertia are printed
''' (CurveMassProperties); then SelteRen_BorderDetection.DetectWalls looks for the walls around
''' the point X,Y,Z and the border found is printed with its trust level, length and area.
''' </summary>
Module Example003
    Function Run(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: Examples.exe 003 CURVES.txt X,Y,Z")
            Return 2
        End If
        Dim inv = Globalization.CultureInfo.InvariantCulture
        Dim ToPoint = Function(text As String)
                          Dim c = text.Split(","c).Select(Function(v) Double.Parse(v, inv)).ToArray()
                          Return New Rhino.Geometry.Point3d(c(0), c(1), c(2))
                      End Function
        Dim doc = Rhino.RhinoDoc.Create(Nothing)
        Dim n As Integer = 0
        For Each line In IO.File.ReadAllLines(args(0)).Where(Function(l) l.Trim() <> "")
            Dim points = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(ToPoint)
            Dim curve = New Rhino.Geometry.Polyline(points).ToPolylineCurve()
            doc.Objects.AddCurve(curve)
            Dim mass As New TelreNia.SelteRen.CurveMassProperties(curve)
            n += 1
            Console.WriteLine(String.Format(inv, "curve {0}: length {1:0.###}, centroid ({2:0.###}, {3:0.###}, {4:0.###}), inertia ({5:0.###}, {6:0.###}, {7:0.###})",
                              n, mass.Length, mass.Centroid.X, mass.Centroid.Y, mass.Centroid.Z, mass.Inertia.X, mass.Inertia.Y, mass.Inertia.Z))
        Next

        Dim tested = ToPoint(args(1))
        Dim result = TelreNia.SelteRen.SelteRen_BorderDetection.DetectWalls(doc, tested, 2, 1000, doc.ModelAbsoluteTolerance)
        Dim border = result.GetPolyline(doc.ModelAbsoluteTolerance)
        Console.WriteLine("walls found around ({0}): {1} curve(s), trust level {2}", args(1), result.DetectedCurveObjects_All.Count, result.DetectionTrustLevel)
        If border Is Nothing Then
            Console.WriteLine("no closed border")
            Return 1
        End If
        Dim area = Rhino.Geometry.Brep.CreatePlanarBreps(border, doc.ModelAbsoluteTolerance)(0).GetArea()
        Console.WriteLine(String.Format(inv, "border: length {0:0.###}, area {1:0.###}{2}", border.GetLength(), area,
                          If(result.ClosedPolylineArtificialSection Is Nothing, "", ", closed by an added segment")))
        Return 0
    End Function
End Module
