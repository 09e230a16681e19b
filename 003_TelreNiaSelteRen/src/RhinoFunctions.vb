' Gathers RhinoCommon helpers for command aliasing, user-string lookup, annotation and
' dimension-style handling, layer and block traversal, curve splitting, blending and comparison,
' unit conversion and saving. Block-aware user-string lookup takes two steps.
' GetInstanceobjectsParents walks each instance reference in the document through GetAllSubObjects
' to map leaf object Ids to an instance, and that map is then passed to GetUserString. Text
' measurement in GetBox and GetTextEntityWidth moves a text entity onto WorldXY for a moment and
' restores its plane before returning. The module holds no fields; each method works on the
' document or table passed in, except GetInstanceDef, which reads RhinoDoc.ActiveDoc.
#Region "Imports"
Imports Rhino
Imports Rhino.Collections
Imports Rhino.PlugIns
Imports Rhino.Commands
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.DocObjects
Imports Rhino.DocObjects.Tables
Imports Rhino.DocObjects.Custom
Imports Rhino.Geometry
Imports Rhino.Geometry.Collections
Imports Rhino.Geometry.Intersect
Imports Rhino.UI
Imports System.Drawing
Imports Rhino.Display
Imports RhinoWindows
Imports GalleVo.SelteRen
#End Region

Public Module RhinoFunctions
#Region "Commands"
    ''' <summary>
    ''' Registers an alias Prefix &amp; EnglishName for each plugin command, whose macro is the
    ''' plain English name, so with Prefix "X" the command "Foo" can also be run as "XFoo".
    ''' </summary>
    Public Sub AddCommandAliasesWithPrefix(plugin As PlugIn, Prefix As String)
        'Command Alias
        For Each cmd As Command In plugin.GetCommands
            ' Commands whose name already carries the prefix get no alias, which avoids names such
            ' as "XXFoo".
            If Not cmd.EnglishName.StartsWith(Prefix) Then
                ' An existing alias with this name is overwritten rather than duplicated, so
                ' calling this again on each load leaves one alias per command.
                Dim AliasName As String = Prefix & cmd.EnglishName
                'Add the aliases for all English commands
                If ApplicationSettings.CommandAliasList.IsAlias(AliasName) Then
                    'Update macro, because it already exists.
                    ApplicationSettings.CommandAliasList.SetMacro(AliasName, cmd.EnglishName)
                Else
                    'Add it, because it does not exist yet.
                    ApplicationSettings.CommandAliasList.Add(AliasName, cmd.EnglishName)
                End If
            End If
        Next
    End Sub
#End Region

#Region "User Strings"

    ''' <summary>
    ''' True when user data of exactly this type is attached, because Find returns the attached
    ''' instance or Nothing.
    ''' </summary>
    Public Function ContainsDataType(UserData As UserDataList, DataType As Type) As Boolean
        Return UserData.Find(DataType) IsNot Nothing
    End Function

    ''' <summary>
    ''' Returns the attribute user string for key, falls back to the geometry's user string when
    ''' that is empty, and for block-definition objects found in InstObjParentsList returns the
    ''' parent instance's value instead.
    ''' </summary>
    Public Function GetUserString(obj As RhinoObject, key As String, Optional InstObjParentsList As Dictionary(Of Guid, InstanceObject) = Nothing) As String
        'Use case: instanceDefinitions objects, it recursively get the user string 'key' of the parent of the block.
        Dim item As String = obj.Attributes.GetUserString(key)
        ' Attribute strings take precedence; the geometry is only read when the attribute value is
        ' Nothing or empty.
        If String.IsNullOrEmpty(item) Then
            item = obj.Geometry.GetUserString(key)
        End If
        ' The parent's value replaces any value the object had, even an empty one. The map comes
        ' from GetInstanceobjectsParents.
        If InstObjParentsList IsNot Nothing AndAlso obj.Attributes.IsInstanceDefinitionObject AndAlso InstObjParentsList.ContainsKey(obj.Id) Then
            ' The recursive call passes no map, so only one level of parent is consulted: the
            ' instance reference itself is read through its attributes and geometry.
            item = GetUserString(InstObjParentsList(obj.Id), key)
        End If
        Return item
    End Function

    ''' <summary>
    ''' Enumerating the NameValueCollection returned by GetUserStrings yields its keys, so this
    ''' returns the user-string keys: attribute keys first, then geometry keys, and a key present on
    ''' both appears twice.
    ''' </summary>
    Public Function GetUserStrings(obj As RhinoObject) As List(Of String)
        Dim MyUserStrings As New List(Of String)
        For Each item As String In obj.Attributes.GetUserStrings
            MyUserStrings.Add(item)
        Next

        For Each item As String In obj.Geometry.GetUserStrings
            MyUserStrings.Add(item)
        Next
        Return MyUserStrings
    End Function
