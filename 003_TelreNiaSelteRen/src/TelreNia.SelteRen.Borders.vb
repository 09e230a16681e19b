' Finds and previews the closed boundary of the curves around the cursor while a Rhino point pick
' is running. The dynamic-draw handler stores the cursor and starts a UI timer; once the timer's
' count passes 100, DetectWalls runs on the latest point, its result goes into rslt, and the views
' are redrawn. So ray casting runs at most once per timer cycle, not on every mouse move.
' DetectWalls fans rays over the XY plane and keeps each ray's nearest curve hit. It then traces
' one mirrored bounce from that hit and stores it in a TestLine. GetPolyline joins the hit curves,
' grades trust, and PreviewResult draws the outcome.
Imports System.Drawing
Imports Rhino.Input.Custom
Imports GalleVo.SelteRen

Public Class SelteRen_BorderDetection
	''' <summary>
	''' Ray length and half side of the search square. DetectWalls takes it as an Integer through
	''' CInt, so a fractional range is rounded.
	''' </summary>
	Public Property DetectionRange As Double = 1000
	''' <summary>
	''' Latest detection result, read by every draw callback. It is only replaced when DetectWalls
	''' succeeds, so after an exception the previous result stays on screen.
	''' </summary>
	Public Property rslt As WallDetectionResult
	''' <summary>
	''' When True, the preview draws the boundary built by GetPolyline; when False, it draws every
	''' detected curve object as it is.
	''' </summary>
	Public Property MustTryCreateClosedPolycurve As Boolean = True
	Public Property DisplayAreaEnabled As Boolean = True
	Public Property doc As Rhino.RhinoDoc

	''' <summary>
	''' Model absolute tolerance of the bound document, or 0 while no document is bound.
	''' </summary>
	Public ReadOnly Property Tolerance As Double
		Get
			If doc IsNot Nothing Then
				Return doc.ModelAbsoluteTolerance
			End If
			Return 0
		End Get
	End Property


	Private CurrentPoint As Rhino.Geometry.Point3d
	''' <summary>
	''' Starts as Unset, so the first dynamic draw always differs from it and starts a detection.
	''' </summary>
	Private LastPoint As Rhino.Geometry.Point3d = Rhino.Geometry.Point3d.Unset
	Private DelayTimer As System.Windows.Forms.Timer
	''' <summary>
	''' Grows by 10 on each tick. It is reset only after a detection has run or after it passes
	''' 5000, so restarting the timer while it is already running does not restart the count.
	''' </summary>
	Private DelayTimerCount As Integer = 0
	''' <summary>
	''' Set around the synchronous DetectWalls call; while it is True, dynamic draw does not restart
	''' the timer.
	''' </summary>
	Private IsWallDetectionOnGoing As Boolean = False

	''' <summary>
	''' Unlike the property initializer, displayAreaEnabled defaults to False here; the
	''' parameterless constructor keeps it True.
	''' </summary>
	Public Sub New(Optional detectionRange As Double = 1000, Optional mustTryCreateClosedPolycurve As Boolean = True, Optional displayAreaEnabled As Boolean = False)
		Me.New()
		Me.DetectionRange = detectionRange
		Me.MustTryCreateClosedPolycurve = mustTryCreateClosedPolycurve
		Me.DisplayAreaEnabled = displayAreaEnabled
	End Sub

	''' <summary>
	''' Binds the active document and starts the timer at once, so a first detection can run before
	''' any cursor move if a document exists.
	''' </summary>
	Public Sub New()
		doc = Rhino.RhinoDoc.ActiveDoc
		DelayTimer = New System.Windows.Forms.Timer
		DelayTimer.Interval = 10
		DelayTimerCount = 0
		AddHandler DelayTimer.Tick, AddressOf DelayTimerTick
		DelayTimer.Start()
	End Sub

	''' <summary>
	''' Tick comes from a System.Windows.Forms.Timer, so this runs on the UI thread while it pumps
	''' messages, between the draw callbacks that read rslt.
	''' </summary>
	Public Sub DelayTimerTick(sender As Object, e As EventArgs)
		DelayTimerCount += 10

		' With a 10 ms interval, detection runs on the 11th tick after the count was last reset.
		' Without a document the count keeps growing until the reset below.
		If DelayTimerCount > 100 AndAlso doc IsNot Nothing Then
			DelayTimer.Stop()
			DelayTimerCount = 0
			IsWallDetectionOnGoing = True ' ***************** RHINO CRASH with History ON ?

			Try
				' Angular precision is fixed at 2 degrees here, which gives 181 rays.
				rslt = DetectWalls(doc, CurrentPoint, 2, CInt(DetectionRange), Tolerance)
			Catch ex As Exception
				Rhino.RhinoApp.Write("!!! Error with SelteRen_BorderDetection.DetectWalls(): ")
				Rhino.RhinoApp.WriteLine(ex.Message)
			End Try

			' Cleared before Redraw so the draw callbacks triggered by it may restart the timer.
			IsWallDetectionOnGoing = False
			doc.Views.Redraw()
		End If

		'Clear
		If DelayTimerCount > 5000 Then
			DelayTimerCount = 0
		End If
	End Sub

	''' <summary>
	''' The Tolerance argument hides the class property of the same name; callers pass the document
	''' tolerance.
	''' </summary>
	Public Sub PreviewResult(ByRef sender As Object, ByRef e As Rhino.Input.Custom.GetPointDrawEventArgs, Tolerance As Double)
		If rslt IsNot Nothing Then
			If MustTryCreateClosedPolycurve Then
				' GetPolyline recomputes the trust level and the artificial section on every call,
				' so both are read only after it.
				Dim curve As Rhino.Geometry.Curve = rslt.GetPolyline(Tolerance)
				If curve IsNot Nothing Then
					Dim drawcolor As System.Drawing.Color

					' Low and Unset match no case and leave drawcolor at its default value.
					Select Case rslt.DetectionTrustLevel
						Case WallDetectionResult.TrustLevel.Perfect
							drawcolor = Drawing.Color.FromArgb(200, Drawing.Color.DarkSeaGreen)
						Case WallDetectionResult.TrustLevel.High
							drawcolor = Drawing.Color.FromArgb(200, Drawing.Color.DarkBlue)
						Case WallDetectionResult.TrustLevel.Medium
							drawcolor = Drawing.Color.FromArgb(200, Drawing.Color.Orange)
					End Select

					' Wide light stroke first, then the narrower colored stroke over it, giving a
					' halo.
					e.Display.DrawCurve(curve, Drawing.Color.WhiteSmoke, 4)
					e.Display.DrawCurve(curve, drawcolor, 2)
					If rslt.ClosedPolylineArtificialSection IsNot Nothing Then
						e.Display.DrawCurve(rslt.ClosedPolylineArtificialSection, Drawing.Color.MediumVioletRed, 3)
					End If

					If DisplayAreaEnabled Then
						' Takes the first planar brep built from the boundary with a tolerance of
						' 1. The area label is placed 10 pixels above the cursor, since client Y
						' grows downward.
						Dim analyticsBrep As Rhino.Geometry.Brep = Rhino.Geometry.Brep.CreatePlanarBreps(curve, 1)(0)

						Dim pt As Rhino.Geometry.Point2d = e.Viewport.WorldToClient(e.CurrentPoint)
						pt.Y = pt.Y - 10

						If analyticsBrep IsNot Nothing Then
							' Area rounded to three decimals, followed by the abbreviated model
							' unit name and a squared sign.
							e.Display.DrawDot(CSng(pt.X), CSng(pt.Y), Math.Round(analyticsBrep.GetArea, 3) & e.RhinoDoc.GetUnitSystemName(True, False, False, True) & "²", drawcolor, drawcolor.GetContrastColor)
						Else
							e.Display.DrawDot(CSng(pt.X), CSng(pt.Y), "!", drawcolor, drawcolor.GetContrastColor)
						End If
					End If

				End If
			Else
				'@# OLD
				For Each crvObj As Rhino.DocObjects.CurveObject In rslt.DetectedCurveObjects_All
					' Each curve object found by first hits or reflections, once each, in the
					' selection color.
					e.Display.DrawCurve(crvObj.CurveGeometry, Rhino.ApplicationSettings.AppearanceSettings.SelectedObjectColor, 3)
				Next
			End If
		End If
	End Sub

	''' <summary>
	''' DynamicDraw handler for a GetPoint. It runs on every redraw during the pick and rebinds doc
	''' to the document being drawn.
	''' </summary>
	Public Sub GetPointBorderDetectionDynamicDraw(sender As Object, e As Rhino.Input.Custom.GetPointDrawEventArgs)
		doc = e.RhinoDoc

		CurrentPoint = e.CurrentPoint

		' Point3d.CompareTo returns 0 only for identical coordinates, so any cursor movement
		' restarts the timer unless a detection is in progress.
		If Not IsWallDetectionOnGoing AndAlso LastPoint.CompareTo(e.CurrentPoint) <> 0 Then
			LastPoint = e.CurrentPoint
			DelayTimer.Start()
		End If

		' The circle radius equals the ray length, which is also the half side of the square searched
		' for curves.
		e.Display.DrawCircle(New Rhino.Geometry.Circle(e.CurrentPoint, DetectionRange), Drawing.Color.WhiteSmoke, 1)

		Try
			PreviewResult(sender, e, Tolerance)
		Catch ex As Exception
			Rhino.RhinoApp.Write("!!! Error with PreviewResult(sender, e, Tolerance): ")
			Rhino.RhinoApp.WriteLine(ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Shared, so it can run without an instance. It only searches curves that cross the square
	''' zone in the active viewport, and only visible ones are tested.
	''' </summary>
	Public Shared Function DetectWalls(doc As Rhino.RhinoDoc, TestedPoint As Rhino.Geometry.Point3d, Optional AngularPrecision As Integer = 3, Optional DetectionRange As Integer = 1000, Optional tolerance As Double = 0.001) As WallDetectionResult
		Dim Result As New WallDetectionResult(DetectionRange, TestedPoint)

		'*** Create DetectionZone
		Dim DetectionZone As New Rhino.Geometry.Rectangle3d(New Rhino.Geometry.Plane(Rhino.Geometry.Plane.WorldXY) With {.Origin = TestedPoint}, New Rhino.Geometry.Interval(-DetectionRange, DetectionRange), New Rhino.Geometry.Interval(-DetectionRange, DetectionRange))
		Dim DetectionZone_Pl As Rhino.Geometry.Polyline = DetectionZone.ToPolyline

		'Find intersections for reflexions
		Dim TempRhinoObjList As New List(Of Rhino.DocObjects.RhinoObject)(doc.Objects.FindByCrossingWindowRegion(doc.Views.ActiveView.ActiveViewport, DetectionZone_Pl, True, Rhino.DocObjects.ObjectType.Curve).ToArray)

		'Creation of all TestLine
		Dim NumberofAngularTestLine As Integer = CInt(360 / AngularPrecision)
		' The loop is inclusive, so with precision 2 it makes 181 lines, and angles 0 and 360 give
		' the same ray.
		For t As Integer = 0 To NumberofAngularTestLine
			Dim CurrentAngle As Integer = t * AngularPrecision
			Dim TempCrv As New Rhino.Geometry.LineCurve(TestedPoint, New Rhino.Geometry.Point3d(TestedPoint.X + DetectionRange, TestedPoint.Y, TestedPoint.Z))
			' Each ray starts along +X with length DetectionRange and is rotated about the world Z
			' axis through the tested point.
			TempCrv.Transform(Rhino.Geometry.Transform.Rotation(Rhino.RhinoMath.ToRadians(CurrentAngle), TestedPoint))
			Result.TestLines.Add(New TestLine(TempCrv))
		Next

		'Intersections with first Angular Line && Reflected line refinement
		For Each TestLine_TMP As TestLine In Result.TestLines
			Dim FirstAngularIntersection_TMP As Rhino.DocObjects.CurveObject = Nothing
			Dim FirstAngularIntersection_Pt_TMP As Rhino.Geometry.Point3d = Rhino.Geometry.Point3d.Unset
			'@@@ BAD => We might have to find the intersection for all objects in the vicinity and take the closest one
			For Each ItemRHObj As Rhino.DocObjects.RhinoObject In TempRhinoObjList
				If ItemRHObj.Visible Then
					Dim ItemCurveObj As Rhino.DocObjects.CurveObject = DirectCast(ItemRHObj, Rhino.DocObjects.CurveObject)

					Dim Intersections_TMP As Rhino.Geometry.Intersect.CurveIntersections = Rhino.Geometry.Intersect.Intersection.CurveCurve(TestLine_TMP.FirstAngularTestLine, ItemCurveObj.CurveGeometry, tolerance, tolerance)
					For j As Integer = 0 To Intersections_TMP.Count - 1
						If Intersections_TMP.Count > 0 Then

							' First Iteration
							If FirstAngularIntersection_TMP Is Nothing Then
								FirstAngularIntersection_TMP = ItemCurveObj
								FirstAngularIntersection_Pt_TMP = Intersections_TMP(j).PointA
							Else
								If TestedPoint.DistanceTo(Intersections_TMP(j).PointA) < TestedPoint.DistanceTo(FirstAngularIntersection_Pt_TMP) Then
									FirstAngularIntersection_TMP = ItemCurveObj
									FirstAngularIntersection_Pt_TMP = Intersections_TMP(j).PointA
								End If
							End If
						End If
					Next
				End If
			Next

			' Rays that hit nothing keep Unset and Nothing in their TestLine and get no reflected
			' line.
			If FirstAngularIntersection_TMP IsNot Nothing AndAlso FirstAngularIntersection_Pt_TMP <> Rhino.Geometry.Point3d.Unset Then
				TestLine_TMP.FirstAngularTestLine_Intersection = FirstAngularIntersection_Pt_TMP
				TestLine_TMP.FirstAngularTestLine_Splitted = New Rhino.Geometry.LineCurve(TestedPoint, FirstAngularIntersection_Pt_TMP)
				TestLine_TMP.FirstAngularTestLine_IntersectingObject = FirstAngularIntersection_TMP
				'*** Reflected Line

				Dim ParamAtIntersetionpointOnCurve As Double = 0
				FirstAngularIntersection_TMP.CurveGeometry.ClosestPoint(FirstAngularIntersection_Pt_TMP, ParamAtIntersetionpointOnCurve)
				Dim TangentAtIntersectionPoint As Rhino.Geometry.Vector3d = FirstAngularIntersection_TMP.CurveGeometry.TangentAt(ParamAtIntersetionpointOnCurve)
				' Reflection of the incoming direction. Mirroring across the plane whose normal is
				' the tangent flips the tangent component, and subtracting the mirrored vector
				' flips the normal component instead. Example: range 10, ray direction (0.6,0.8)
				' hits the line y=4 at (3,4) after 5 units; v=(3,4) is mirrored to (-3,4), and the
				' reflected line runs from (3,4) to (6,0).
				Dim CreationVector As New Rhino.Geometry.Vector3d(TestLine_TMP.FirstAngularTestLine_Intersection - TestedPoint) ' WARNING : peut etre pas exact
				CreationVector.Unitize()
				' Scaled to the unused ray length, so the first segment and the bounce together
				' total DetectionRange.
				CreationVector = CreationVector * (DetectionRange - TestLine_TMP.FirstAngularTestLine_Splitted.GetLength)
				CreationVector.Transform(Rhino.Geometry.Transform.Mirror(FirstAngularIntersection_Pt_TMP, TangentAtIntersectionPoint))
				TestLine_TMP.ReflectedLine = New Rhino.Geometry.LineCurve(TestLine_TMP.FirstAngularTestLine_Intersection, TestLine_TMP.FirstAngularTestLine_Intersection - CreationVector)

			End If
		Next

		' When the first hits found just one closed curve around the point, the reflected rays are not
		' traced.
		If Result.DetectedCurveObjects_All.Count = 1 AndAlso Result.DetectedCurveObjects_All(0).CurveGeometry.IsClosed AndAlso Result.DetectedCurveObjects_All(0).CurveGeometry.Contains(TestedPoint, Rhino.Geometry.Plane.WorldXY, tolerance) = Rhino.Geometry.PointContainment.Inside Then
			Return Result 'Quick return
		End If

		'Find intersections for reflexions
		For Each TestLine_TMP As TestLine In Result.TestLines
			If TestLine_TMP.ReflectedLine IsNot Nothing Then

				Dim ReflectedIntersection_TMP As Rhino.DocObjects.CurveObject = Nothing
				Dim ReflectedIntersection_Pt_TMP As Rhino.Geometry.Point3d = Rhino.Geometry.Point3d.Unset

				For Each RhObj As Rhino.DocObjects.RhinoObject In TempRhinoObjList
					If RhObj.Visible Then
						Dim CrvObj As Rhino.DocObjects.CurveObject = TryCast(RhObj, Rhino.DocObjects.CurveObject)
						Dim Intersections_TMP As Rhino.Geometry.Intersect.CurveIntersections = Rhino.Geometry.Intersect.Intersection.CurveCurve(TestLine_TMP.ReflectedLine, CrvObj.CurveGeometry, tolerance, tolerance)
						For j As Integer = 0 To Intersections_TMP.Count - 1
							' Intersections exactly at the first hit point are skipped, so the
							' bounce does not find the wall it left. Among the others, the one
							' nearest that hit wins.
							If Intersections_TMP.Count > 0 AndAlso Not Intersections_TMP(j).PointA = TestLine_TMP.FirstAngularTestLine_Intersection Then

								' First Iteration
								If ReflectedIntersection_TMP Is Nothing Then
									ReflectedIntersection_TMP = CrvObj
									ReflectedIntersection_Pt_TMP = Intersections_TMP(j).PointA
								Else
									If TestLine_TMP.FirstAngularTestLine_Intersection.DistanceTo(Intersections_TMP(j).PointA) < TestLine_TMP.FirstAngularTestLine_Intersection.DistanceTo(ReflectedIntersection_Pt_TMP) Then
										ReflectedIntersection_TMP = CrvObj
										ReflectedIntersection_Pt_TMP = Intersections_TMP(j).PointA
									End If
								End If
							End If
						Next
					End If
				Next

				' Only bounces that hit something get a split segment, a hit point and a secondary
				' object.
				If ReflectedIntersection_TMP IsNot Nothing AndAlso ReflectedIntersection_Pt_TMP <> Rhino.Geometry.Point3d.Unset Then
					TestLine_TMP.ReflectedLine_Splitted = New Rhino.Geometry.LineCurve(TestLine_TMP.FirstAngularTestLine_Intersection, ReflectedIntersection_Pt_TMP)
					TestLine_TMP.ReflectedLine_Insersection = ReflectedIntersection_Pt_TMP
					TestLine_TMP.ReflectedLine_SecondaryObject = ReflectedIntersection_TMP
				End If

			End If
		Next

		Return Result
	End Function

	''' <summary>
	''' Holds the rays of one detection and derives curves, points and a boundary from them on
	''' demand. Every property getter walks TestLines again on each access.
	''' </summary>
	Public Class WallDetectionResult
		Enum TrustLevel
			''' <summary>
			''' Unset until GetPolyline has run.
			''' </summary>
			Unset = -1
			Low = 0
			Medium = 1
			High = 2
			Perfect = 3
		End Enum

		Public Sub New(DetectionRange As Integer, TestedPoint As Rhino.Geometry.Point3d)
			Me.DetectionRange = DetectionRange
			Me.TestedPoint = TestedPoint
		End Sub

		Public Property TestedPoint As Rhino.Geometry.Point3d
		Public Property DetectionRange As Double
		Public Property TestLines As New List(Of TestLine)

		''' <summary>
		''' Split ray segments for display, one per distinct curve object. Objects hit only by a
		''' bounce add both the bounce segment and its first segment.
		''' </summary>
		Public ReadOnly Property DetectedTestLines_Unique As List(Of Rhino.Geometry.Curve)
			Get
				'Preview intersections

				Dim Result As New List(Of Rhino.Geometry.Curve)

				'*** Unique
				Dim DetectedCurves_ID As New List(Of Guid)
				For Each TestLine_TMP As TestLine In TestLines
					If TestLine_TMP.FirstAngularTestLine_IntersectingObject IsNot Nothing AndAlso Not DetectedCurves_ID.Exists(Function(ID) ID = TestLine_TMP.FirstAngularTestLine_IntersectingObject.Id) Then
						Result.Add(TestLine_TMP.FirstAngularTestLine_Splitted)
						DetectedCurves_ID.Add(TestLine_TMP.FirstAngularTestLine_IntersectingObject.Id)
					End If
				Next

				For Each TestLine_TMP As TestLine In TestLines
					If TestLine_TMP.ReflectedLine_SecondaryObject IsNot Nothing AndAlso Not DetectedCurves_ID.Exists(Function(ID) ID = TestLine_TMP.ReflectedLine_SecondaryObject.Id) AndAlso Not DetectedCurves_ID.Exists(Function(ID) ID = TestLine_TMP.ReflectedLine_SecondaryObject.Id) Then
						Result.Add(TestLine_TMP.ReflectedLine_Splitted) ' This one is only present for debugging purposes. It is not really useful for end user. Should not be displayed.
						Result.Add(TestLine_TMP.FirstAngularTestLine_Splitted)
						DetectedCurves_ID.Add(TestLine_TMP.ReflectedLine_SecondaryObject.Id)
					End If
				Next

				Return Result
			End Get
		End Property

		''' <summary>
		''' Distinct curve objects by Id, in ray order, taking first hits and bounce hits together.
		''' DetectWalls uses its count for the quick return.
		''' </summary>
		Public ReadOnly Property DetectedCurveObjects_All As List(Of Rhino.DocObjects.CurveObject)
			Get
				Dim Result As New List(Of Rhino.DocObjects.CurveObject)

				For Each TestLine_TMP As TestLine In TestLines
					If TestLine_TMP.FirstAngularTestLine_IntersectingObject IsNot Nothing AndAlso Not Result.Exists(Function(x) x.Id = TestLine_TMP.FirstAngularTestLine_IntersectingObject.Id) Then
						Result.Add(TestLine_TMP.FirstAngularTestLine_IntersectingObject)
					End If
					If TestLine_TMP.ReflectedLine_SecondaryObject IsNot Nothing AndAlso Not Result.Exists(Function(x) x.Id = TestLine_TMP.ReflectedLine_SecondaryObject.Id) Then
						Result.Add(TestLine_TMP.ReflectedLine_SecondaryObject)
					End If
				Next
				Return Result
			End Get
		End Property

		''' <summary>
		''' Every set hit point, first and bounce, with no deduplication; these are the points where
		''' the curves are split before joining.
		''' </summary>
		Public ReadOnly Property DetectedIntersectionPoints As List(Of Rhino.Geometry.Point3d)
			Get
				Dim Result As New List(Of Rhino.Geometry.Point3d)

				For Each TestLine_TMP As TestLine In TestLines

					If TestLine_TMP.FirstAngularTestLine_Intersection <> Rhino.Geometry.Point3d.Unset Then
						Result.Add(TestLine_TMP.FirstAngularTestLine_Intersection)
					End If

					If TestLine_TMP.ReflectedLine_Insersection <> Rhino.Geometry.Point3d.Unset Then
						Result.Add(TestLine_TMP.ReflectedLine_Insersection)
					End If
				Next
				Return Result
			End Get
		End Property

		''' <summary>
		''' Geometry of each distinct hit object. All first-hit objects come before any object found
		''' only through a bounce.
		''' </summary>
		Public ReadOnly Property DetectedCurves_Unique As List(Of Rhino.Geometry.Curve)
			Get
				'Preview intersections

				Dim Result As New List(Of Rhino.Geometry.Curve)

				'*** Unique
				Dim DetectedCurves_ID As New List(Of Guid)
				For Each TestLine_TMP As TestLine In TestLines
					If TestLine_TMP.FirstAngularTestLine_IntersectingObject IsNot Nothing AndAlso Not DetectedCurves_ID.Exists(Function(ID) ID = TestLine_TMP.FirstAngularTestLine_IntersectingObject.Id) Then
						Result.Add(TestLine_TMP.FirstAngularTestLine_IntersectingObject.CurveGeometry)
						DetectedCurves_ID.Add(TestLine_TMP.FirstAngularTestLine_IntersectingObject.Id)
					End If
				Next

				For Each TestLine_TMP As TestLine In TestLines
					If TestLine_TMP.ReflectedLine_SecondaryObject IsNot Nothing AndAlso Not DetectedCurves_ID.Exists(Function(ID) ID = TestLine_TMP.ReflectedLine_SecondaryObject.Id) AndAlso Not DetectedCurves_ID.Exists(Function(ID) ID = TestLine_TMP.ReflectedLine_SecondaryObject.Id) Then
						Result.Add(TestLine_TMP.ReflectedLine_SecondaryObject.CurveGeometry)
						DetectedCurves_ID.Add(TestLine_TMP.ReflectedLine_SecondaryObject.Id)
					End If
				Next

				Return Result
			End Get
		End Property

		''' <summary>
		''' Splits the unique curves at the hit points, then joins them with a tolerance of 1. The
		''' joined list is used only if it is non-empty and has no more pieces than the input,
		''' otherwise the unjoined list is returned.
		''' </summary>
		Public ReadOnly Property DetectedCurves_Unique_Joined As List(Of Rhino.Geometry.Curve)
			Get
				Dim ResultJoined As New List(Of Rhino.Geometry.Curve)

				Dim Rslts As New List(Of Rhino.Geometry.Curve)(DetectedCurves_Unique)
				RhinoFunctions.SplitCurvesByThemselves(Rslts, DetectedIntersectionPoints, 0.1)

				ResultJoined.AddRange(Rhino.Geometry.Curve.JoinCurves(Rslts, 1, False))

				If ResultJoined.Count > 0 AndAlso ResultJoined.Count <= DetectedCurves_Unique.Count Then
					Return ResultJoined
				Else
					Return DetectedCurves_Unique
				End If


			End Get

		End Property

		''' <summary>
		''' Turns the joined curves into one boundary and sets DetectionTrustLevel: Perfect when one
		''' closed curve holds the point, Medium when a closing segment had to be added, and Low
		''' otherwise. More than one joined curve gives Low and Nothing.
		''' </summary>
		Public Function GetPolyline(Tolerance As Double) As Rhino.Geometry.Curve
			' Cleared first so a closing segment from an earlier call is not drawn with a new
			' result.
			_ClosedPolylineArtificialSection = Nothing

			If DetectedCurves_Unique_Joined Is Nothing OrElse DetectedCurves_Unique_Joined.Count = 0 Then
				_DetectionTrustLevel = TrustLevel.Low
				Return Nothing
			End If

			If DetectedCurves_Unique_Joined.Count = 1 Then
				Dim PointContainmentValue = DetectedCurves_Unique_Joined(0).Contains(TestedPoint, Rhino.Geometry.Plane.WorldXY, Tolerance)
				If PointContainmentValue = Rhino.Geometry.PointContainment.Inside OrElse PointContainmentValue = Rhino.Geometry.PointContainment.Coincident Then
					_DetectionTrustLevel = TrustLevel.Perfect
					Return DetectedCurves_Unique_Joined(0)
				ElseIf PointContainmentValue = Rhino.Geometry.PointContainment.Outside Then
					'@@@ Outside is the closed polyline has been cut in order to get a planar surface
					_DetectionTrustLevel = TrustLevel.Low
					Return DetectedCurves_Unique_Joined(0)
				ElseIf PointContainmentValue = Rhino.Geometry.PointContainment.Unset Then
					Dim SingleCurve As Rhino.Geometry.Curve = DetectedCurves_Unique_Joined(0)
					Dim TempCurve As Rhino.Geometry.Curve = New Rhino.Geometry.LineCurve(SingleCurve.PointAtEnd, SingleCurve.PointAtStart)
					Dim Rslts As Rhino.Geometry.Curve() = Rhino.Geometry.Curve.JoinCurves(New List(Of Rhino.Geometry.Curve)({SingleCurve, TempCurve}))
					If Rslts.Length > 1 Then
						' Gap did not work
						_DetectionTrustLevel = TrustLevel.Low
						Return Rslts(0) ' Supposed to add[0]
					ElseIf Rslts.Length = 1 Then
						' The closed result counts only if the tested point lies inside it or on
						' it; otherwise the closing segment is still exposed for drawing, but no
						' boundary is returned.
						Dim PointAtGapContainmentValue = Rslts(0).Contains(TestedPoint, Rhino.Geometry.Plane.WorldXY, Tolerance)
						If PointAtGapContainmentValue = Rhino.Geometry.PointContainment.Inside OrElse PointAtGapContainmentValue = Rhino.Geometry.PointContainment.Coincident Then
							_ClosedPolylineArtificialSection = TempCurve
							_DetectionTrustLevel = TrustLevel.Medium
							Return Rslts(0) ' Supposed to add[0]
						Else
							_ClosedPolylineArtificialSection = TempCurve
							_DetectionTrustLevel = TrustLevel.Low
							Return Nothing
						End If
					Else
						_DetectionTrustLevel = TrustLevel.Low
						Return Nothing
					End If
				End If
			Else
				_DetectionTrustLevel = TrustLevel.Low
				Return Nothing
			End If

			Return Nothing
		End Function

		''' <summary>
		''' Closing segment added by GetPolyline in the Unset branch, or Nothing.
		''' </summary>
		Public ReadOnly Property ClosedPolylineArtificialSection As Rhino.Geometry.Curve
			Get
				Return _ClosedPolylineArtificialSection
			End Get
		End Property
		Private _ClosedPolylineArtificialSection As Rhino.Geometry.Curve
		Public ReadOnly Property DetectionTrustLevel As TrustLevel
			Get
				Return _DetectionTrustLevel
			End Get
		End Property
		Private _DetectionTrustLevel As TrustLevel = TrustLevel.Unset
	End Class

	''' <summary>
	''' One ray of the fan, together with its first hit, the object hit, its bounce and the bounce
	''' hit. Points stay Unset and objects stay Nothing when nothing was hit.
	''' </summary>
	Public Class TestLine
#Region "Props"
		Public Property FirstAngularTestLine As Rhino.Geometry.Curve
		Public Property FirstAngularTestLine_Splitted As Rhino.Geometry.Curve
		Public Property FirstAngularTestLine_Intersection As Rhino.Geometry.Point3d = Rhino.Geometry.Point3d.Unset
		Public Property FirstAngularTestLine_IntersectingObject As Rhino.DocObjects.CurveObject = Nothing

		Public Property ReflectedLine As Rhino.Geometry.Curve = Nothing

		Public Property ReflectedLine_Splitted As Rhino.Geometry.Curve
		''' <summary>
		''' Stays Unset unless the bounce found a hit.
		''' </summary>
		Public Property ReflectedLine_Insersection As Rhino.Geometry.Point3d = Rhino.Geometry.Point3d.Unset
		Public Property ReflectedLine_SecondaryObject As Rhino.DocObjects.CurveObject = Nothing
#End Region

		Public Sub New(AngularTestLine As Rhino.Geometry.Curve)
			FirstAngularTestLine = AngularTestLine
		End Sub
	End Class
End Class
