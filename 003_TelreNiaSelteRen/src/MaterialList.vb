Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Rhino
Imports TelreNia
Imports GalleVo.SelteRen.SelteRen_DotNetExtensions

''' <summary>
''' The list is stored as XML in Materials.xml under My.Application.Info.DirectoryPath.
''' AddMaterial, RemoveMaterial and AddDefaultMaterials rewrite that file; the inherited List
''' methods do not.
''' </summary>
<Serializable>
Public Class MaterialList
    Inherits List(Of SelteRenMaterial)

    ''' <summary>
    ''' Specifies the language option for material lookup.
    ''' </summary>
    Public Enum LanguageOption
        ''' <summary>
        ''' The material is stored in English.
        ''' </summary>
        EnglishName

        ''' <summary>
        ''' The material is stored in the local language.
        ''' </summary>
        LocalName

        ''' <summary>
        ''' The material is searched in both English and local language.
        ''' </summary>
        None
    End Enum

    ''' <summary>
    ''' Retrieves a material from the list based on its name.
    ''' </summary>
    ''' <param name="name">The name of the material.</param>
    ''' <param name="Language">The language option for searching the material. Default is <see cref="LanguageOption.None"/>.</param>
    ''' <returns>The <see cref="SelteRenMaterial"/> object matching the specified name, or the first material in the list if no match is found.</returns>
    Public Function GetMaterialByName(name As String, Optional Language As LanguageOption = LanguageOption.None) As SelteRenMaterial
        If Me Is Nothing Then
            Return Nothing
        ElseIf Me.Count = 0 Then
            Return Nothing
        Else
            For Each Mat As SelteRenMaterial In Me
                Select Case Language
                    Case LanguageOption.EnglishName
                        ' Names are compared against the stored, stripped names, so a search
                        ' for "Bi-Metal" matches nothing while "BiMetal" finds the bimetal
                        ' default.
                        If Mat.EnglishName = name Then
                            Return Mat
                        End If
                    Case LanguageOption.LocalName
                        If Mat.LocalName = name Then
                            Return Mat
                        End If
                    Case LanguageOption.None
                        If Mat.EnglishName = name Or Mat.LocalName = name Then
                            Return Mat
                        End If
                End Select
            Next

            ' No match falls back to the first material instead of Nothing, so callers can't
            ' tell a hit from a miss. Nothing comes back only for an empty list.
            Return Me(0)
        End If
    End Function

    ''' <summary>
    ''' Converts the materials list to a list of <see cref="UI.LocalizeStringPair"/> objects.
    ''' </summary>
    ''' <param name="AddOtherMaterial">Specifies whether to add an "Other" material to the list.</param>
    ''' <returns>A list of localized string pairs.</returns>
    Public Function ToLocalizedStringPairs(AddOtherMaterial As Boolean) As List(Of UI.LocalizeStringPair)
        Dim MyList As New List(Of UI.LocalizeStringPair)
        For Each material In Me
            MyList.Add(New UI.LocalizeStringPair(material.EnglishName, material.LocalName))
        Next

        If AddOtherMaterial Then
            ' The "Other" entry exists only in this returned list, never in the stored
            ' materials.
            MyList.Add(New UI.LocalizeStringPair("Other", "Autre"))
        End If

        Return MyList
    End Function

    ''' <summary>
    ''' Converts the materials list to a list of strings.
    ''' </summary>
    ''' <param name="Language">The language option for exporting the material lists. Default is <see cref="LanguageOption.EnglishName"/>.</param>
    ''' <returns>A list of strings representing the materials.</returns>
    Public Function ToListOfString(Optional Language As LanguageOption = LanguageOption.EnglishName) As List(Of String)
        Dim MyList As New List(Of String)
        For Each material In Me
            If Language = LanguageOption.LocalName Then
                MyList.Add(material.LocalName)
            Else
                ' LanguageOption.None is treated like EnglishName here.
                MyList.Add(material.EnglishName)
            End If
        Next

        Return MyList
    End Function

    ''' <summary>
    ''' Adds a new material to the list and optionally overwrites an existing material with the same name.
    ''' </summary>
    ''' <param name="NewMaterial">The new material to add.</param>
    ''' <param name="OverwriteExisting">Specifies whether to overwrite an existing material if it exists.</param>
    Public Sub AddMaterial(NewMaterial As SelteRenMaterial, OverwriteExisting As Boolean)
        ' An existing material is found by its English name, so a new instance with that name
        ' replaces it when OverwriteExisting is set, and is not added otherwise.
        Dim ExistingMaterial As SelteRenMaterial = Me.Find(Function(m) m.EnglishName = NewMaterial.EnglishName)
        If ExistingMaterial Is Nothing Then
            Me.Add(NewMaterial)
        Else
            If OverwriteExisting Then
                ' Supprimer l'élément existant et ajouter le nouvel élément
                Me.Remove(ExistingMaterial)
                ' Removing then adding moves the material to the end of the list.
                Me.Add(NewMaterial)
            End If
        End If

        ' Every call rewrites the whole file, even when nothing changed.
        WriteToFile()
    End Sub

    ''' <summary>
    ''' Adds default materials to the list and writes them to the "Materials.xml" file.
    ''' </summary>
    Public Sub AddDefaultMaterials()
        ' The UI culture follows Rhino's language setting, used as a culture identifier.
        Dim CultureID As Integer = Rhino.ApplicationSettings.AppearanceSettings.LanguageIdentifier
        Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo(CultureID)
        Rhino.RhinoApp.WriteLine("Adding default materials to the ""Materials.xml"" file.")

        ' Ajouter les matériaux par défaut
        Dim steel As New SelteRenMaterial(7850, "Steel", "Acier")
        ' AddMaterial writes the file on each call, so the three defaults cause three writes
        ' before the final one.
        Me.AddMaterial(steel, False)

        Dim aluminum As New SelteRenMaterial(2700, "Aluminium", "Aluminium")
        Me.AddMaterial(aluminum, False)

        Dim bimetal As New SelteRenMaterial(5275, "Bi-Metal", "Bi-Metal")
        Me.AddMaterial(bimetal, False)

        WriteToFile()
    End Sub

    ''' <summary>
    ''' Reads the materials list from the "Materials.xml" file.
    ''' If the file is missing, corrupted, or contains invalid data, default materials will be added.
    ''' </summary>
    Public Sub ReadFromFile()
        ' Clearing first means every failure path below leaves only the defaults, never a mix
        ' with earlier content.
        Me.Clear()
        Dim FullFilePath As String = Path.Combine(My.Application.Info.DirectoryPath, "Materials.xml")
        ' Vérifier si le fichier existe
        If Not File.Exists(FullFilePath) Then
            ' Ajouter les matériaux par défaut
            AddDefaultMaterials()
        Else
            Try
                Dim fileContent As String = File.ReadAllText(FullFilePath, Encoding.UTF8)
                Me.AddRange(fileContent.Deserialize(Of MaterialList)("Impossible to read the data", False, SerializationType.Xml))
            Catch ex As Exception
                ' Ajouter les matériaux par défaut
                AddDefaultMaterials()
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Writes the materials list to the "Materials.xml" file.
    ''' If the file cannot be written, a warning message will be displayed.
    ''' </summary>
    Public Sub WriteToFile()
        Dim FullFilePath As String = My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, "Materials.xml")
        Try
            ' A write failure only shows a message box. The in-memory list keeps the change
            ' and nothing is thrown to the caller.
            File.WriteAllText(FullFilePath, Me.Serialize(SerializationType.Xml), Encoding.UTF8)
        Catch ex As Exception
            ' Si le fichier n'a pas pu être créé
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Removes a material from the list based on its name.   
    ''' </summary>
    ''' <param name="name">The name of the material to remove.</param>
    ''' <param name="Language">The language option determines which language to refer for removing the material. Default is <see cref="LanguageOption.None"/>.</param>
    Public Sub RemoveMaterial(name As String, Optional Language As LanguageOption = LanguageOption.None)
        If Me Is Nothing Then
            Return
        ElseIf Me.Count = 0 Then
            Return
        Else
            For Each Mat As SelteRenMaterial In Me
                Select Case Language
                    Case LanguageOption.EnglishName
                        If Mat.EnglishName = name Then
                            Me.Remove(Mat)
                            ' Exit For is required here, because continuing a For Each after
                            ' Remove throws InvalidOperationException. Only the first match is
                            ' removed.
                            Exit For
                        End If
                    Case LanguageOption.LocalName
                        If Mat.LocalName = name Then
                            Me.Remove(Mat)
                            Exit For
                        End If
                    Case LanguageOption.None
                        If Mat.EnglishName = name Or Mat.LocalName = name Then
                            Me.Remove(Mat)
                            Exit For
                        End If
                End Select
            Next


            ' The file is rewritten even when no material matched.
            WriteToFile()
        End If
    End Sub