#End Region

#Region "Text Entity"
    ''' <summary>
    ''' Returns the text's bounding box aligned to its own plane. The entity is placed on WorldXY so
    ''' the box is measured in text-local axes, then mapped back with the change of basis between
    ''' the original plane and WorldXY.
    ''' </summary>
    Public Function GetBox(ByVal text_entity As TextEntity) As Box
        Dim original_plane As Plane = text_entity.Plane
        text_entity.Plane = Plane.WorldXY
        Dim value As New Box
        text_entity.GetBoundingBox(text_entity.Plane, value)
        value.Transform(Transform.ChangeBasis(original_plane, Plane.WorldXY))
        ' Restores the caller's entity; the plane was changed in place only for the measurement.
        text_entity.Plane = original_plane
        Return value
    End Function

#Region "Annotations"
    ''' <summary>
    ''' Places text on the active viewport's construction plane, moved so its origin is pt, with
    ''' regular (not bold, not italic) style.
    ''' </summary>
    Public Function AddAnnotationText(doc As RhinoDoc, pt As Geometry.Point3d, text As String, Optional height As Double = 1.5, Optional Justification As TextJustification = TextJustification.BottomLeft, Optional font As String = "Arial") As Guid
        Dim MyPlane As Geometry.Plane = doc.Views.ActiveView.ActiveViewport.ConstructionPlane
        MyPlane.Origin = pt
        Dim ID As Guid = doc.Objects.AddText(text, MyPlane, height, font, False, False, Justification)
        ' A failed AddText gives Guid.Empty; Redraw runs only when something was added.
        If ID <> Guid.Empty Then
            doc.Views.Redraw()
            Return ID
        End If
        ' Nothing converted to Guid is Guid.Empty, so a failure also returns the empty Guid.
        Return Nothing
    End Function

    Public Enum RHAnnotationTypes
        AngularDimensionObject
        LeaderObject
        LinearDimensionObject
        RadialDimensionObject
        TextObject
        OtherObject
    End Enum

    ''' <summary>
    ''' Non-annotation objects and annotation subclasses not listed here both map to OtherObject.
    ''' </summary>
    Public Function GetAnnotationType(Obj As RhinoObject) As RHAnnotationTypes
        If Obj.ObjectType <> Rhino.DocObjects.ObjectType.Annotation Then Return RHAnnotationTypes.OtherObject
        If TypeOf (Obj) Is AngularDimensionObject Then Return RHAnnotationTypes.AngularDimensionObject
        If TypeOf (Obj) Is LeaderObject Then Return RHAnnotationTypes.LeaderObject
        If TypeOf (Obj) Is LinearDimensionObject Then Return RHAnnotationTypes.LinearDimensionObject
        If TypeOf (Obj) Is RadialDimensionObject Then Return RHAnnotationTypes.RadialDimensionObject
        If TypeOf (Obj) Is TextObject Then Return RHAnnotationTypes.TextObject
        Return RHAnnotationTypes.OtherObject
    End Function

    ''' <summary>
    ''' Same classification as the RhinoObject overload, but tested on the geometry classes rather
    ''' than on the document object classes.
    ''' </summary>
    Public Function GetAnnotationType(Geom As GeometryBase) As RHAnnotationTypes
        If Geom.ObjectType <> Rhino.DocObjects.ObjectType.Annotation Then Return RHAnnotationTypes.OtherObject
        If TypeOf (Geom) Is AngularDimension Then Return RHAnnotationTypes.AngularDimensionObject
        If TypeOf (Geom) Is Leader Then Return RHAnnotationTypes.LeaderObject
        If TypeOf (Geom) Is LinearDimension Then Return RHAnnotationTypes.LinearDimensionObject
        If TypeOf (Geom) Is RadialDimension Then Return RHAnnotationTypes.RadialDimensionObject
        If TypeOf (Geom) Is TextEntity Then Return RHAnnotationTypes.TextObject
        Return RHAnnotationTypes.OtherObject
    End Function
#End Region

