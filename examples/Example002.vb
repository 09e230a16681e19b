''' <summary>
''' 002 ValsaRix: Examples.exe 002 INPUT OUTPUT.xlsx. INPUT holds ;-separated lines, the first one
''' the column names. The table is exported with DatasetConverters.ExportDataSetToExcel2007, then
''' the written file is read back with NPOI_Tools.GetCellStringValue and its cells are printed.
''' </summary>
Module Example002
    Function Run(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: Examples.exe 002 INPUT OUTPUT.xlsx")
            Return 2
        End If
        Dim lines As String() = IO.File.ReadAllLines(args(0)).Where(Function(l) l <> "").ToArray()
        Dim table As New DataTable("Table")
        For Each name In lines(0).Split(";"c)
            table.Columns.Add(name)
        Next
        For Each line In lines.Skip(1)
            table.Rows.Add(line.Split(";"c))
        Next
        Dim data As New DataSet()
        data.Tables.Add(table)
        ValsaRix.DatasetConverters.ExportDataSetToExcel2007(data, False, "", args(1))

        Dim workbook As NPOI.SS.UserModel.IWorkbook
        Using stream = IO.File.OpenRead(args(1))
            workbook = New NPOI.XSSF.UserModel.XSSFWorkbook(stream)
        End Using
        Dim sheet = workbook.GetSheetAt(0)
        Console.WriteLine("{0}: sheet {1}, {2} rows", args(1), sheet.SheetName, sheet.LastRowNum + 1)
        For row = 0 To sheet.LastRowNum
            Dim cells As New List(Of String)
            For col = 0 To table.Columns.Count - 1
                cells.Add(ValsaRix.NPOI_Tools.GetCellStringValue(sheet, row, col))
            Next
            Console.WriteLine(String.Join(" | ", cells))
        Next
        Return 0
    End Function
End Module
