' Places one text label per curve so that it clashes neither with the given curves nor with labels
' placed earlier. The curve-object overload chooses the label text and the longest segment. The
' geometry overload then reuses or adds a matching "RefDimStyle" dimension style and tries
' positions in a fixed order: centered on the curve, slid step by step around the middle, the same
' on the opposite side, and finally a leader with a horizontal shelf. GetTextOnCurve builds each
' along-curve candidate. TextHasIntersections tests every candidate and refreshes its bounding
' curve, and the first clear candidate is returned.
Imports Rh = Rhino
Imports Ri = Rhino.Input
Imports Rg = Rhino.Geometry
Imports System.Runtime.InteropServices

Namespace DrawUserTexts
Public Module UserTextGeneration
    ''' <summary>
    ''' Picks the label text. "#ObjectName" gives the object's name, "#ObjectLayerName" the name of
    ''' its layer, and any other non-empty key the user string stored under that key. An empty key,
    ''' or a missing or unnamed layer, returns Nothing. An empty text still continues, because the
    ''' other overload may substitute the fallback value.
    ''' </summary>
    Public Function CreateAnnotationInfo(ByVal CrvObj As Rh.DocObjects.CurveObject, _
                                         ByVal TextHeight As Double, _
                                         ByVal FontName As String, _
                                         Optional ByVal CurvesToIntersect As List(Of Rg.Curve) = Nothing, _
                                         Optional ByVal CurvesToIgnore As List(Of Rg.Curve) = Nothing, _
                                         Optional ByRef ExistingAnnotations As List(Of AnnotationInfo) = Nothing, _
                                         Optional ByVal AttributeKey As String = Nothing, _
                                         Optional ByVal MissingTextFallbackValue As String = "") As AnnotationInfo
        Dim doc = CrvObj.Document
        Dim Text As String = ""
        If AttributeKey = "#ObjectName" Then
            Text = CrvObj.Name
        ElseIf AttributeKey = "#ObjectLayerName" Then
            Dim layer = doc.Layers.FindIndex(CrvObj.Attributes.LayerIndex)
            If layer IsNot Nothing AndAlso layer.HasName Then
                Text = layer.Name
            Else
                Return Nothing
            End If
        Else
            If String.IsNullOrEmpty(AttributeKey) Then
                Return Nothing
            Else
                Text = RhinoFunctions.GetUserString(CrvObj, AttributeKey, Nothing)
            End If
        End If

        ' The label follows the longest segment, and ties keep the first one found because only a
        ' strictly longer segment replaces it. Example: segments of length 3, 5 and 5 give the
        ' first 5. If no segments come back, the whole curve is used.
        Dim curves = CrvObj.CurveGeometry.DuplicateSegments
        Dim longestLength = 0.0R
        Dim longestCurve As Rg.Curve = Nothing
        For Each curve In curves
            If curve.GetLength > longestLength Then
                longestCurve = curve
                longestLength = curve.GetLength
            End If
        Next
        If longestCurve Is Nothing Then
            longestCurve = CrvObj.CurveGeometry
        End If
        ' The attributes are duplicated, so the later changes to groups, color source and layer
        ' apply only to the label.
        Return CreateAnnotationInfo(doc, longestCurve, CrvObj.Attributes.Duplicate, Text, TextHeight, FontName, CurvesToIntersect, CurvesToIgnore, ExistingAnnotations, MissingTextFallbackValue)
    End Function

    ''' <summary>
    ''' Returns Nothing when no curve is given, or when the text is empty and no fallback is set.
    ''' Otherwise it returns a label placed along the curve if the text fits and a clear spot
    ''' exists, or else a leader. If no leader position is clear either, UnsolvedIntersection is
    ''' set. ExistingAnnotations is only read here; the caller adds the result.
    ''' </summary>
    Public Function CreateAnnotationInfo(ByVal doc As Rh.RhinoDoc, _
                                         ByVal crv As Rg.Curve, _
                                         ByVal attr As Rh.DocObjects.ObjectAttributes, _
                                         ByVal Text As String, _
                                         ByVal TextHeight As Double, _
                                         ByVal FontName As String, _
                                         Optional ByVal CurvesToIntersect As List(Of Rg.Curve) = Nothing, _
                                         Optional ByVal CurvesToIgnore As List(Of Rg.Curve) = Nothing, _
                                         Optional ByRef ExistingAnnotations As List(Of AnnotationInfo) = Nothing, _
                                         Optional ByVal MissingTextFallbackValue As String = "") As AnnotationInfo
        Dim resultAnnotationInfo As New AnnotationInfo
        Dim TextUsed = Text
        If crv Is Nothing Then Return Nothing
        If String.IsNullOrEmpty(Text) Then
            If String.IsNullOrEmpty(MissingTextFallbackValue) Then
                Return Nothing
            Else
                TextUsed = MissingTextFallbackValue
            End If
        End If

        Dim TextHasAnyIntersections As Boolean = False

        ' Changes the attributes object passed in. Groups are removed and the color follows the
        ' layer, so the label shows in its layer color.
        attr.RemoveFromAllGroups()

        attr.ColorSource = Rh.DocObjects.ObjectColorSource.ColorFromLayer

        ' Template style: text centered horizontally and sitting on the bottom of its box, with
        ' the arrow length equal to the text height.
        Dim StandardRefDimStyle As New Rh.DocObjects.DimensionStyle
        StandardRefDimStyle.TextHeight = TextHeight
        StandardRefDimStyle.TextHorizontalAlignment = Rh.DocObjects.TextHorizontalAlignment.Center
        StandardRefDimStyle.TextVerticalAlignment = Rh.DocObjects.TextVerticalAlignment.BottomOfBoundingBox
        StandardRefDimStyle.DimensionScale = 1
        StandardRefDimStyle.LeaderArrowType = Rh.DocObjects.DimensionStyle.ArrowType.SolidTriangle
        StandardRefDimStyle.LeaderArrowLength = TextHeight

        StandardRefDimStyle.Font = New Rh.DocObjects.Font(FontName)

        Dim ReferenceAnnotationDimStyle As Rhino.DocObjects.DimensionStyle = Nothing
        ' Reuses a document style whose name starts with "RefDimStyle" and whose height,
        ' alignments, scale, arrow type, arrow length and font face all match. When several match,
        ' the last one in the table wins because the loop does not stop at a match.
        For Each dimstyle As Rh.DocObjects.DimensionStyle In doc.DimStyles
            If dimstyle.Name Is Nothing Then Continue For
            If Not dimstyle.Name.StartsWith("RefDimStyle") Then Continue For
            If Not dimstyle.TextHeight = StandardRefDimStyle.TextHeight Then Continue For
            If Not dimstyle.TextHorizontalAlignment = StandardRefDimStyle.TextHorizontalAlignment Then Continue For
            If Not dimstyle.TextVerticalAlignment = StandardRefDimStyle.TextVerticalAlignment Then Continue For
            If Not dimstyle.DimensionScale = StandardRefDimStyle.DimensionScale Then Continue For
            If Not dimstyle.LeaderArrowType = StandardRefDimStyle.LeaderArrowType Then Continue For
            If Not dimstyle.LeaderArrowLength = StandardRefDimStyle.LeaderArrowLength Then Continue For
            If Not dimstyle.Font.FaceName = StandardRefDimStyle.Font.FaceName Then Continue For
            ReferenceAnnotationDimStyle = dimstyle

        Next
        ' Otherwise the first unused suffix is taken: with RefDimStyle_0 and RefDimStyle_1
        ' present, the new style is RefDimStyle_2. Add returns an index, which FindIndex turns
        ' back into the stored style.
        If ReferenceAnnotationDimStyle Is Nothing Then
            Dim i As Integer = 0
            Do Until doc.DimStyles.FindName("RefDimStyle_" & i) Is Nothing
                i += 1
            Loop
            StandardRefDimStyle.Name = "RefDimStyle_" & i
            ReferenceAnnotationDimStyle = doc.DimStyles.FindIndex(doc.DimStyles.Add(StandardRefDimStyle, False))
        End If

        ' The first pass gets no real height, so the style's text height is used only to measure
        ' the rendered box height. The second pass feeds that measured height back, so the
        ' sideways offset from the curve reflects the real glyph box.
        Dim TextBoxHeight = GetTextOnCurve(crv.Domain.Mid, doc, crv, TextUsed, ReferenceAnnotationDimStyle.Id, attr, False).TextBoxHeight

        resultAnnotationInfo = GetTextOnCurve(crv.Domain.Mid, doc, crv, TextUsed, ReferenceAnnotationDimStyle.Id, attr, False, TextBoxHeight)

        ' Text longer than the curve skips both sliding attempts and goes straight to a leader.
        If resultAnnotationInfo.IsLongerThanCurve = False Then
            ' --- -- Attempt 1: Move text --- -- '
            TextHasAnyIntersections = TextHasIntersections(doc, resultAnnotationInfo, CurvesToIntersect, CurvesToIgnore, ExistingAnnotations)
            Dim diff As Double = 0

            ' Tries Mid + diff, then Mid - diff, and stops before either position falls outside the
            ' domain.
            Do While TextHasAnyIntersections = True
                ' The step is a quarter of the text width, converted to parameter units by the
                ' ratio of domain length to curve length. Example: width 2, length 10 and domain 0
                ' to 1 give steps of 0.05, so the tries go 0.55, 0.45, 0.6, 0.4 and so on up to
                ' 1.0 and 0.0. The next step leaves the domain.
                diff += resultAnnotationInfo.TextBoxWidth / 4 / crv.GetLength * crv.Domain.Length
                If crv.Domain.Mid + diff > crv.Domain.Max Then Exit Do
                If crv.Domain.Mid - diff < crv.Domain.Min Then Exit Do
                resultAnnotationInfo = GetTextOnCurve(crv.Domain.Mid + diff, doc, crv, TextUsed, ReferenceAnnotationDimStyle.Id, attr, False, TextBoxHeight)
                TextHasAnyIntersections = TextHasIntersections(doc, resultAnnotationInfo, CurvesToIntersect, CurvesToIgnore, ExistingAnnotations)
                If TextHasAnyIntersections = True Then
                    resultAnnotationInfo = GetTextOnCurve(crv.Domain.Mid - diff, doc, crv, TextUsed, ReferenceAnnotationDimStyle.Id, attr, False, TextBoxHeight)
                    TextHasAnyIntersections = TextHasIntersections(doc, resultAnnotationInfo, CurvesToIntersect, CurvesToIgnore, ExistingAnnotations)
                End If
            Loop

            ' -- - Attempt 2: Text on other side of curve -- - '
            If TextHasAnyIntersections = True Then
                ' Opposite side at the middle. If this also collides, the loop below slides it in
                ' the same way.
                resultAnnotationInfo = GetTextOnCurve(crv.Domain.Mid, doc, crv, TextUsed, ReferenceAnnotationDimStyle.Id, attr, True, TextBoxHeight)
                TextHasAnyIntersections = TextHasIntersections(doc, resultAnnotationInfo, CurvesToIntersect, CurvesToIgnore, ExistingAnnotations)
            End If

            ' diff starts at minus one step, so the first pass tests the middle. The step is the same
            ' parameter step as in attempt 1.
            diff = -resultAnnotationInfo.TextBoxWidth / 4 / crv.GetLength * crv.Domain.Length
            Do While TextHasAnyIntersections = True
                diff += resultAnnotationInfo.TextBoxWidth / 4 / crv.GetLength * crv.Domain.Length
                If crv.Domain.Mid + diff > crv.Domain.Max Then Exit Do
                If crv.Domain.Mid - diff < crv.Domain.Min Then Exit Do
                resultAnnotationInfo = GetTextOnCurve(crv.Domain.Mid + diff, doc, crv, TextUsed, ReferenceAnnotationDimStyle.Id, attr, True, TextBoxHeight)
                TextHasAnyIntersections = TextHasIntersections(doc, resultAnnotationInfo, CurvesToIntersect, CurvesToIgnore, ExistingAnnotations)
                If TextHasAnyIntersections = True Then
                    resultAnnotationInfo = GetTextOnCurve(crv.Domain.Mid - diff, doc, crv, TextUsed, ReferenceAnnotationDimStyle.Id, attr, True, TextBoxHeight)
                    TextHasAnyIntersections = TextHasIntersections(doc, resultAnnotationInfo, CurvesToIntersect, CurvesToIgnore, ExistingAnnotations)
                End If
            Loop

        End If

        ' -- - Attempt 3: Creating a leader -- - '
        If TextHasAnyIntersections = False AndAlso resultAnnotationInfo.IsLongerThanCurve = False Then
            If TextUsed = MissingTextFallbackValue Then resultAnnotationInfo.IsTextUsingFallBackValue = True
            Return resultAnnotationInfo
        End If
        resultAnnotationInfo.IsLeader = True
        resultAnnotationInfo.Attributes = attr


        ' offset1 is the smallest elbow distance along each axis and offset2 the length of the
        ' horizontal shelf. Both scale with the text height.
        Dim offset1 = 4 * TextHeight
        Dim offset2 = 2.5 * TextHeight

        ' 35 elbow offsets, tried in order. With height 1 they are: diagonal (4,4) to (14,14),
        ' then steeper (2,4) to (7,14), then flatter (4,2) to (14,7), then (14,3.5) and (3.5,14).
        Dim TextDisplacementOptions As New List(Of Rg.Vector2d)
        For i As Integer = 0 To 10
            TextDisplacementOptions.Add(New Rg.Vector2d(offset1 + i * TextHeight, offset1 + i * TextHeight))
        Next
        For i As Integer = 0 To 10
            TextDisplacementOptions.Add(New Rg.Vector2d((offset1 + i * TextHeight) / 2, offset1 + i * TextHeight))
        Next
        For i As Integer = 0 To 10
            TextDisplacementOptions.Add(New Rg.Vector2d(offset1 + i * TextHeight, (offset1 + i * TextHeight) / 2))
        Next
        TextDisplacementOptions.Add(New Rg.Vector2d(offset1 + 10 * TextHeight, (offset1 + 10 * TextHeight) / 4))
        TextDisplacementOptions.Add(New Rg.Vector2d((offset1 + 10 * TextHeight) / 4, offset1 + 10 * TextHeight))

        ' Leader start points, tried from the middle outward: the parameter midpoint, then 30%,
        ' 70%, 10% and 90% of arc length. Each start point is combined with every offset in four
        ' quadrants, so at most 35 times 5 times 4 = 700 candidates are tested.
        Dim RelativeLeaderOriginPointOptions As New List(Of Rg.Point3d) From {crv.PointAt(crv.Domain.Mid),
                                                                              crv.PointAtNormalizedLength(0.3),
                                                                              crv.PointAtNormalizedLength(0.7),
                                                                              crv.PointAtNormalizedLength(0.1),
                                                                              crv.PointAtNormalizedLength(0.9)}


        Dim AllLeaderPathPointOptions As New List(Of Rg.Point3d)

        Dim LeaderTextHasIntersections As Boolean = True

        For Each vec In TextDisplacementOptions
            For Each ptRelativeLeaderOrigin In RelativeLeaderOriginPointOptions
                Dim tempPlane As Rg.Plane = Rg.Plane.WorldXY
                AllLeaderPathPointOptions.Clear()
                ' Z is set to 0, so leaders and text lie in the world XY plane even for curves off
                ' it.
                AllLeaderPathPointOptions.Add(New Rg.Point3d(ptRelativeLeaderOrigin.X, ptRelativeLeaderOrigin.Y, 0))
                AllLeaderPathPointOptions.Add(New Rg.Point3d(ptRelativeLeaderOrigin.X + vec.X, ptRelativeLeaderOrigin.Y + vec.Y, 0))
                AllLeaderPathPointOptions.Add(New Rg.Point3d(ptRelativeLeaderOrigin.X + vec.X + offset2, ptRelativeLeaderOrigin.Y + vec.Y, 0))


                ' The same list is cleared and refilled for every candidate, so the returned
                ' label's LeaderPath3D holds the last candidate tried.
                resultAnnotationInfo.LeaderPath3D = AllLeaderPathPointOptions

                ' Up-right candidate. Because the style centers text, the origin moves half the
                ' width outward so the text starts at the shelf end, which is also
                ' TextLeftStartPlane.
                tempPlane.Origin = resultAnnotationInfo.LeaderPath3D.Item(2)
                resultAnnotationInfo.TextLeftStartPlane = tempPlane
                tempPlane.OriginX += (resultAnnotationInfo.TextBoxWidth / 2)
                resultAnnotationInfo.TextEntity = Rhino.Geometry.TextEntity.Create(TextUsed, tempPlane, ReferenceAnnotationDimStyle, False, 0, 0)

                ' TextHasIntersections rebuilds the bounding curve from the new TextEntity, so the
                ' candidate is tested at its new spot.
                LeaderTextHasIntersections = TextHasIntersections(doc, resultAnnotationInfo, CurvesToIntersect, CurvesToIgnore, ExistingAnnotations)
                If LeaderTextHasIntersections = False Then
                    If TextUsed = MissingTextFallbackValue Then resultAnnotationInfo.IsTextUsingFallBackValue = True
                    Return resultAnnotationInfo
                End If


                AllLeaderPathPointOptions.Clear()
                AllLeaderPathPointOptions.Add(New Rg.Point3d(ptRelativeLeaderOrigin.X, ptRelativeLeaderOrigin.Y, 0))
                AllLeaderPathPointOptions.Add(New Rg.Point3d(ptRelativeLeaderOrigin.X - vec.X, ptRelativeLeaderOrigin.Y + vec.Y, 0))
                AllLeaderPathPointOptions.Add(New Rg.Point3d(ptRelativeLeaderOrigin.X - vec.X - offset2, ptRelativeLeaderOrigin.Y + vec.Y, 0))

                resultAnnotationInfo.LeaderPath3D = AllLeaderPathPointOptions


                ' Up-left candidate. The origin moves half the width left so the text ends at the
                ' shelf end, then moves another half so TextLeftStartPlane sits at the text's left
                ' edge.
                tempPlane.Origin = resultAnnotationInfo.LeaderPath3D.Item(2)
                tempPlane.OriginX -= (resultAnnotationInfo.TextBoxWidth / 2)
                resultAnnotationInfo.TextEntity = Rhino.Geometry.TextEntity.Create(TextUsed, tempPlane, ReferenceAnnotationDimStyle, False, 0, 0)
                tempPlane.OriginX -= (resultAnnotationInfo.TextBoxWidth / 2)
                resultAnnotationInfo.TextLeftStartPlane = tempPlane

                LeaderTextHasIntersections = TextHasIntersections(doc, resultAnnotationInfo, CurvesToIntersect, CurvesToIgnore, ExistingAnnotations)
                If LeaderTextHasIntersections = False Then
                    If TextUsed = MissingTextFallbackValue Then resultAnnotationInfo.IsTextUsingFallBackValue = True
                    Return resultAnnotationInfo
                End If


                ' The remaining two candidates mirror the first two below the start point:
                ' down-right here, down-left next.
                AllLeaderPathPointOptions.Clear()
                AllLeaderPathPointOptions.Add(New Rg.Point3d(ptRelativeLeaderOrigin.X, ptRelativeLeaderOrigin.Y, 0))
                AllLeaderPathPointOptions.Add(New Rg.Point3d(ptRelativeLeaderOrigin.X + vec.X, ptRelativeLeaderOrigin.Y - vec.Y, 0))
                AllLeaderPathPointOptions.Add(New Rg.Point3d(ptRelativeLeaderOrigin.X + vec.X + offset2, ptRelativeLeaderOrigin.Y - vec.Y, 0))


                resultAnnotationInfo.LeaderPath3D = AllLeaderPathPointOptions


                tempPlane.Origin = resultAnnotationInfo.LeaderPath3D.Item(2)
                resultAnnotationInfo.TextLeftStartPlane = tempPlane
                tempPlane.OriginX += (resultAnnotationInfo.TextBoxWidth / 2)
                resultAnnotationInfo.TextEntity = Rhino.Geometry.TextEntity.Create(TextUsed, tempPlane, ReferenceAnnotationDimStyle, False, 0, 0)

                LeaderTextHasIntersections = TextHasIntersections(doc, resultAnnotationInfo, CurvesToIntersect, CurvesToIgnore, ExistingAnnotations)
                If LeaderTextHasIntersections = False Then
                    If TextUsed = MissingTextFallbackValue Then resultAnnotationInfo.IsTextUsingFallBackValue = True
                    Return resultAnnotationInfo
                End If


                AllLeaderPathPointOptions.Clear()
                AllLeaderPathPointOptions.Add(New Rg.Point3d(ptRelativeLeaderOrigin.X, ptRelativeLeaderOrigin.Y, 0))
                AllLeaderPathPointOptions.Add(New Rg.Point3d(ptRelativeLeaderOrigin.X - vec.X, ptRelativeLeaderOrigin.Y - vec.Y, 0))
                AllLeaderPathPointOptions.Add(New Rg.Point3d(ptRelativeLeaderOrigin.X - vec.X - offset2, ptRelativeLeaderOrigin.Y - vec.Y, 0))

                resultAnnotationInfo.LeaderPath3D = AllLeaderPathPointOptions


                tempPlane.Origin = resultAnnotationInfo.LeaderPath3D.Item(2)
                tempPlane.OriginX -= (resultAnnotationInfo.TextBoxWidth / 2)
                resultAnnotationInfo.TextEntity = Rhino.Geometry.TextEntity.Create(TextUsed, tempPlane, ReferenceAnnotationDimStyle, False, 0, 0)
                tempPlane.OriginX -= (resultAnnotationInfo.TextBoxWidth / 2)
                resultAnnotationInfo.TextLeftStartPlane = tempPlane

                LeaderTextHasIntersections = TextHasIntersections(doc, resultAnnotationInfo, CurvesToIntersect, CurvesToIgnore, ExistingAnnotations)
                If LeaderTextHasIntersections = False Then
                    If TextUsed = MissingTextFallbackValue Then resultAnnotationInfo.IsTextUsingFallBackValue = True
                    Return resultAnnotationInfo
                End If
            Next
        Next


        ' Every candidate collided. The last one tried, down-left of the 90% point with the final
        ' offset, is returned and flagged as unsolved.
        resultAnnotationInfo.UnsolvedIntersection = LeaderTextHasIntersections
        If TextUsed = MissingTextFallbackValue Then resultAnnotationInfo.IsTextUsingFallBackValue = True
        Return resultAnnotationInfo
    End Function

    ''' <summary>
    ''' Builds a candidate at parameter t, offset sideways from the curve in the XY plane. A
    ''' RealTextHeight of 0 (the default), or one below the style height, is replaced by the style
    ''' height, so the effective height is the larger of the two.
    ''' </summary>
    Public Function GetTextOnCurve(ByVal t As Double, _
                                   ByVal doc As Rh.RhinoDoc, _
                                   ByVal crv As Rg.Curve, _
                                   ByVal Text As String, _
                                   ByVal DimStyleID As Guid, _
                                   ByVal attr As Rh.DocObjects.ObjectAttributes, _
                                   ByVal ReverseTextSide As Boolean, _
                                   Optional ByVal RealTextHeight As Double = Nothing) As AnnotationInfo
        Dim resultAnnotationInfo As New AnnotationInfo
        Dim DimStyle = doc.DimStyles.FindId(DimStyleID)
        Dim EffectingTextHeight As Double = RealTextHeight

        If RealTextHeight <= 0 OrElse RealTextHeight < DimStyle.TextHeight Then EffectingTextHeight = DimStyle.TextHeight

        Dim offset1 As Double = EffectingTextHeight / 4

        Dim t_dir = crv.TangentAt(t)
        t_dir.Z = 0

        ' VectorAngle lies between 0 and pi. Tangents more than 90 degrees from +X are flipped so
        ' the text does not read leftward. Tangents within 2 degrees of +Y are flipped to point
        ' down, so a near-vertical curve's text reads downward whichever way the curve runs.
        If Math.Abs(Rg.Vector3d.VectorAngle(t_dir, Rg.Vector3d.XAxis)) > Math.PI / 2 OrElse Math.Abs(Rg.Vector3d.VectorAngle(t_dir, Rg.Vector3d.YAxis)) < Math.PI * 2 / 180 Then
            t_dir.Reverse()
        End If

        Dim Offset1_Dir = t_dir
        ' Rotating 90 degrees counterclockwise about Z gives the left-hand normal of the reading
        ' direction. Its length becomes a quarter-height gap plus half a height; for an effective
        ' height of 2 that is 0.5 + 1 = 1.5.
        Offset1_Dir.Rotate(Math.PI / 2, Rg.Vector3d.ZAxis)
        Offset1_Dir.Unitize()
        Offset1_Dir *= (offset1 + EffectingTextHeight / 2)

        Dim RefPt0 = crv.PointAt(t)
        RefPt0.Z = 0

        If ReverseTextSide = True Then
            ' Vector3d is a structure, so reversing this copy leaves Offset1_Dir unchanged. The
            ' text keeps the same plane axes and only its origin moves to the other side.
            Dim reversedDirection = Offset1_Dir
            reversedDirection.Reverse()
            RefPt0.Transform(Rg.Transform.Translation(reversedDirection))
        Else
            RefPt0.Transform(Rg.Transform.Translation(Offset1_Dir))
        End If

        Dim TextEntity As Rg.TextEntity = Rg.TextEntity.Create(Text, New Rg.Plane(RefPt0, t_dir, Offset1_Dir), DimStyle, False, 0, 0)

        resultAnnotationInfo.TextEntity = TextEntity

        resultAnnotationInfo.Box = RhinoFunctions.GetBox(TextEntity)
        resultAnnotationInfo.BoundingCurve = RhinoFunctions.GetTextEntityBoundingCurve(TextEntity)
        ' Compared with the whole curve length; True sends CreateAnnotationInfo straight to a
        ' leader.
        resultAnnotationInfo.IsLongerThanCurve = (resultAnnotationInfo.TextBoxWidth > crv.GetLength)

        ' Because the text is centered, its left start lies half the box width back along the
        ' reading direction. t_dir is unitized here before it is scaled.
        Dim TextLeftStartPlane As New Rg.Plane(TextEntity.Plane)
        t_dir.Unitize()
        t_dir.Reverse()
        t_dir *= (resultAnnotationInfo.TextBoxWidth / 2)
        TextLeftStartPlane.Translate(t_dir)
        resultAnnotationInfo.TextLeftStartPlane = TextLeftStartPlane

        resultAnnotationInfo.Attributes = attr
        Return resultAnnotationInfo
    End Function

    ''' <summary>
    ''' Returns True at the first collision found. It checks each curve to intersect that is not in
    ''' the ignore list. Then, for each existing label, it checks that label's leader curves against
    ''' this candidate's leader curves and box, its box against this box, and its box against this
    ''' candidate's leader curves. ByRef lets the refreshed bounding curve reach the caller.
    ''' </summary>
    Private Function TextHasIntersections(ByVal doc As Rh.RhinoDoc, _
                                          ByRef TestedAnnotationInfo As AnnotationInfo, _
                                          ByVal CurvesToIntersect As List(Of Rg.Curve), _
                                          Optional ByVal CurvesToIgnore As List(Of Rg.Curve) = Nothing, _
                                          Optional ByRef ExistingAnnotations As List(Of AnnotationInfo) = Nothing, _
                                          Optional ByVal Tolerance As Double = Nothing) As Boolean
        ' A Tolerance of Nothing reads as 0, so an explicit 0 also means the model absolute
        ' tolerance.
        If Tolerance = Nothing Then Tolerance = doc.ModelAbsoluteTolerance
        ' With no curves to intersect, the result is False at once, and existing labels are not
        ' checked either.
        If CurvesToIntersect Is Nothing OrElse CurvesToIntersect.Count = 0 Then Return False
        If TestedAnnotationInfo.TextEntity Is Nothing Then Return False
        TestedAnnotationInfo.BoundingCurve = RhinoFunctions.GetTextEntityBoundingCurve(TestedAnnotationInfo.TextEntity)

        For Each crv In CurvesToIntersect
            If crv Is Nothing Then Continue For
            If CurvesToIgnore IsNot Nothing Then
                If CurvesToIgnore.Contains(crv) Then Continue For
            End If
            ' Only crossing or touching outlines count. A text box lying wholly inside a closed
            ' curve, or wholly around one, gives no intersection events.
            If Rg.Intersect.Intersection.CurveCurve(crv, TestedAnnotationInfo.BoundingCurve, Tolerance, Tolerance).Count > 0 Then
                Return True
            End If
        Next

        If ExistingAnnotations IsNot Nothing AndAlso
            ExistingAnnotations.Count > 0 Then
            For Each ExistingAnnotation In ExistingAnnotations
                If ExistingAnnotation.IsLeader AndAlso
                    ExistingAnnotation.LeaderCurves IsNot Nothing AndAlso
                    ExistingAnnotation.LeaderCurves.Count > 0 Then
                    For Each LeaderCurve In ExistingAnnotation.LeaderCurves
                        If TestedAnnotationInfo.IsLeader AndAlso
                            TestedAnnotationInfo.LeaderCurves IsNot Nothing AndAlso
                            TestedAnnotationInfo.LeaderCurves.Count > 0 Then
                            For Each LeaderCurve2 In TestedAnnotationInfo.LeaderCurves

                                If Rg.Intersect.Intersection.CurveCurve(LeaderCurve, LeaderCurve2, Tolerance, Tolerance).Count > 0 Then
                                    Return True
                                End If
                            Next
                        End If
                        If TestedAnnotationInfo.BoundingCurve IsNot Nothing Then
                            If Rg.Intersect.Intersection.CurveCurve(LeaderCurve, TestedAnnotationInfo.BoundingCurve, Tolerance, Tolerance).Count > 0 Then
                                Return True
                            End If
                        End If
                    Next
                End If
                ' A label without a bounding curve raises a message box and is skipped, so it
                ' cannot block the candidate.
                If ExistingAnnotation.BoundingCurve Is Nothing Then MsgBox("WS2D AddRef Error: TextEntity BoundingboxCurves was undefined", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Warning") : Continue For
                If Rg.Intersect.Intersection.CurveCurve(ExistingAnnotation.BoundingCurve, TestedAnnotationInfo.BoundingCurve, Tolerance, Tolerance).Count > 0 Then
                    Return True
                End If
                If TestedAnnotationInfo.IsLeader AndAlso
                    TestedAnnotationInfo.LeaderCurves IsNot Nothing AndAlso
                    TestedAnnotationInfo.LeaderCurves.Count > 0 Then
                    For Each LeaderCurve2 In TestedAnnotationInfo.LeaderCurves
                        If Rg.Intersect.Intersection.CurveCurve(ExistingAnnotation.BoundingCurve, LeaderCurve2, Tolerance, Tolerance).Count > 0 Then
                            Return True
                        End If
                    Next
                End If
            Next
        End If
        Return False
    End Function
End Module
End Namespace