#Region "Layers"
    ''' <summary>
    ''' Argument order is reversed relative to IsChildOf: the first argument is the supposed parent.
    ''' </summary>
    Public Function IsParentLayer(SupposedParent As Layer, SupposedChild As Layer) As Boolean
        Return SupposedChild.IsChildOf(SupposedParent)
    End Function

    ''' <summary>
    ''' With IncludeSubLayers, objects are collected from L, its children and its grandchildren;
    ''' layers deeper than two levels below L are not visited.
    ''' </summary>
    Public Function FindByLayer(ObjTable As ObjectTable, L As Layer, IncludeSubLayers As Boolean) As List(Of RhinoObject)
        If IncludeSubLayers Then
            Dim FoundObjects As New List(Of RhinoObject)
            FoundObjects.AddRange(ObjTable.FindByLayer(L))
            ' GetChildren can return Nothing for a layer without children, so each level is
            ' checked before iterating.
            If L.GetChildren IsNot Nothing Then
                For Each LY As Layer In L.GetChildren
                    FoundObjects.AddRange(ObjTable.FindByLayer(LY))
                    If LY.GetChildren IsNot Nothing Then
                        For Each lz As Layer In LY.GetChildren
                            FoundObjects.AddRange(ObjTable.FindByLayer(lz))
                        Next
                    End If
                Next
            End If
            Return FoundObjects
        Else
            ' Without sublayers only the objects on L itself are returned, copied into a new list.
            Return ObjTable.FindByLayer(L).ToList
        End If
    End Function
#End Region

#Region "Objects"
    ''' <summary>
    ''' Maps each leaf object Id inside any block instance in the document to an instance reference
    ''' that contains it, for use by GetUserString.
    ''' </summary>
    Function GetInstanceobjectsParents(doc As RhinoDoc) As Dictionary(Of Guid, InstanceObject)
        Rhino.RhinoApp.Write("Reading blocks instances... ")
        Dim MyDict As New Dictionary(Of Guid, InstanceObject)
        Dim Instancerefobjs As RhinoObject() = doc.Objects.FindByObjectType(ObjectType.InstanceReference)
        For index As Integer = 0 To Instancerefobjs.Length - 1
            Dim refobj As InstanceObject = TryCast(Instancerefobjs(index), InstanceObject)
            For Each Id As Guid In GetAllSubObjects(refobj)
                ' Instances of the same block share the same definition objects, so the first
                ' instance found keeps the entry and later instances of that block are not
                ' recorded.
                If Not MyDict.ContainsKey(Id) Then
                    MyDict.Add(Id, refobj)
                End If
            Next
        Next
        Rhino.RhinoApp.WriteLine("Done.")
        Return MyDict
    End Function

    ''' <summary>
    ''' Flattens an instance into the Ids of its non-instance sub-objects, recursing through nested
    ''' instance references; a nested block contributes its leaves, never its own Id.
    ''' </summary>
    Public Function GetAllSubObjects(instRef As InstanceObject) As List(Of Guid)
        Dim myObjList As New List(Of Guid)
        For Each Obj As RhinoObject In instRef.GetSubObjects
            Try
                If Obj.ObjectType = ObjectType.InstanceReference Then
                    For Each SubObj As Guid In GetAllSubObjects(TryCast(Obj, InstanceObject))
                        myObjList.Add(SubObj)
                    Next
                Else
                    myObjList.Add(Obj.Id)
                End If
            Catch ex As Exception
                Rhino.RhinoApp.WriteLine("Error: GetAllSubObjects() - No ID")
            End Try
        Next
        Return myObjList
    End Function

    ''' <summary>
    ''' Looks the definition up in the active document, not in a document passed in, by the
    ''' reference's parent definition Id.
    ''' </summary>
    Public Function GetInstanceDef(MyBlockInstRefObj As InstanceReferenceGeometry) As InstanceDefinition
        Return RhinoDoc.ActiveDoc.InstanceDefinitions.Find(MyBlockInstRefObj.ParentIdefId, False)
    End Function
#End Region

#Region "Curves"
    ''' <summary>
    ''' Approximates the curve's centroid by averaging points at equal arc-length steps, with the
    ''' two endpoints weighted one half each so the weights sum to PointsCount. With PointsCount = 2
    ''' this is (start/2 + end/2 + point at 0.5) / 2; with 1 it is the midpoint of the endpoints.
    ''' </summary>
    Public Function GetIsoCenter(c As Curve, Optional PointsCount As Integer = 50) As Point3d
        Dim Pt As New Point3d(0, 0, 0)
        Pt += c.PointAtStart / 2
        Pt += c.PointAtEnd / 2
        ' The upper bound 1 - 0.5/PointsCount keeps floating-point accumulation of the step from
        ' adding the end point a second time, giving interior samples 1/N to (N-1)/N.
        For i As Double = 1 / PointsCount To 1 - 0.5 / PointsCount Step 1 / PointsCount
            Pt += c.PointAtNormalizedLength(i)
        Next
        Pt /= PointsCount
        Return Pt
    End Function

    ''' <summary>
    ''' Thin wrapper over CurvesAreTangent with the same defaults; 0.017453292519943295 is pi/180,
    ''' one degree in radians.
    ''' </summary>
    Public Function IsTangentWith(Crv1 As Curve, Crv2 As Curve,
                      Optional AngleTolerance As Double = 0.017453292519943295,
                      Optional TestOverlap As Boolean = False) As Boolean
        Return CurvesAreTangent(Crv1, Crv2, AngleTolerance, TestOverlap)
    End Function

    ''' <summary>
    ''' Splits each curve at every point intersection with the curves in the list, then, when Points
    ''' is given, keeps only pieces passing within Tolerance of at least one point; the caller's
    ''' list is replaced through ByRef.
    ''' </summary>
    Public Sub SplitCurvesByThemselves(ByRef Curves As List(Of Curve), Optional Points As List(Of Point3d) = Nothing, Optional Tolerance As Double = 0.001)
        'Cut curves with each others
        Dim CutCurves As New List(Of Curve)
        For Each C1 As Curve In Curves
            Dim Doms As New List(Of Double)
            ' Each curve is also intersected with itself; only point events are used, so overlap
            ' events are ignored.
            For Each C2 As Curve In Curves
                Dim E = Intersection.CurveCurve(C1, C2, Tolerance, Tolerance)
                For Each Ev As IntersectionEvent In E
                    If Ev.IsPoint Then
                        ' Duplicate parameters are dropped by exact equality before splitting, so
                        ' two curves crossing at the same parameter give one split there.
                        If Not Doms.Contains(Ev.ParameterA) Then Doms.Add(Ev.ParameterA)
                    End If
                Next
            Next
            CutCurves.AddRange(C1.Split(Doms))
        Next

        Dim tempList As New List(Of Rhino.Geometry.Curve)
        If Points Is Nothing Then
            tempList = CutCurves
        Else
            For Each crv As Curve In CutCurves
                For Each Pt As Point3d In Points
                    Dim T As Double
                    crv.ClosestPoint(Pt, T, Tolerance)
                    If crv.PointAt(T).DistanceTo(Pt) < Tolerance Then
                        tempList.Add(crv)
                        ' Exit For stops after the first matching point, so a piece near several
                        ' points is added once.
                        Exit For
                    End If
                Next
            Next
        End If
        Curves = tempList
    End Sub

    ''' <summary>
    ''' True when the curves overlap (with TestOverlap) or when an endpoint of one exactly equals an
    ''' endpoint of the other and the tangents there point the same way within AngleTolerance.
    ''' </summary>
    Public Function CurvesAreTangent(Crv1 As Curve, Crv2 As Curve,
                                      Optional AngleTolerance As Double = 0.017453292519943295,
                                      Optional TestOverlap As Boolean = False) As Boolean
        If TestOverlap Then
            ' Overlap is tested with a fixed tolerance of 1 model unit for both distance and
            ' overlap, independent of AngleTolerance.
            For Each Ev As IntersectionEvent In Intersection.CurveCurve(Crv1, Crv2, 1, 1)
                If Ev.IsOverlap Then Return True
            Next
        End If
        ' Endpoints must match exactly; IsParallelTo returns 1 for same-direction, -1 for opposite
        ' and 0 otherwise, and only 1 is accepted.
        If Crv1.PointAtStart = Crv2.PointAtStart Then
            If Crv1.TangentAtStart.IsParallelTo(Crv2.TangentAtStart, AngleTolerance) = 1 Then Return True
        End If
        If Crv1.PointAtEnd = Crv2.PointAtStart Then
            If Crv1.TangentAtEnd.IsParallelTo(Crv2.TangentAtStart, AngleTolerance) = 1 Then Return True
        End If
        If Crv1.PointAtStart = Crv2.PointAtEnd Then
            If Crv1.TangentAtStart.IsParallelTo(Crv2.TangentAtEnd, AngleTolerance) = 1 Then Return True
        End If
        If Crv1.PointAtEnd = Crv2.PointAtEnd Then
            If Crv1.TangentAtEnd.IsParallelTo(Crv2.TangentAtEnd, AngleTolerance) = 1 Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Orders the curves by the X of their midpoints, bridges each neighbouring pair with the
    ''' shorter of two position-continuous blends, and joins everything with a tolerance of 1. With
    ''' 3 curves, 2 blends are added and 5 curves go to JoinCurves.
    ''' </summary>
    Public Function BlendAndMergeCurves(Curves As List(Of Curve)) As List(Of Curve)
        ' The blends are appended after the sorted input curves before joining. The loop bound is
        ' read once, so added blends are not themselves blended.
        Dim tempcrvs As New List(Of Curve)
        tempcrvs.AddRange(SortByXLocation(Curves.ToArray))
        If tempcrvs.Count >= 2 Then
            For i As Integer = 0 To tempcrvs.Count - 2
                ' Both blend directions are tried because CreateBlendCurve runs from the end of
                ' the first curve to the start of the second, and the shorter one best matches how
                ' the two are oriented.
                Dim Way01 As Curve = Curve.CreateBlendCurve(tempcrvs(i), tempcrvs(i + 1), BlendContinuity.Position)
                Dim Way10 As Curve = Curve.CreateBlendCurve(tempcrvs(i + 1), tempcrvs(i), BlendContinuity.Position)
                If Way01.GetLength < Way10.GetLength Then
                    tempcrvs.Add(Way01)
                Else
                    tempcrvs.Add(Way10)
                End If
            Next
        End If
        Dim SortedNurbCurves As New List(Of Rhino.Geometry.Curve)
        SortedNurbCurves.AddRange(Curve.JoinCurves(tempcrvs, 1))
        Return SortedNurbCurves
    End Function

    ''' <summary>
    ''' Sorts by the string form of the Id using the default string comparer, then maps each string
    ''' back to the first object with that Id.
    ''' </summary>
    Public Function SortByID(curves As CurveObject()) As CurveObject()
        Dim IDstrings As New List(Of String)
        For Each c As CurveObject In curves
            IDstrings.Add(c.Id.ToString)
        Next
        IDstrings.Sort()
        Dim Result As New List(Of CurveObject)
        For Each T As String In IDstrings
            Result.Add(Array.Find(curves, Function(p As CurveObject) p.Id.ToString = T))
        Next
        Return Result.ToArray
    End Function

    ''' <summary>
    ''' Requires exactly equal lengths and exactly equal points at normalized lengths stepping by
    ''' 0.2 from 0; any difference in floating-point results counts as not identical.
    ''' </summary>
    Public Function CurvesAreIdentical(Crv1 As Curve, Crv2 As Curve) As Boolean
        If Crv1.GetLength <> Crv2.GetLength Then Return False
        For p As Double = 0 To 1 Step 0.2
            If Crv1.PointAtNormalizedLength(p) <> Crv2.PointAtNormalizedLength(p) Then Return False
        Next
        Return True
    End Function
