Imports Rhino
Imports Rhino.Commands
Imports Rhino.DocObjects
Imports Rhino.Geometry
Imports Rhino.Input
Imports Rhino.Input.Custom
Imports Rhino.UI
Imports GalleVo.SelteRen
Imports RenvaRel.SelteRen
Imports PelroZo.SelteRen

Partial Public Class TableClass

    Private _Doc As RhinoDoc
    Private Shared _TableDimStyleBaseName As String = "TableDimStyle"
    Public Shared ReadOnly Property TableDimStyleBaseName As String
        Get
            Return _TableDimStyleBaseName
        End Get
    End Property
    Public ReadOnly Property Doc As RhinoDoc
        Get
            Return _Doc
        End Get
    End Property

    Public Sub New(ByVal doc As RhinoDoc)
        _Doc = doc
    End Sub

    ''' <summary>
    ''' Lays out texts and grid lines in world XY with the upper-left corner at the origin, then
    ''' shifts everything so the chosen Corner sits at the origin. Rows run downward, so row Y
    ''' values are negative.
    ''' </summary>
    Public Function ComputeTable(ByVal MyTableData As DataTable, ByVal dimStyle As Rhino.DocObjects.DimensionStyle,
                                 Optional Corner As CornerLocation = CornerLocation.UpperLeft,
                                 Optional TitleRowMode As TitleRowOpt = TitleRowOpt.None) As [ComputedTable]
        ' Without a style there is no text height, so Nothing is returned instead of an empty
        ' table.
        If dimStyle Is Nothing Then Return Nothing

        Dim textHeigth As Double = dimStyle.TextHeight

        'CREATION DE LA TABLE
        Dim _Table As New [ComputedTable](Doc) With {.Texts = New List(Of TextEntity), .Curves = New List(Of Curve), .Corner = Corner, .TitleRowMode = TitleRowMode}


        'CHECK DATATABLE
        If MyTableData Is Nothing Then
            ' A missing DataTable gives an empty table: no texts, no curves, width and height
            ' zero.
            RhinoApp.WriteLine("ComputeTable(): Canceled because the table is empty")
            Return _Table
        End If

        'CHECK TABLENAME
        If String.IsNullOrWhiteSpace(MyTableData.TableName) Then
            ' A title row needs text, so with a blank table name no title row is laid out or
            ' framed.
            TitleRowMode = TitleRowOpt.None
        End If


        'DEFINITION DU POINT DE DEPART 
        'point du coin supérieur gauche
        Dim StartPoint As Point3d = Point3d.Origin
        ' Half a text height of left padding before the first column's text.
        StartPoint.X += textHeigth / 2

        '***  TRAITEMENT DES COLONNES
        'déterminer les dimensions des  _Columns
        'et insérer les textes dans la _Table
        Dim ListColX As Double() = New Double(MyTableData.Columns.Count) {}

        ListColX(0) = 0
        Dim titleWidth As Double = 0

        ' Each column moves the text start by its widest text plus 1.5 text heights, and its right
        ' border sits half a height before the next text start. With height 2 and widest text 10:
        ' text from 1 to 11, border at 13, next column text from 14.
        For Col = 0 To MyTableData.Columns.Count - 1

            'définir largeur de colonne par la longueur de ligne la plus longue
            Dim ColumnWidth As Double = 0

            'insérer les textes de la colonne
            For ligne As Integer = IIf(TitleRowMode = TitleRowOpt.Above, -1, 0) To MyTableData.Rows.Count + IIf(TitleRowMode = TitleRowOpt.Below, 0, -1)
                Dim myTextEntity As TextEntity = Nothing
                'calcul de la position du texte
                StartPoint.Y = -(textHeigth * 1.5 * ligne) - textHeigth * 1.25 - IIf(TitleRowMode = TitleRowOpt.Above, textHeigth * 1.5, 0)

                'si la ligne = -1 ou Rows.Count (TITRE DU TABLEAU)
                If ligne = -1 OrElse ligne = MyTableData.Rows.Count Then
                    ' The title is written once, in the first column, and does not widen that
                    ' column.
                    If Col = 0 Then

                        'Ajouter le Nom du _DataTable si colonne de gauche (Col = 0)
                        myTextEntity = RhinoFunctions.GetTextEntity(StartPoint, MyTableData.TableName, Doc, dimStyle)
                        If myTextEntity IsNot Nothing Then
                            _Table.Texts.Add(myTextEntity)
                            ' The title width keeps one text height of padding. It can only widen
                            ' the table as a whole.
                            titleWidth = RhinoFunctions.GetWidth(myTextEntity) + textHeigth
                        End If


                    End If
                Else
                    '(VALEURS NORMALES DES COLONNES)

                    'creation du textentity
                    myTextEntity = RhinoFunctions.GetTextEntity(StartPoint, If(MyTableData.Rows(ligne)(Col) Is DBNull.Value, " ", MyTableData.Rows(ligne)(Col)), Doc, dimStyle)

                    'calculer la largeur de la ligne
                    Dim TextWith As Double = RhinoFunctions.GetWidth(myTextEntity)

                    'ajout du texte a la table
                    If myTextEntity IsNot Nothing Then _Table.Texts.Add(myTextEntity)

                    'si la largeur de la ligne est plus grande que la largeur de la colonne,  redefinir la largeur de la colonne (ColumnWidth)
                    If TextWith > ColumnWidth Then
                        ' Column width is the widest cell text in the column. The title is not
                        ' counted.
                        ColumnWidth = TextWith
                    End If

                End If

            Next

            'deplacement point de départ vers la prochaine colonne
            StartPoint.X += ColumnWidth + textHeigth + textHeigth / 2


            'stockage des coordonnées x de limites des colonnes dans le tableau ListColX
            ListColX(Col + 1) = StartPoint.X - textHeigth / 2

        Next


        'contrôle si la longueur du titre est plus grande que la longueur de la table
        If ListColX(ListColX.Length - 1) < titleWidth Then
            ' A wider title stretches only the last column, so the right border reaches the end of
            ' the title.
            ListColX(ListColX.Length - 1) = titleWidth
        End If

        'ajout de la largeur de la table a l'object computedTable
        _Table.TableWidth = ListColX(ListColX.Length - 1)


        '*** DESSINER LE CADRE
        'dessiner les lignes horizontales
        Dim StartLine = Point3d.Origin
        ' Horizontal lines span the full width, including any stretch for the title.
        Dim EndLine = New Point3d(_Table.TableWidth, 0, 0)

        'premier ligne horizontale
        _Table.Curves.Add(New LineCurve(StartLine, EndLine))

        'lignes horizontales suivantes
        For indexLigne As Double = 0 To MyTableData.Rows.Count - 1 - CInt(CBool(TitleRowMode))
            ' The loop draws one line per data row, plus one more when a title row is set: CBool
            ' of any mode other than None is True, CInt of True is -1 in VB, and subtracting it
            ' adds one. With height 2 the lines sit at 0, -3, -6, so each text point lies 0.5
            ' above the line below it.
            StartLine.Y = -(textHeigth * 1.5 * indexLigne) - textHeigth / 2 - textHeigth
            EndLine.Y = StartLine.Y
            _Table.Curves.Add(New LineCurve(StartLine, EndLine))
            ' TableHeigth ends as the lowest line's Y. It is negative, or 0 when no line follows
            ' the top one.
            _Table.TableHeigth = StartLine.Y
        Next


        'dessiner les lignes verticales
        Dim StartPointColNR = Point3d.Origin
        Dim EndPointColNr = Point3d.Origin
        ' Vertical lines run from Y 0 down to the lowest line.
        EndPointColNr.Y += _Table.TableHeigth

        For indexCol = 0 To ListColX.Length - 1


            EndPointColNr.X = ListColX(indexCol)
            StartPointColNR.X = ListColX(indexCol)
            Dim StartPointCol = StartPointColNR
            Dim EndPointCol = EndPointColNr

            ' Inner borders stop one row short on the title side, so the title row is open across
            ' the full width. TableHeigth is negative, so adding 1.5 heights raises the lower end.
            If TitleRowMode = TitleRowOpt.Below Then
                EndPointCol.Y += textHeigth * 1.5
            ElseIf TitleRowMode = TitleRowOpt.Above Then
                ' For Above, the upper end is lowered from 0 to -1.5 heights.
                StartPointCol.Y -= textHeigth * 1.5
            End If

            ' The outer left and right borders always keep the full height.
            If indexCol = ListColX.Length - 1 OrElse indexCol = 0 Then
                _Table.Curves.Add(New LineCurve(StartPointColNR, EndPointColNr))
            Else
                _Table.Curves.Add(New LineCurve(StartPointCol, EndPointCol))

            End If
        Next

        '-----------------DEPLACEMENT DU TABLEAU AU BON ENDROIT
        'choix Corner
        Select Case Corner
            ' Shifting left by the width puts the upper-right corner at the origin.
            Case CornerLocation.UpperRight
                'translate vers la gauche d'une longueur correspond a la longueur du tableau 
                For Each crv In _Table.Curves
                    crv.Translate(New Vector3d(-_Table.TableWidth, 0, 0))
                Next
                For Each txtEntity In _Table.Texts
                    txtEntity.Translate(New Vector3d(-_Table.TableWidth, 0, 0))
                Next
            ' TableHeigth is negative, so subtracting it moves the table up and puts the
            ' lower-left corner at the origin.
            Case CornerLocation.LowerLeft

                'translate vers le bas
                For Each crv In _Table.Curves
                    crv.Translate(New Vector3d(0, -_Table.TableHeigth, 0))
                Next
                For Each txtEntity In _Table.Texts
                    txtEntity.Translate(New Vector3d(0, -_Table.TableHeigth, 0))
                Next

            ' Both shifts together put the lower-right corner at the origin.
            Case CornerLocation.LowerRight

                For Each crv In _Table.Curves
                    crv.Translate(New Vector3d(-_Table.TableWidth, 0, 0))
                    crv.Translate(New Vector3d(0, -_Table.TableHeigth, 0))
                Next
                For Each txtEntity In _Table.Texts
                    txtEntity.Translate(New Vector3d(-_Table.TableWidth, 0, 0))
                    txtEntity.Translate(New Vector3d(0, -_Table.TableHeigth, 0))
                Next

        End Select


        Return _Table
    End Function
    ''' <summary>
    ''' Older overload: the first array index is the row, the second the column. There is no title
    ''' row and every vertical line keeps full height.
    ''' </summary>
    <Obsolete("This version is obsolete. Use Datatable as input instead")>
    Public Function ComputeTable(ByVal myArray(,) As String, ByVal dimStyle As DocObjects.DimensionStyle, Optional ByVal Corner As CornerLocation = CornerLocation.UpperLeft) As ComputedTable

        If dimStyle Is Nothing Then Return Nothing
        Dim textheigth As Double = dimStyle.TextHeight

        Dim _Table As New [ComputedTable](Doc) With {.Texts = New List(Of TextEntity), .Curves = New List(Of Curve), .Corner = Corner}
        Dim StartPoint As New Point3d(0, 0, 0)

        If myArray Is Nothing Then
            RhinoApp.WriteLine("ComputeTable(): Canceled because the table is empty")
            Return _Table
        End If

        '*** DESSINER TEXTE
        'déterminer les dimensions des _Columns
        'insérer les textes dans la _Table


        Dim TextPoint As Point3d = StartPoint
        TextPoint.X += textheigth / 2
        ' Same border layout as the DataTable overload: entry 0 is the left border, the last entry
        ' the right border.
        Dim ListColX As Double() = New Double(myArray.GetLength(1)) {}

        ListColX(0) = StartPoint.X
        For Col = 0 To myArray.GetLength(1) - 1

            'définir largeur de colonne par la longueur la plus longue
            Dim Largeur As Double = 0
            For ligne = 0 To myArray.GetLength(0) - 1
                ' Null cells are replaced with a space in the passed array itself, so the caller's
                ' array changes.
                If myArray(ligne, Col) Is Nothing Then myArray(ligne, Col) = " "

                'calcul de la position du texte
                TextPoint.Y = StartPoint.Y - textheigth * 1.5 * ligne - textheigth * 1.25
                Dim myTextEntity = RhinoFunctions.GetTextEntity(TextPoint, myArray(ligne, Col), Doc, dimStyle)
                Dim TextWith As Double = RhinoFunctions.GetWidth(myTextEntity)

                'ajout du texte a la table
                If myTextEntity IsNot Nothing Then _Table.Texts.Add(myTextEntity)

                'si la largeur de la ligne est plus grande que la largeur de la colonne, 
                'redefinir la largeur de la colonne
                If TextWith > Largeur Then
                    Largeur = TextWith
                End If

            Next

            'deplacement point de départ vers la prochaine colonne
            TextPoint.X += Largeur + textheigth + textheigth / 2
            'stockage des coordonnées x de limites des colonnes dans le tableau ListColX
            ListColX(Col + 1) = TextPoint.X - textheigth / 2
        Next

        _Table.TableWidth = ListColX(ListColX.Length - 1)

        '*** DESSINER LE CADRE
        Dim StartLine = StartPoint
        Dim EndLine = StartPoint
        EndLine.X += _Table.TableWidth

        'dessiner les lignes horizontales
        'premier ligne horizontale
        _Table.Curves.Add(New LineCurve(StartLine, EndLine))

        'lignes horizontales suivantes
        For indexLigne As Double = 0 To myArray.GetLength(0) - 1
            StartLine.Y = StartPoint.Y - textheigth * 1.5 * indexLigne - textheigth / 2 - textheigth
            EndLine.Y = StartLine.Y
            _Table.Curves.Add(New LineCurve(StartLine, EndLine))
            ' The height is measured from StartPoint and is negative because rows go down.
            _Table.TableHeigth = StartLine.Y - StartPoint.Y
        Next


        'dessiner les lignes verticales
        Dim StartPointColNR = StartPoint
        Dim EndPointColNr = StartPoint
        EndPointColNr.Y += _Table.TableHeigth
        For Each column In ListColX
            EndPointColNr.X = column
            StartPointColNR.X = column
            _Table.Curves.Add(New LineCurve(StartPointColNR, EndPointColNr))
        Next

        '-----------------DEPLACEMENT DU TABLEAU AU BON ENDROIT
        'choix Corner
        Select Case Corner
            Case CornerLocation.UpperRight
                'translate vers la gauche d'une longueur correspond a la longueur du tableau 
                For Each crv In _Table.Curves
                    crv.Translate(New Vector3d(-_Table.TableWidth, 0, 0))
                Next
                For Each txtEntity In _Table.Texts
                    txtEntity.Translate(New Vector3d(-_Table.TableWidth, 0, 0))
                Next
            Case CornerLocation.LowerLeft

                'translate vers le bas
                For Each crv In _Table.Curves
                    crv.Translate(New Vector3d(0, -_Table.TableHeigth, 0))
                Next
                For Each txtEntity In _Table.Texts
                    txtEntity.Translate(New Vector3d(0, -_Table.TableHeigth, 0))
                Next

            Case CornerLocation.LowerRight

                For Each crv In _Table.Curves
                    crv.Translate(New Vector3d(-_Table.TableWidth, 0, 0))
                    crv.Translate(New Vector3d(0, -_Table.TableHeigth, 0))
                Next
                For Each txtEntity In _Table.Texts
                    txtEntity.Translate(New Vector3d(-_Table.TableWidth, 0, 0))
                    txtEntity.Translate(New Vector3d(0, -_Table.TableHeigth, 0))
                Next

        End Select


        Return _Table
    End Function

    ''' <summary>
    ''' Lets the user pick a location while changing font height, font, corner and title row. Each
    ''' change recomputes the table. FontHeight and FontName return the last values chosen,
    ''' rsltTable the table still in world XY, and BasePlane the picked plane.
    ''' </summary>
    Public Shared Function PreviewTable(ByRef FontHeight As Double, ByRef FontName As String, ByVal MyTableData As DataTable, ByVal doc As RhinoDoc, ByRef rsltTable As ComputedTable, ByRef BasePlane As Plane, ByVal TitleRowOpt As TitleRowOpt) As Result


        'create a dimStyle
        Dim dimStyle As Rhino.DocObjects.DimensionStyle = RhinoFunctions.GetUniqueDimStyle(FontHeight, FontName, doc, TableDimStyleBaseName)

        ' The options below edit this dim style in place, so every recompute reads the current
        ' font and height.
        Dim tempTable As New TableClass(doc)

        Dim corner As CornerLocation = CornerLocation.UpperLeft
        Dim titleRow As TableClass.TitleRowOpt = TitleRowOpt
        Dim _Table As ComputedTable = tempTable.ComputeTable(MyTableData, dimStyle, corner, titleRow)

        Dim gltl As New GetTableLocationPreview(_Table, FontName, doc)

        ' The font height cannot go below 0.001.
        Dim OptionFontHeight As New OptionDouble(FontHeight, True, 0.001)
        gltl.AddOptionDouble("FontHeight", OptionFontHeight, "Enter a font height")
        Dim optCorner As Integer = gltl.AddOptionEnumList(Of CornerLocation)("Corner", CornerLocation.UpperLeft)
        Dim optTitle As Integer = gltl.AddOptionEnumList(Of TableClass.TitleRowOpt)("TitleRow", TitleRowOpt)
        Dim optFontName As Integer = gltl.AddOption("Font")

        gltl.SetCommandPrompt("TableLocation")
        ' The picked point is not forced onto the construction plane. The preview projects it onto
        ' that plane instead.
        gltl.ConstrainToConstructionPlane(False)
        Dim res As GetResult

        Do
            res = gltl.Get()

            If (res = GetResult.Option) Then

                If gltl.OptionIndex() = optFontName Then
                    Dim fonts As List(Of String) = TableTools.GetWindowsFontNames()
                    ' A cancelled list gives Nothing, which keeps the current font.
                    FontName = If(Rhino.UI.Dialogs.ShowListBox("TableImport", "Please select a font", fonts, FontName), FontName)
                    TelreNia.SelteRen.RhinoFunctions.SetFontName(dimStyle, doc, FontName)

                ElseIf gltl.OptionIndex() = optCorner Then
                    corner = gltl.GetSelectedEnumValue(Of CornerLocation)

                ElseIf gltl.OptionIndex() = optTitle Then
                    titleRow = gltl.GetSelectedEnumValue(Of TableClass.TitleRowOpt)

                End If


                ' The height is read back after every option, because editing the number option
                ' also returns Option.
                FontHeight = OptionFontHeight.CurrentValue
                RhinoFunctions.SetTextHeight(dimStyle, doc, OptionFontHeight.CurrentValue)
                _Table = tempTable.ComputeTable(MyTableData, dimStyle, corner, titleRow)
                gltl.SetTable(_Table)
                doc.Views.Redraw()
                Continue Do
            End If
            Exit Do
        Loop

        ' Escape or any other result that is not a point cancels.
        If res <> GetResult.Point Then
            Return Result.Cancel
        End If

        If gltl.CommandResult() <> Result.Success Then

            Return gltl.CommandResult()
        End If

        ' The table stays at the origin in world XY. It is placed later using BasePlane.
        rsltTable = gltl.Table
        ' This is the plane set during the last dynamic draw, or WorldXY if none ran.
        BasePlane = gltl.BasePlane
        Return Result.[Success]


    End Function

    ''' <summary>
    ''' Returns the dim style of the first annotation in the block. Other object types are skipped,
    ''' and a block without annotations gives Nothing.
    ''' </summary>
    Public Shared Function GetTableDimStyle(ByVal doc As RhinoDoc, Definition As InstanceDefinition) As DimensionStyle
        Dim tableDimStyle As DimensionStyle = Nothing

        Dim objs As RhinoObject() = Definition.GetObjects()
        For Each obj In objs
            If obj.ObjectType <> ObjectType.Annotation Then Continue For

            Dim annotation = TryCast(obj, AnnotationObjectBase)
            ' An annotation that is not an AnnotationObjectBase ends the search with Nothing.
            If annotation Is Nothing Then Return Nothing

            tableDimStyle = annotation.AnnotationGeometry.DimensionStyle

            If tableDimStyle IsNot Nothing Then Exit For

            ' If the annotation has no style, a table style is built from the current style's
            ' height and font.
            tableDimStyle = RhinoFunctions.GetUniqueDimStyle(RhinoFunctions.GetCurrentDimStyle(doc).TextHeight, RhinoFunctions.GetCurrentDimStyle(doc).Font.FaceName, doc, TableDimStyleBaseName)
            Exit For
        Next
        Return tableDimStyle
    End Function
    ''' <summary>
    ''' A table block keeps its DataTable as XML in the definition description, which Draw writes.
    ''' Any read failure gives False and a Nothing table.
    ''' </summary>
    Public Shared Function GetTableData(ByVal Definition As InstanceDefinition, ByRef TableData As DataTable) As Boolean
        Try
            TableData = SelteRen_DotNetExtensions.Deserialize(Of DataTable)(Definition.Description, "Impossible to read the data", True, SelteRen_DotNetExtensions.SerializationType.Xml)
        Catch ex As Exception
            RhinoApp.WriteLine("Table Error: impossible to read the data")
            TableData = Nothing
        End Try

        Return (TableData IsNot Nothing)
    End Function

End Class
