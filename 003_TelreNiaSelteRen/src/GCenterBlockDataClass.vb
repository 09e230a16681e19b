Imports System.Threading
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports GalleVo.SelteRen.SelteRen_DotNetExtensions

''' <summary>
''' Mass and centre of gravity of a block, serialized as XML into the block definition's
''' Description, so all instances of a definition share one value. GLocationBlock is in
''' block-definition coordinates, not world.
''' </summary>
Public Class GCenterBlockDataClass
    Private _GLocationBlock As Point3d
    Private _Mass As Double
    Private _Name As String

    Public Sub New()
        Me.Mass = 0
        Me.GLocationBlock = New Point3d(0, 0, 0)
        ' Zero mass with the "MissingData" name; a zero mass draws the marker red.
        Me.Name = "MissingData"
    End Sub

    ''' <summary>
    ''' Create GBlockData with a name and mass
    ''' </summary>
    Public Sub New(Mass As Double, GLocationBlock As Point3d, Name As String)
        Me.Mass = Mass
        Me.GLocationBlock = GLocationBlock
        Me.Name = Name

    End Sub

    ''' <summary>Gets the familly geometric center where this instance ref is located. </summary>
    Public Property GLocationBlock As Point3d
        Get
            Return _GLocationBlock
        End Get
        Set(value As Point3d)
            _GLocationBlock = value
        End Set
    End Property

    ''' <summary>Gets the familly mass in Kg.</summary>
    Public Property Mass As Double
        Get
            Return _Mass
        End Get
        Set(value As Double)
            _Mass = value
        End Set
    End Property

    ''' <summary>Gets the mass with the unit of the document.</summary>
    Public ReadOnly Property MassWithUnit As String
        Get
            ' The value is rounded to two decimals and always labelled kg, whatever the
            ' document units.
            Return Math.Round(_Mass, 2).ToString + " kg"
        End Get
    End Property

    ''' <summary>
    ''' The name of this parts
    ''' </summary>
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property


    ''' <summary>
    ''' Convert the local GlocationBlock to the world GlocationBlock
    ''' </summary>
    Private Function GetGLocationWorld(InstanceRefObject As RhinoObject) As Point3d
        ' Point3d is a structure, so transforming this copy leaves the stored block-space
        ' location unchanged.
        Dim GLocationWorld = _GLocationBlock
        Dim instRef As InstanceReferenceGeometry = TryCast(InstanceRefObject.Geometry, InstanceReferenceGeometry)
        If instRef Is Nothing Then
            ' For a structure, Return Nothing yields the default point, so a non-instance
            ' object gives the origin, not an error.
            Return Nothing
        Else
            Dim xform As Transform = instRef.Xform
            GLocationWorld.Transform(xform)
            Return GLocationWorld
        End If
    End Function


    Public Overrides Function ToString() As String
        Return Name & ": " & MassWithUnit & "    (" & GLocationBlock.ToString & ")"
    End Function

    ''' <summary>
    ''' Write the Data to the block definition
    ''' </summary>
    ''' <param name="InstanceRefObject">Use this rhino object to write the data.</param>
    Public Sub WriteToGBlockDef(InstanceRefObject As RhinoObject)
        ' Overload resolution picks the RhinoObject version, which checks the object, writes
        ' the definition and refreshes the marker.
        SetGBlockData(InstanceRefObject, Me)
    End Sub




    ''' <summary>
    ''' Read the Block Data internal to the block definition.
    ''' Return a GBlockData class.
    ''' </summary>
    ''' <param name="MyBlockInstDef">Block Definition use to read data.</param>
    ''' <param name="doc">Current document.</param>
    Public Shared Function ReadFromGBlockDef(MyBlockInstDef As InstanceDefinition, doc As RhinoDoc) As GCenterBlockDataClass
        If MyBlockInstDef Is Nothing OrElse MyBlockInstDef.IsDeleted Then Return Nothing

        Try
            Dim GBlockDefDataShadow As GCenterBlockDataClass = MyBlockInstDef.Description.Deserialize(Of GCenterBlockDataClass)("Impossible to read the data", True, SerializationType.Xml)
            ' A new object is built from the deserialized fields. A deleted definition or an
            ' unreadable Description returns Nothing.
            Return New GCenterBlockDataClass(GBlockDefDataShadow.Mass, GBlockDefDataShadow.GLocationBlock, GBlockDefDataShadow.Name)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    Public Shared Sub SetGBlockData(InstDef As InstanceDefinition, GBlockDefData As GCenterBlockDataClass)
        ' The Description is replaced whole, so any other text in it is lost. Unlike the
        ' RhinoObject overload, this one doesn't redraw the G marker, and it always writes to
        ' the active document.
        RhinoDoc.ActiveDoc.InstanceDefinitions.Modify(InstDef.Index, InstDef.Name, GBlockDefData.Serialize(SerializationType.Xml), True)
    End Sub

    ''' <summary>
    ''' M&#233;thode qui permet d'&#233;crire une donn&#233;e de masses et de position dans un blocs. Te sert de la donn&#233;e de position G qui est stock&#233;e dans le GeomDefinitionBlock
    ''' </summary>
    ''' <param name="InstanceRefObject">Element de l'instance du bloc dans le document (Dans le mod&#232;le).</param>
    ''' <param name="GBlockDefData">Donn&#233;es a stocker dans le bloc.</param>
    ''' <returns>Tue si l'op&#233;ration a &#233;t&#233; un succ&#232;s.</returns>
    Public Shared Function SetGBlockData(ByVal InstanceRefObject As RhinoObject, GBlockDefData As GCenterBlockDataClass) As Boolean
        Dim doc As RhinoDoc = RhinoDoc.ActiveDoc
        Dim CultureID As Integer = Rhino.ApplicationSettings.AppearanceSettings.LanguageIdentifier
        ' The UI culture is set from Rhino's language before any warning is written.
        Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo(CultureID)
        If InstanceRefObject Is Nothing Then Return False

        If InstanceRefObject.ObjectType <> ObjectType.InstanceReference Then
            RhinoApp.WriteLine("Warning: Object is not an instance reference and will be ignored")
            Return False
        End If

        Dim instRef As InstanceReferenceGeometry = TryCast(InstanceRefObject.Geometry, InstanceReferenceGeometry)
        If instRef Is Nothing Then Return False
        Dim BlockDef As InstanceDefinition = doc.InstanceDefinitions.Find(instRef.ParentIdefId, True)

        If BlockDef Is Nothing Then
            Return False
        Else
            ' Data goes to the definition, not the instance, so every instance of this block
            ' gets the same mass and block-space centre.
            doc.InstanceDefinitions.Modify(BlockDef.Index, BlockDef.Name, GBlockDefData.Serialize(SerializationType.Xml), True)
            ' The refresh comes after the write because RefreshBlockDef reads the data back
            ' from the Description to place the marker.
            RefreshBlockDef(BlockDef)
            Return True
        End If
    End Function


    ''' <summary>
    ''' Fonction qui permet d'ajouter les blocs de points rouge ou vert au bloc a la place du centre G nouvellement calcul&#233;.
    ''' </summary>
    ''' <param name="MyBlockInstDef">D&#233;finition du bloc &#224; refresh.</param>
    Public Shared Sub RefreshBlockDef(MyBlockInstDef As InstanceDefinition)
        ' A definition with no references is left untouched, since the data is read back
        ' through its first instance.
        If MyBlockInstDef.GetReferences(0).Length = 0 Then Exit Sub

        Dim MyInstObj As RhinoObject = MyBlockInstDef.GetReferences(0)(0)

        Dim MyBlockData As GCenterBlockDataClass = Nothing
        Dim GLocationWorld As New Point3d
        If GetGBlockData(MyInstObj, MyBlockData, GLocationWorld) = False Then
            Exit Sub


        End If
        Dim doc As RhinoDoc = RhinoDoc.ActiveDoc
        Dim MyGeoms As New List(Of GeometryBase)
        Dim MyAttributes As New List(Of ObjectAttributes)

        ' Récupérer les objets existants moins le G Point.
        For i As Integer = 0 To MyBlockInstDef.GetObjects.Length - 1
            Dim MyRhinoObj As RhinoObject = MyBlockInstDef.GetObjects(i)
            If MyRhinoObj Is Nothing Then Continue For
            ' Earlier markers are dropped, so repeated refreshes leave one G point instead of
            ' a growing stack.
            If MyRhinoObj.Name = "GPointDefinition" Or MyRhinoObj.Name = "GBlockAnnotation" Then Continue For
            MyGeoms.Add(MyRhinoObj.Geometry)
            MyAttributes.Add(MyRhinoObj.Attributes)
        Next


        Dim GDataAttributes As New ObjectAttributes With {.ColorSource = ObjectColorSource.ColorFromObject}
        ' Zero and negative masses are shown red; only a positive mass is green.
        If MyBlockData.Mass > 0 Then
            GDataAttributes.ObjectColor = Drawing.Color.Green
        Else
            GDataAttributes.ObjectColor = Drawing.Color.Red
        End If

        GDataAttributes.PlotWeight = -1
        ' The marker takes the layer of the first instance found.
        GDataAttributes.LayerIndex = MyInstObj.Attributes.LayerIndex
        ' The point is added in block coordinates because definition geometry lives in block
        ' space; each instance's transform then places it in the world.
        Dim MyNewGPointG As New Point(MyBlockData.GLocationBlock)
        MyGeoms.Add(MyNewGPointG)
        GDataAttributes.Name = "GPointDefinition"
        MyAttributes.Add(GDataAttributes)


        doc.InstanceDefinitions.ModifyGeometry(MyBlockInstDef.Index, MyGeoms, MyAttributes)
        doc.Views.Redraw()

    End Sub

    Public Shared Function SetGBlockData(ByRef InstanceRefObject As RhinoObject, Mass As Double, GLocationWorld As Point3d, Name As String) As Boolean
        ' Calculer la localisation du bloc par rapport à l'objet instance.

        Dim GLocationBlock = GLocationWorld
        Dim instRef As InstanceReferenceGeometry = TryCast(InstanceRefObject.Geometry, InstanceReferenceGeometry)
        If instRef Is Nothing Then
            Return False
        Else
            Dim xform As Transform = instRef.Xform
            ' The inverse of the instance transform maps world to block space. For an instance
            ' moved by (10,0,0), a world G of (12,3,0) is stored as (2,3,0).
            xform.TryGetInverse(xform)
            GLocationBlock.Transform(xform)

            ' Only this instance's transform is used. Other instances of the block place the
            ' same block-space point through their own transforms.
            Return SetGBlockData(InstanceRefObject, New GCenterBlockDataClass(Mass, GLocationBlock, Name))
        End If

    End Function

    Public Shared Function GetGBlockData(InstanceRefObject As RhinoObject, Optional ByRef data As GCenterBlockDataClass = Nothing, Optional ByRef GBlockLocationWorld As Point3d = Nothing) As Boolean
        Dim CultureID As Integer = Rhino.ApplicationSettings.AppearanceSettings.LanguageIdentifier
        Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo(CultureID)
        Dim doc As RhinoDoc = RhinoDoc.ActiveDoc
        ' Outputs are reset first, so on every False path data is Nothing and the location is
        ' the origin.
        data = Nothing
        GBlockLocationWorld = New Point3d
        If InstanceRefObject Is Nothing Then Return False

        If InstanceRefObject.ObjectType <> ObjectType.InstanceReference Then
            RhinoApp.WriteLine("Warning: Object is not an instance reference and will be ignored")
            Return False
        End If

        Dim instRef As InstanceReferenceGeometry = TryCast(InstanceRefObject.Geometry, InstanceReferenceGeometry)
        If instRef Is Nothing Then Return False
        Dim BlockDef As InstanceDefinition = doc.InstanceDefinitions.Find(instRef.ParentIdefId, True)

        If BlockDef Is Nothing Then
            Return False
        Else

            Try
                data = BlockDef.Description.Deserialize(Of GCenterBlockDataClass)("Impossible to read the data", True, SerializationType.Xml)
                ' The world location depends on the instance passed, so two instances of one
                ' block return the same data with different world points.
                GBlockLocationWorld = data.GetGLocationWorld(InstanceRefObject)
                Return True
            Catch ex As Exception
                data = Nothing
                GBlockLocationWorld = New Point3d
                Return False
            End Try

        End If
    End Function


    ''' <summary>
    ''' This method retrieves the mass of a specific family from the block definition. 
    ''' </summary>
    ''' <param name="MyBlockInstDef">The block definition object.</param>
    ''' <param name="GroupName">The name of the family.</param>
    ''' <param name="GroupMass">The mass of the family.</param>
    ''' <param name="UnitaryMass">The mass of each instance in the family.</param>
    ''' <param name="Qty">The number of instances within the family.</param>
    Public Shared Function GetGblockDefinitionGroupedData(ByVal MyBlockInstDef As InstanceDefinition, Optional ByRef GroupName As String = "", Optional ByRef GroupMass As Double = 0, Optional ByRef G As Point3d = Nothing, Optional ByRef UnitaryMass As Double = 0, Optional ByRef Qty As Integer = 0, Optional ByRef GroupGInertiaWorld As Point3d = Nothing, Optional UseLayerFilter As Boolean = False, Optional LayerIndex As Integer = -1) As Boolean
        Qty = 0
        UnitaryMass = 0
        GroupName = ""
        G = Nothing
        GroupGInertiaWorld = New Point3d(0, 0, 0)
        GroupMass = 0

        Dim doc As RhinoDoc = RhinoDoc.ActiveDoc
        ' handle the block data            
        If MyBlockInstDef Is Nothing Then
            Return False
        Else
            ' Get All the instances
            Dim Gx As Double = 0
            Dim Gy As Double = 0
            Dim Gz As Double = 0
            Dim IsSucceed As Boolean = True

            For Each instRef As InstanceObject In MyBlockInstDef.GetReferences(0)
                ' Only model-space instances count, and with UseLayerFilter only those on
                ' LayerIndex.
                If instRef.Attributes.Space = ActiveSpace.ModelSpace Then

                    If Not UseLayerFilter OrElse instRef.Attributes.LayerIndex = LayerIndex Then

                        Qty += 1
                        Dim GBlockDefData As GCenterBlockDataClass = Nothing
                        Dim MyGlocationBlock = New Point3d
                        IsSucceed = GetGBlockData(instRef, GBlockDefData, MyGlocationBlock)

                        If IsSucceed Then
                            ' Information relative au G. 
                            If UseLayerFilter Then
                                ' With the layer filter, the group name is prefixed by the
                                ' layer's short name and " // ".
                                GroupName = LayerInfos.GetLayerInfos(doc.Layers(LayerIndex), Nothing).ShortName & " // " & GBlockDefData.Name
                            Else
                                GroupName = GBlockDefData.Name
                            End If


                            ' Name and unit mass come from the last readable instance. All
                            ' instances share the definition, so they carry the same values.
                            UnitaryMass = GBlockDefData.Mass
                            Gx += MyGlocationBlock.X
                            Gy += MyGlocationBlock.Y
                            Gz += MyGlocationBlock.Z
                        End If
                    End If
                End If
            Next

            If Qty = 0 Or IsSucceed = False Then
                Return False
            Else


                ' Every instance carries the same mass, so 3 instances of 12.5 kg give 37.5
                ' kg. The centre below is a plain mean: instances at (0,0,0) and (4,2,0) give
                ' G (2,1,0).
                GroupMass = UnitaryMass * Qty

                ' Calculer le centre en ajoutant toutes les coordonnées puis divisant par le nombre d'éléments
                G = New Point3d(Gx / Qty, Gy / Qty, Gz / Qty)

                ' 2 - Ajouter les masses en prenant en compte leur inertie.
                For Each instRef As InstanceObject In MyBlockInstDef.GetReferences(0)

                    If instRef.Attributes.Space = ActiveSpace.ModelSpace Then
                        If Not UseLayerFilter OrElse instRef.Attributes.LayerIndex = LayerIndex Then

                            Dim NewGBlockLocationWorld = New Point3d

                            If Not GetGBlockData(instRef, Nothing, NewGBlockLocationWorld) Then
                                ' A failure in this second pass returns False with GroupMass
                                ' and G already set.
                                Return False
                            Else

                                ' Each component sums squared distances to the axis through G
                                ' parallel to X, Y or Z, with no mass factor; multiply by
                                ' UnitaryMass for point-mass inertia in kg times document
                                ' units squared. For points (0,0,0) and (4,2,0) about G
                                ' (2,1,0) the sums are (2, 8, 10).
                                GroupGInertiaWorld.X += (NewGBlockLocationWorld.Y - G.Y) ^ 2 + (NewGBlockLocationWorld.Z - G.Z) ^ 2
                                GroupGInertiaWorld.Y += (NewGBlockLocationWorld.X - G.X) ^ 2 + (NewGBlockLocationWorld.Z - G.Z) ^ 2
                                GroupGInertiaWorld.Z += (NewGBlockLocationWorld.X - G.X) ^ 2 + (NewGBlockLocationWorld.Y - G.Y) ^ 2
                            End If
                        End If
                    End If
                Next

                Return True
            End If
        End If
    End Function


    ''' <summary>
    ''' This method retrieves the geometric inertia of a specific family of common in the block definition. 
    ''' </summary>
    ''' <param name="MyBlockInstRefObj">The InstanceReference object who need to be analyzed.</param>
    ''' <param name="GroupName">Return value of the name of the instance definition.</param>
    ''' <param name="GroupMass">Return the total mass of the group definition.</param>
    ''' <param name="GroupGLocationWorld">Return the World geometric center of the group.</param>
    Public Shared Function GetGblockDefinitionGroupedData(ByVal MyBlockInstRefObj As InstanceReferenceGeometry, Optional ByRef GroupName As String = "", Optional ByRef GroupMass As Double = 0, Optional ByRef GroupGLocationWorld As Point3d = Nothing) As Boolean
        Dim MyBlockInstDef As InstanceDefinition = RhinoFunctions.GetInstanceDef(MyBlockInstRefObj)
        If MyBlockInstDef Is Nothing Then Return False

        ' Only name, total mass and mean world centre come back. Unit mass, quantity and
        ' inertia are discarded, and no layer filter is applied.
        Return GetGblockDefinitionGroupedData(MyBlockInstDef, GroupName, GroupMass, GroupGLocationWorld, 0, 0, Nothing, False, -1)
    End Function



    ''' <summary>
    ''' Cette fonction &#224; pour but de retourn&#233; la liste des blocks qui sont utilis&#233; dans le model space.
    ''' </summary>
    ''' <param name="LayerFilterIndex">L'index de la couche que l'on veux filtrer.</param>
    ''' <returns>Retourne une liste d'InstanceDefinitions</returns>
    Public Shared Function GetModelUsedBlockDefsByLayer(LayerFilterIndex As Integer) As List(Of InstanceDefinition)
        Dim UsedBlockDefs As New List(Of InstanceDefinition)
        For Each MyBlockInstDef In RhinoDoc.ActiveDoc.InstanceDefinitions
            If MyBlockInstDef.InUse(0) Then
                For Each instRef As InstanceObject In MyBlockInstDef.GetReferences(0)
                    If instRef.Attributes.Space = ActiveSpace.ModelSpace Then
                        If instRef.Attributes.LayerIndex = LayerFilterIndex Then
                            UsedBlockDefs.Add(MyBlockInstDef)
                            ' Exit For keeps each definition in the list at most once, however
                            ' many of its instances sit on the layer.
                            Exit For
                        End If
                    End If
                Next
            End If
        Next
        Return UsedBlockDefs
    End Function


End Class