#End Region

#Region "Sorting"
    ''' <summary>
    ''' Orders by descending midpoint X (largest X first), the opposite order from the Curve()
    ''' overload.
    ''' </summary>
    Public Function SortByXLocation(CurveObjects As List(Of CurveObject)) As List(Of CurveObject)
        Return CurveObjects.OrderByDescending(Function(p As Rhino.DocObjects.CurveObject) p.CurveGeometry.PointAtNormalizedLength(0.5).X).ToList
    End Function

    ''' <summary>
    ''' Orders by ascending midpoint X; BlendAndMergeCurves relies on this left-to-right order to
    ''' pick neighbours.
    ''' </summary>
    Public Function SortByXLocation(curves As Curve()) As Curve()
        Dim C As New List(Of Curve)
        C.AddRange(curves)
        Return C.OrderBy(Function(p As Curve) p.PointAtNormalizedLength(0.5).X).ToArray
    End Function

    ''' <summary>
    ''' Set comparison ignoring order and repeats: {a, b, b} and {b, a} are the same. A list that is
    ''' Nothing or empty makes the result False, even when both are empty.
    ''' </summary>
    Public Function IsSameCrvObjList(C1 As List(Of CurveObject), C2 As List(Of CurveObject)) As Boolean
        If C1 Is Nothing OrElse C1.Count = 0 Then Return False
        If C2 Is Nothing OrElse C2.Count = 0 Then Return False
        Dim result As Boolean = True
        For Each T As CurveObject In C1
            If Not C2.Contains(T) Then result = False
        Next
        For Each T As CurveObject In C2
            If Not C1.Contains(T) Then result = False
        Next
        Return result
    End Function
