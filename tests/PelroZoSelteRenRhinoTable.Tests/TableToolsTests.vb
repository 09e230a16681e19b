''' <summary>
''' TableTools reads .csv, .xlsx and .xls files into a DataTable and lists the font names.
''' The files are written here with NPOI.
''' </summary>
Public Class TableToolsTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test writes into its own temporary folder,
    ''' and Dispose deletes it.
    ''' </summary>
    Private ReadOnly dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "table006_" & Guid.NewGuid.ToString("N"))).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    Private Function Save(wb As IWorkbook, name As String) As String
        Dim p = Path.Combine(dir, name)
        Using fs As New FileStream(p, FileMode.Create)
            wb.Write(fs)
        End Using
        Return p
    End Function

    ''' <summary>Writes rows of strings, numbers and "=" formulas; Nothing leaves the row or cell out.</summary>
    Private Shared Sub Fill(sheet As ISheet, ParamArray rows As Object()())
        ' An entry's position is its row or column index, so a skipped Nothing leaves a real gap.
        ' A Double gives a numeric cell, "=" a formula without the sign, and "" a created but
        ' blank cell.
        For i = 0 To rows.Length - 1
            If rows(i) Is Nothing Then Continue For
            Dim row = sheet.CreateRow(i)
            For j = 0 To rows(i).Length - 1
                Dim v = rows(i)(j)
                If v Is Nothing Then Continue For
                Dim c = row.CreateCell(j)
                If TypeOf v Is Double Then
                    c.SetCellValue(CDbl(v))
                ElseIf CStr(v).StartsWith("=") Then
                    c.SetCellFormula(CStr(v).Substring(1))
                ElseIf CStr(v) <> "" Then
                    c.SetCellValue(CStr(v))
                End If
            Next
        Next
    End Sub

    Private Shared Function Cells(t As DataTable) As String
        ' Rows are joined by "|" and cells by ";", the form every expected string below uses.
        Return String.Join("|", t.Rows.Cast(Of DataRow).Select(Function(r) String.Join(";", r.ItemArray)))
    End Function

    <Fact>
    Public Sub ReadTableFile_Csv_SeparatorConfirmedAndEmptyFieldsAsSpace()
        Dim p = Path.Combine(dir, "t.csv")
        File.WriteAllText(p, "Name,,Qty" & vbLf & "Bolt,M6,4" & vbLf)
        ' The "," line answers the separator question, replacing the ";" offered.
        Console.SetIn(New StringReader("," & vbLf))
        Dim t = TableTools.ReadTableFile(p, ";", True)
        Assert.Equal("Table", t.TableName)
        ' The empty middle header comes back as " ", and a .csv table is named Table.
        Assert.Equal("Name; ;Qty|Bolt;M6;4", Cells(t))

        File.WriteAllText(p, "")
        ' An empty file gives Nothing; False asks nothing, so no input is needed.
        Assert.Null(TableTools.ReadTableFile(p, ";", False))
    End Sub

    <Fact>
    Public Sub ReadTableFile_Xlsx_NumbersUnevaluatedFormulasAndTrailingEmptyColumnsDropped()
        Dim wb As New XSSFWorkbook()
        Dim sh = wb.CreateSheet("Parts")
        ' Bolt's Qty is 4, so B2*2.5 reads 10 and A3&"s" reads Nuts. The empty fourth column and
        ' the blank cell at E1 add no column.
        Fill(sh, {"Name", "Qty", "Total", ""}, {"Bolt", 4.0, "=B2*2.5", ""}, {"Nut", Nothing, "=A3&""s"""})
        sh.GetRow(0).CreateCell(4) ' a blank cell further right
        Dim index = -1
        Dim t = TableTools.ReadTableFile(Save(wb, "t.xlsx"), SpreadSheetIndex:=index)
        ' The table takes the sheet's name.
        Assert.Equal("Parts", t.TableName)
        Assert.Equal("Name;Qty;Total|Bolt;4;10|Nut; ;Nuts", Cells(t))
    End Sub

    <Fact>
    Public Sub ReadTableFile_Xls()
        Dim wb As New HSSFWorkbook()
        ' The last row has four cells, so the header row is padded with " " to four columns;
        ' 20.5*2 reads 41.
        Fill(wb.CreateSheet("Old"), {"a", "b"}, {"c", 20.5, "=B2*2", "wide last row"})
        Dim t = TableTools.ReadTableFile(Save(wb, "t.xls"))
        Assert.Equal("Old", t.TableName)
        Assert.Equal("a;b; ; |c;20.5;41;wide last row", Cells(t))
    End Sub

    <Fact>
    Public Sub ReadTableFile_EmptyRowInTheMiddle_RowsAfterItKept()
        Dim wb As New XSSFWorkbook()
        Fill(wb.CreateSheet("Gap"), {"a", "b"}, {1.0, 2.0}, {3.0, 4.0}, Nothing, {5.0, 6.0}, {7.0, 8.0})
        ' The missing fourth row comes back as a row of blanks, and reading goes on past it.
        Assert.Equal("a;b|1;2|3;4| ; |5;6|7;8", Cells(TableTools.ReadTableFile(Save(wb, "gap.xlsx"))))
    End Sub

    <Fact>
    Public Sub ReadTableFile_SeveralSheets_AsksUnlessIndexGiven()
        Dim wb As New XSSFWorkbook()
        Fill(wb.CreateSheet("First"), {"a", "b"}, {"c", "d"})
        Fill(wb.CreateSheet("Second"), {"e", "f"}, {"g", "h"})
        Dim p = Save(wb, "two.xlsx")

        ' Two answers are queued: the first picks Second, and the second must still be unread
        ' after the next call.
        Console.SetIn(New StringReader("Second" & vbLf & "Second" & vbLf))
        Dim index = -1
        Dim t = TableTools.ReadTableFile(p, SpreadSheetIndex:=index)
        ' The picked sheet's index is written back, 1 for Second.
        Assert.Equal(1, index)
        Assert.Equal("e;f|g;h", Cells(t))

        index = 0
        ' A given index is used without asking, which the still-unread second answer proves.
        Assert.Equal("First", TableTools.ReadTableFile(p, SpreadSheetIndex:=index).TableName)
        Assert.Equal("Second", Console.In.ReadLine()) ' not asked
    End Sub

    <Fact>
    Public Sub ReadTableFile_MissingFileOrUnknownExtension_GivesNothing()
        Dim p = Path.Combine(dir, "t.txt")
        File.WriteAllText(p, "a;b" & vbLf & "c;d" & vbLf)
        ' A .txt file is not read even though its lines are ;-separated, and a missing file gives
        ' Nothing as well.
        Assert.Null(TableTools.ReadTableFile(p))
        Assert.Null(TableTools.ReadTableFile(Path.Combine(dir, "none.csv")))
    End Sub

    <Fact>
    Public Sub GetWindowsFontNames_ListsInstalledFamilies()
        ' The generic sans-serif family's name must be among the listed names.
        Assert.Contains(New Drawing.FontFamily(Drawing.Text.GenericFontFamilies.SansSerif).Name, TableTools.GetWindowsFontNames())
    End Sub
End Class
