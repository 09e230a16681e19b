''' <summary>
''' Checks how layer names are parsed into layer infos and how layer options and the material list
''' persist to XML files. A helper adds a layer, optionally under a parent, and parses it with the
''' given regex options. The parsing tests show that material, mass, margin and vertical offset
''' tokens are read and cut from the short name, a bracket holds a surface stiffener, and lineic or
''' surfacic stiffener sections stay in the name. The options file is created with defaults when
''' missing and answers defaults when it cannot be read. The material list writes a default file,
''' then adds, replaces, finds and removes entries by names reduced to letters and digits.
''' </summary>
Public Class LayerAndMaterialTests
    Private Shared Function Info(doc As RhinoDoc, name As String, Optional parent As Integer = -1, Optional options As LayerInfos.LayerOptions_RegexOptions = Nothing) As LayerInfos
        Dim layer As New Layer With {.Name = name}
        ' The parent is linked by its Id, which is what makes FullName read "Hull::Plate".
        If parent >= 0 Then layer.ParentLayerId = doc.Layers(parent).Id
        Return LayerInfos.GetLayerInfos(doc.Layers(doc.Layers.Add(layer)), options)
    End Function

    <Fact>
    Public Sub GetLayerInfos_ReadsEachOption_AndCutsItOutOfTheNames()
        Dim doc = NewDoc()
        Dim hull = doc.Layers.Add(New Layer With {.Name = "Hull"})

        ' The bracket holds the stiffener name Rib, its spacing s=150 and its own material ALU, so
        ' the layer material stays empty. Only ShortNameWithStiffener keeps "[Rib]".
        Dim rib = Info(doc, "Plate [Rib s=150 *ALU*]", hull)
        Assert.True(rib.HasSurfaceImplicitStiffener)
        Assert.Equal({"Rib", "ALU", "Plate", "Hull::Plate", "Plate [Rib]", ""},
                     {rib.SurfaceImplicitStiffenerName, rib.SurfaceImplicitStiffenerMaterial, rib.ShortName, rib.FullName, rib.ShortNameWithStiffener, rib.Material})
        Assert.Equal(150.0, rib.SurfaceImplicitStiffenerFactorS)

        Dim material = Info(doc, "Deck *ALU*")
        Assert.Equal({"ALU", "Deck", "Deck"}, {material.Material, material.ShortName, material.FullName})
        ' Each token is cut from the short name: (13.2) is the mass, %-2.5% a margin (negative
        ' values are read), and |12| the vertical offset.
        Dim mass = Info(doc, "Frame (13.2)")
        Assert.Equal(13.2, mass.Mass)
        Assert.Equal("Frame", mass.ShortName)
        Dim margin = Info(doc, "Skin %-2.5%")
        Assert.Equal(-2.5, margin.Margin)
        Assert.Equal("Skin", margin.ShortName)
        Dim offset = Info(doc, "Post |12|")
        Assert.Equal(12, offset.VerticalOffset)
        Assert.Equal("Post", offset.ShortName)

        ' Stiffener sections stay in the names.
        Dim lineic = Info(doc, "Beam A:50x10 BT20")
        Assert.True(lineic.HasLineicStiffener)
        Assert.True(lineic.IsFoldedLineicStiffener)
        Assert.Equal({50.0, 20.0, 0.0}, {lineic.LineicStiffenerWidth, lineic.LineicStiffenerFoldWidth, lineic.LineicStiffenerSecondaryWidth})
        Assert.Equal({"th.10", "BT20", "Beam A:50x10 BT20"}, {lineic.LineicStiffenerDef, lineic.LineicStiffenerFoldDef, lineic.ShortName})
        ' The mass token is still cut, but "s:80x4" stays in ShortName, giving a width of 80 and
        ' the definition "80x4".
        Dim surfacic = Info(doc, "(13.2) s:80x4")
        Assert.True(surfacic.IsSurfacicStiffener)
        Assert.Equal(80, surfacic.SurfacicStiffenerWidth)
        Assert.Equal({"80x4", "s:80x4"}, {surfacic.SurfacicStiffenerDef, surfacic.ShortName})
        Assert.False(Info(doc, "Plain").IsSurfacicStiffener)
    End Sub

    <Fact>
    Public Sub LayerOptions_SavedAndReadBack_DefaultsWhenMissingOrUnreadable()
        Dim doc = NewDoc()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml")
        Dim defaults As New LayerInfos.LayerOptions_RegexOptions()
        Try
            ' Reading a missing file creates it with the default patterns and returns those.
            Dim created = LayerInfos.LayerOptions_RegexOptions.ReadFromFile(path)
            Assert.True(IO.File.Exists(path))
            Assert.Equal(defaults.MassParameter, created.MassParameter)

            ' A custom pattern with a named Mass group, once saved and reread, turns "<7>" into a
            ' mass of 7.
            created.MassParameter = "<(?<Mass>\d+)>"
            Assert.True(created.SaveToFile(path))
            Dim read = LayerInfos.LayerOptions_RegexOptions.ReadFromFile(path)
            Assert.Equal(7, Info(doc, "Frame <7>", , read).Mass)

            ' While the file is locked exclusively, reading returns the defaults instead of
            ' throwing.
            Using lock As New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
                Assert.Equal(defaults.MassParameter, LayerInfos.LayerOptions_RegexOptions.ReadFromFile(path).MassParameter)
            End Using
            ' Saving into a directory that does not exist returns False.
            Assert.False(created.SaveToFile(IO.Path.Combine(path, "missing", "options.xml")))
        Finally
            IO.File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub MaterialList_DefaultsFile_AddRemoveFind_AndLists()
        ' Beside the part's assembly (the test runner may run it from a shadow copy).
        Dim file = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(MaterialList).Assembly.Location), "Materials.xml")
        IO.File.Delete(file)
        Dim materials As New MaterialList()
        Dim written = WithConsole("", Sub() materials.ReadFromFile())
        Assert.Contains("Adding default materials", written)
        Assert.True(IO.File.Exists(file))
        Assert.Equal({"Steel", "Aluminium", "BiMetal"}, materials.ToListOfString())
        ' Only Steel has a distinct local name; Aluminium and BiMetal read the same in both
        ' languages.
        Assert.Equal({"Acier", "Aluminium", "BiMetal"}, materials.ToListOfString(MaterialList.LanguageOption.LocalName))

        ' Each AddMaterial is saved, as the fresh list read afterwards shows. The second call with
        ' True replaces 7900 with 7950. Adding Steel with False keeps the listed 7850, so the
        ' count is 3 defaults + 1 = 4.
        materials.AddMaterial(New SelteRenMaterial(7900, "Stainless steel", "Acier inox"), False)
        ' A new instance of a listed name replaces it only when asked to.
        materials.AddMaterial(New SelteRenMaterial(7950, "Stainless steel", "Acier inox"), True)
        materials.AddMaterial(New SelteRenMaterial(1, "Steel"), False)
        Dim reread As New MaterialList()
        reread.ReadFromFile()
        Assert.Equal(4, reread.Count)
        ' Names are stored without spaces, so lookups use "Acierinox" and "Stainlesssteel".
        Assert.Equal(7950, reread.GetMaterialByName("Acierinox", MaterialList.LanguageOption.LocalName).VolumicMassKgM3)
        Assert.Equal(7850, reread.GetMaterialByName("Steel").VolumicMassKgM3)
        Assert.Equal(2700, reread.GetMaterialByName("Aluminium").VolumicMassKgM3)
        ' An unknown name gives Steel rather than Nothing.
        Assert.Equal("Steel", reread.GetMaterialByName("Wood").EnglishName)
        ' The removal is saved as well: rereading the first list finds 3 entries.
        reread.RemoveMaterial("Stainlesssteel", MaterialList.LanguageOption.EnglishName)
        materials.ReadFromFile()
        Assert.Equal(3, materials.Count)

        ' With True, a fourth pair, Other/Autre, is appended after the three materials.
        Dim pairs = materials.ToLocalizedStringPairs(True)
        Assert.Equal(4, pairs.Count)
        Assert.Equal({"Steel", "Acier"}, {pairs(0).English, pairs(0).Local})
        Assert.Equal({"Other", "Autre"}, {pairs(3).English, pairs(3).Local})
    End Sub

    <Fact>
    Public Sub SelteRenMaterial_NamesKeepLettersAndDigits_AndCompareByNames()
        ' Only letters and digits are kept: "Bi-Metal 2" becomes "BiMetal2" and "---" becomes
        ' empty. An omitted local name copies the English one.
        Dim bimetal As New SelteRenMaterial(5275, "Bi-Metal 2", "---")
        Assert.Equal({"BiMetal2", ""}, {bimetal.EnglishName, bimetal.LocalName})
        Assert.Equal("Steel", New SelteRenMaterial(7850, "Steel").LocalName)
        ' Both densities are 1, so the order here comes from the names alone: "Ab"/"c" sorts after
        ' "a"/"Bc".
        Assert.True(New SelteRenMaterial(1, "Ab", "c").CompareTo(New SelteRenMaterial(1, "a", "Bc")) > 0)
        Dim steel As New SelteRenMaterial(7850, "Steel", "Acier"), aluminium As New SelteRenMaterial(2700, "Aluminium")
        ' Compare returns exactly 1 or -1 depending on argument order, and CompareTo agrees with
        ' it.
        Assert.Equal(1, steel.Compare(steel, aluminium))
        Assert.Equal(-1, steel.Compare(aluminium, steel))
        Assert.True(steel.CompareTo(aluminium) > 0)
    End Sub
End Class