#End Region

#Region "Points"
    ''' <summary>
    ''' Returns the point of the list nearest to pt by its index.
    ''' </summary>
    Public Function ClosestPoint(Pt3DList As Point3dList, pt As Point3d) As Point3d
        Dim closestIndex As Integer = Pt3DList.ClosestIndex(pt)
        Return Pt3DList(closestIndex)
    End Function

    ''' <summary>
    ''' Packs X, Y and Z as a three-element Object array of boxed Doubles.
    ''' </summary>
    Public Function Point3DToVBR(Location As Point3d) As Object()
        Return (New ArrayList(3) From {Location.X, Location.Y, Location.Z}).ToArray
    End Function

    ''' <summary>
    ''' Rounds each coordinate (Math.Round uses round-half-to-even) and turns a comma decimal
    ''' separator into a dot regardless of culture, so (1.23456, 2, -3.5) with 2 decimals gives
    ''' "1.23 ; 2 ; -3.5".
    ''' </summary>
    Public Function LocationToString(Location As Point3d, decimals As Integer) As String
        Return Math.Round(Location.X, decimals).ToString.Replace(",", ".") & " ; " & Math.Round(Location.Y, decimals).ToString.Replace(",", ".") & " ; " & Math.Round(Location.Z, decimals).ToString.Replace(",", ".")
    End Function
#End Region

    ''' <summary>
    ''' Compares only Z ranges: true when other's Min.Z or Max.Z lies strictly between current's
    ''' Min.Z and Max.Z; X and Y are not compared.
    ''' </summary>
    Public Function IntersectsWith(ByVal current As BoundingBox, ByVal other As BoundingBox, ByVal Tolerance As Double) As Boolean
        Return (current.Min.Z < other.Min.Z AndAlso other.Min.Z < current.Max.Z) Or (current.Min.Z < other.Max.Z AndAlso other.Max.Z < current.Max.Z)
    End Function

    ''' <summary>
    ''' Larger of the box's X and Y extents; Z is ignored and an invalid box gives 0.
    ''' </summary>
    Public Function GetMaxLength(ByVal box As Box) As Double
        If Not box.IsValid Then
            Return 0
        End If
        Return Math.Max(box.X.Length, box.Y.Length)
    End Function

    ''' <summary>
    ''' Smaller of the box's X and Y extents; Z is ignored and an invalid box gives 0.
    ''' </summary>
    Public Function GetMinLength(ByVal box As Box) As Double
        If Not box.IsValid Then
            Return 0
        End If
        Return Math.Min(box.X.Length, box.Y.Length)
    End Function

    ''' <summary>
    ''' Builds fully saturated, mid-lightness colours with hues spread over N = Length +
    ''' ExcludeColors.Count steps, dropping any that IsCloseTo reports as near an excluded colour.
    ''' ExcludeColors cannot be Nothing since its Count is read, and the result may hold more or
    ''' fewer than Length colours.
    ''' </summary>
    Public Function CreateUniqueColors(Length As Integer, ExcludeColors As List(Of Color)) As List(Of Color)
        Dim TempCol As New List(Of Color)
        ' The inclusive bound gives N + 1 candidates; with Length 4 and no exclusions that is 5
        ' hues, i = 0 to 4.
        For i As Integer = 0 To Length + ExcludeColors.Count
            Dim A As New Display.ColorHSL((SelteRen_DotNetFunctions.MapValue(0, Length + ExcludeColors.Count, 0.001, 0.999, i)), 1, 0.5)
            ' The closeness threshold shrinks as N grows: 1 / N / 2, so 0.125 for N = 4.
            If Not (A.ToArgbColor.IsCloseTo(ExcludeColors, 1 / ((Length + ExcludeColors.Count)) / 2)) Then
                TempCol.Add(A.ToArgbColor)
            End If
        Next
        Return TempCol
    End Function

#End Region

#Region "Units"
    ''' <summary>
    ''' Inverse of ConvertToMeters: divides by the metre value of one target unit, so 2 m to feet
    ''' gives 2 / 0.3048, about 6.5617.
    ''' </summary>
    Public Function ConvertFromMeters(length As Double, TargetModelUnit As UnitSystem) As Double
        Select Case TargetModelUnit
            Case UnitSystem.Millimeters
                Return length * 1000
            Case UnitSystem.Centimeters
                Return length * 100
            Case UnitSystem.Decimeters
                Return length * 10
            Case UnitSystem.Meters
                Return length
            Case UnitSystem.Dekameters
                Return length / 10
            Case UnitSystem.Hectometers
                Return length / 100
            Case UnitSystem.Kilometers
                Return length / 1000
            Case UnitSystem.Inches
                Return length / 0.0254
            Case UnitSystem.Feet
                Return length / 0.3048
            Case UnitSystem.Yards
                Return length / 0.9144
            ' Unlisted unit systems print a message and return 0, which callers cannot tell apart
            ' from a zero length.
            Case Else
                RhinoApp.WriteLine("LWS - Invalid unit system: " + TargetModelUnit.ToString)
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Multiplies by the metre value of one model unit; the inch factor 0.0254 is exact and the
    ''' foot and yard factors follow from it.
    ''' </summary>
    Public Function ConvertToMeters(length As Double, ModelUnit As UnitSystem) As Double
        ' https://discourse.mcneel.com/t/unit-conversion/34407/4

        Select Case ModelUnit
            Case UnitSystem.Millimeters
                Return length / 1000
            Case UnitSystem.Centimeters
                Return length / 100
            Case UnitSystem.Decimeters
                Return length / 10
            Case UnitSystem.Meters
                Return length
            Case UnitSystem.Dekameters
                Return length * 10
            Case UnitSystem.Hectometers
                Return length * 100
            Case UnitSystem.Kilometers
                Return length * 1000
            Case UnitSystem.Inches
                Return length * 0.0254
            Case UnitSystem.Feet
                Return length * 0.3048
            Case UnitSystem.Yards
                Return length * 0.9144
            ' Same fallback as ConvertFromMeters: message and 0.
            Case Else
                RhinoApp.WriteLine("LWS - Invalid unit system: " + ModelUnit.ToString)
                Return 0
        End Select
    End Function
#End Region

#Region "File"
    ''' <summary>
    ''' Save the file.
    ''' </summary>
    ''' <param name="doc">Current document</param>
    Public Sub Save(doc As RhinoDoc)
        Dim savePath As String = ""
        ' A document that already has a path is written there without prompting; otherwise the
        ' user picks a .3dm file.
        If Not String.IsNullOrEmpty(doc.Path) Then
            savePath = doc.Path
        Else
            Dim saveFile As New System.Windows.Forms.SaveFileDialog()
            saveFile.DefaultExt = "3dm"
            saveFile.Filter = "Fichier Rhino|*.3dm"
            saveFile.FilterIndex = 1
            saveFile.Title = "Save As..."
            ' Cancelling the dialog returns before anything is written.
            If saveFile.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return
            savePath = saveFile.FileName
        End If

        RhinoApp.Write("Saving rhino doc... ")
        ' Lets the application process pending messages so the status text appears before the
        ' write starts.
        RhinoApp.Wait()
        Try
            Dim writeOptions As New Rhino.FileIO.FileWriteOptions()
            writeOptions.WriteUserData = True
            writeOptions.IncludePreviewImage = True
            ' Updating the document path means the next call saves to the chosen file without the
            ' dialog.
            writeOptions.UpdateDocumentPath = True
            doc.WriteFile(savePath, writeOptions)
            RhinoApp.WriteLine("Done.")
        Catch ex As Exception
            RhinoApp.WriteLine("Failed.")
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Returns Rhino's main window, which can be passed as the owner of Windows Forms dialogs.
    ''' </summary>
    Public Function RhinoMainWindowsRef() As System.Windows.Forms.IWin32Window
        Return RhinoWinApp.MainWindow
    End Function

    ''' <summary>
    ''' Returns the objects in WhereToLook (by default the whole object table) that share at least
    ''' one group with OriginalObj, OriginalObj included when it is in that set. An object sharing
    ''' two groups with it is added twice.
    ''' </summary>
    Public Function GetGroupedObjects(OriginalObj As RhinoObject, Optional WhereToLook As IEnumerable(Of RhinoObject) = Nothing) As List(Of RhinoObject)
        ' A missing object, an object outside a document, or one in no group gives an empty list.
        If OriginalObj Is Nothing OrElse OriginalObj.Document Is Nothing OrElse OriginalObj.GroupCount = 0 Then
            Return New List(Of RhinoObject)
        End If
        If WhereToLook Is Nothing Then WhereToLook = OriginalObj.Document.Objects
        Dim MyList As New List(Of RhinoObject)
        For Each Obj As RhinoObject In WhereToLook
            If Not (Obj.GroupCount = 0) Then
                For Each group As Integer In OriginalObj.GetGroupList
                    If New List(Of Integer)(Obj.GetGroupList).Contains(group) Then
                        MyList.Add(Obj)
                    End If
                Next
            End If
        Next
        Return MyList
    End Function

    ''' <summary>
    ''' Creates and returns a unique dimension style for the given name and Font.
    ''' </summary>
    Public Function GetUniqueDimStyle(TextHeight As Double, FontName As String, doc As RhinoDoc, BaseName As String) As DimensionStyle
        ' Try building dimstyle name until new name is found.
        Dim instanceNumber As Integer = 0

        ' Template for the new style: bottom-left text, no leader arrow, leader length equal to
        ' the text height.
        Dim NewDimField As New Rhino.DocObjects.DimensionStyle With {
            .TextHeight = TextHeight,
            .TextHorizontalAlignment = TextHorizontalAlignment.Left,
            .TextVerticalAlignment = TextVerticalAlignment.Bottom,
            .DimensionScale = 1,
            .LeaderArrowType = DimensionStyle.ArrowType.None,
            .LeaderArrowLength = TextHeight,
            .Font = New Rhino.DocObjects.Font(FontName)}

        ' Numbering starts at 0, so with "Lbl0" and "Lbl1" taken the loop stops at "Lbl2".
        Dim DimStyle As DimensionStyle = doc.DimStyles.FindName(BaseName & instanceNumber.ToString)
        While DimStyle IsNot Nothing
            instanceNumber += 1
            DimStyle = doc.DimStyles.FindName(BaseName & instanceNumber.ToString)
        End While
        NewDimField.Name = BaseName & instanceNumber.ToString
        doc.DimStyles.Add(NewDimField, False)

        ' The style is read back by name so the caller gets the instance held by the table rather
        ' than the template.
        Return doc.DimStyles.FindName(BaseName & instanceNumber.ToString)

    End Function

    Public Function GetTextEntity(location As Point3d, text As String, doc As RhinoDoc, DimStyle As DimensionStyle) As TextEntity
        ' Places the text on a plane through location with a world-Z normal, unwrapped, with no
        ' rectangle width and no rotation.
        Return TextEntity.Create(text, New Plane(location, Vector3d.ZAxis), DimStyle, False, 0, 0)
    End Function

    Public Sub SetFontName(dimStyle As Rhino.DocObjects.DimensionStyle, doc As RhinoDoc, FontName As String)
        ' The table's style is changed by editing a duplicate and passing it to Modify with the
        ' original Id.
        Dim tempDim As DimensionStyle = dimStyle.Duplicate
        tempDim.Font = New Rhino.DocObjects.Font(FontName)
        doc.DimStyles.Modify(tempDim, dimStyle.Id, True)
    End Sub

    Public Sub SetTextHeight(dimStyle As Rhino.DocObjects.DimensionStyle, doc As RhinoDoc, TextHeight As Double)
        ' Same duplicate-and-Modify pattern as SetFontName, changing only the text height.
        Dim tempDim As DimensionStyle = dimStyle.Duplicate
        tempDim.TextHeight = TextHeight
        doc.DimStyles.Modify(tempDim, dimStyle.Id, True)
    End Sub

    Public Function GetWidth(text_entity As TextEntity) As Double
        Return GetTextEntityWidth(text_entity)
    End Function

    Public Function GetCurrentDimStyle(doc As RhinoDoc) As DimensionStyle
        Return doc.DimStyles.Current()
    End Function

    'Private Member to get the width of a text entity bounding box
    Private Function GetTextEntityWidth(ByVal text_entity As TextEntity) As Double
        Dim original_plane As Plane = text_entity.Plane
        text_entity.Plane = Plane.WorldXY

        Dim value As New Box
        text_entity.GetBoundingBox(text_entity.Plane, value)
        value.Transform(Transform.ChangeBasis(original_plane, Plane.WorldXY))
        text_entity.Plane = original_plane

        If Not value.IsValid Then
            Return 0
        End If
        Return Math.Max(value.X.Length, value.Y.Length)
    End Function

    Function GetCurrentFontName(doc As RhinoDoc) As String
        ' Face name of the font in the document's current dimension style.
        Return doc.DimStyles.Current.Font.FaceName
    End Function

    ''' <summary>
    ''' Outlines the text as a closed polyline through the first four box corners, repeating corner
    ''' 0 to close it.
    ''' </summary>
    Function GetTextEntityBoundingCurve(ByRef text_entity As TextEntity) As Rhino.Geometry.PolylineCurve
        Dim Corners() As Point3d = GetBox(text_entity).GetCorners
        Return New Polyline(New Point3dList({Corners(0), Corners(1), Corners(2), Corners(3), Corners(0)})).ToPolylineCurve
    End Function

    Public Function Index(L As Layer) As Integer
        Return L.Index
    End Function

    Public Function FindByFullPath(LT As Rhino.DocObjects.Tables.LayerTable, path As String) As Integer
        ' Returns -1 when no layer has this full path.
        Return LT.FindByFullPath(path, -1)
    End Function

    Public Function FindByFullPath(LT As Rhino.DocObjects.Tables.LayerTable, path As String, notFoundReturnValue As Integer) As Integer
        Return LT.FindByFullPath(path, notFoundReturnValue)
    End Function

#Region "Block/Instance References"
    ''' <summary>
    ''' Looks a block definition up by name in the given document.
    ''' </summary>
    Public Function FindInstanceDef(doc As RhinoDoc, name As String) As InstanceDefinition
        Return doc.InstanceDefinitions.Find(name)
    End Function
#End Region

End Module