End Class

''' <summary>
''' Equality is by reference. Both comparers order by English name then local name, ignoring
''' case.
''' </summary>
<Serializable>
Public Class SelteRenMaterial
    Implements IComparable, IComparer


    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Dim otherMaterial As SelteRenMaterial = TryCast(obj, SelteRenMaterial)
        ' Case-insensitive, by English name, then by local name when the English names are equal.
        Dim MyCompInt As Integer = String.Compare(Me.EnglishName, otherMaterial.EnglishName, True)
        If MyCompInt = 0 Then MyCompInt = String.Compare(Me.LocalName, otherMaterial.LocalName, True)
        Return MyCompInt
    End Function


    Function Compare(a As Object, b As Object) As Integer Implements IComparer.Compare
        Dim t1 As SelteRenMaterial = TryCast(a, SelteRenMaterial)
        Dim t2 As SelteRenMaterial = TryCast(b, SelteRenMaterial)
        ' Compare the two objects
        Dim MyCompInt As Integer = t1.CompareTo(t2)
        If MyCompInt = 0 Then
            Return 0
        ElseIf MyCompInt > 0 Then
            Return 1
        Else
            Return -1
        End If
    End Function


    Public Overrides Function ToString() As String
        Return LocalName
    End Function


    Public Sub New()
        Me.VolumicMassKgM3 = 0
        Dim generatedGuid As Guid = Guid.NewGuid()
        ' The parameterless constructor gives a random 15-character hex name (the GUID without
        ' dashes, first character skipped) and zero density. Unit stays Nothing, so
        ' VolumicMassKgM3WithUnit reads "0 ".
        Me.EnglishName = generatedGuid.ToString.Replace("-", "").Substring(1, 15)
        Me.LocalName = Me.EnglishName
    End Sub


    Private _EnglishName As String
    Private _LocalName As String
    Private _VolumicMassKgM3 As Double
    Private _Unit As String

    ''' <summary>
    ''' Create a new material.
    ''' </summary>
    ''' <param name="VolumicMassKgM3">The volumic mass of the material in kg/m^3</param>
    ''' <param name="EnglishName">The english name of the material.</param>
    ''' <param name="LocalName">The local name of the material.</param>
    Public Sub New(VolumicMassKgM3 As Double, EnglishName As String, Optional LocalName As String = "")
        Me.EnglishName = EnglishName
        ' The empty check runs on the raw value, so a local name made only of stripped
        ' characters, such as "---", ends up empty instead of copying the English name.
        If LocalName = "" Then
            Me.LocalName = EnglishName
        Else
            Me.LocalName = LocalName
        End If


        Me.VolumicMassKgM3 = VolumicMassKgM3
        Unit = "kg/m3"
    End Sub

    ''' <summary>
    ''' The english name of the material. It cannot contains special characters.
    ''' </summary>
    Public Property EnglishName() As String
        Set(value As String)
            _EnglishName = value
            ' Everything outside ASCII letters and digits is dropped, including accents and
            ' spaces: "Bi-Metal" is stored as "BiMetal" and "Acier inox" as "Acierinox".
            _EnglishName = Regex.Replace(_EnglishName, "[^a-zA-Z0-9]", "")
        End Set
        Get
            Return _EnglishName
        End Get
    End Property

    ''' <summary>
    ''' The local name of the material. It cannot contains special characters.
    ''' </summary>
    Public Property LocalName() As String
        Set(value As String)
            _LocalName = value
            _LocalName = Regex.Replace(_LocalName, "[^a-zA-Z0-9]", "")
        End Set
        Get
            Return _LocalName
        End Get
    End Property

    ''' <summary>
    ''' The volumic mass of the material in kg/m^3.
    ''' </summary>
    Public Property VolumicMassKgM3() As Double
        Set(value As Double)
            _VolumicMassKgM3 = value
        End Set
        Get
            Return _VolumicMassKgM3
        End Get
    End Property

    ''' <summary>
    ''' Should always be kg/m3 except if you developp a solution for bigger structure.
    ''' </summary>
    Public Property Unit() As String
        Set(value As String)
            _Unit = value
        End Set
        Get
            Return _Unit
        End Get
    End Property

    Public ReadOnly Property VolumicMassKgM3WithUnit As String
        Get
            Return _VolumicMassKgM3.ToString + " " + _Unit
        End Get
    End Property
End Class
