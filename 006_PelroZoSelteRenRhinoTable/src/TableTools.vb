' Reads a CSV or Excel (.xls/.xlsx) file into a rectangular string array, then hands it to
' ValsaRix.DatasetConverters.ToDataTable as a DataTable. ReadTableFile picks the path by file
' extension. Excel files go through ReadExcelWorkbook, then SelectSheetFromWorkBook, then
' ReadExcelSheet, while CSV files go through ReadCSVFile. Empty or missing cells become a single
' space, and the Excel scan stops after 200 rows and 200 columns. Failures show a message box and
' return Nothing, and the sheet index is passed by reference so a caller can reuse the user's
' sheet choice on later calls.
Imports Csv
Imports NPOI.SS.UserModel
Imports NPOI.SS.UserModel.Extensions
Imports NPOI.XSSF.UserModel
Imports NPOI.HSSF.UserModel


Public Class TableTools
    Public Shared Function GetWindowsFontNames() As Generic.List(Of String)
        ' Lists the names of the installed font families through System.Drawing.
        Return System.Drawing.FontFamily.Families.Select(Function(f) f.Name).ToList
    End Function

#Region "reading excel file, converting to datatable"
    Public Shared Function ReadCSVFile(FilePath As String, Optional separator As String = ";", Optional ShowUISeparator As Boolean = True) As String(,)
        '' reading
        Dim opt As New CsvOptions With {
            .ReturnEmptyForMissingColumn = True,
            .HeaderMode = HeaderMode.HeaderAbsent,
            .Separator = separator
        }
        ' opt.Separator is passed as the last, by-reference argument, so VB copies whatever the
        ' user confirms back into the options before parsing starts.
        If ShowUISeparator Then
            Rhino.UI.Dialogs.ShowEditBox("Separator", "Please confirm the csv separator", opt.Separator, False, opt.Separator)
        End If

        Dim rows As New List(Of ICsvLine)
        ' The file is opened read-only, and AddRange enumerates every parsed line inside the Using
        ' block, so the stream is still open while the reader consumes it.
        Using streamReader As System.IO.Stream = New System.IO.FileStream(FilePath, IO.FileMode.Open, IO.FileAccess.Read)
            rows.AddRange(CsvReader.ReadFromStream(streamReader, opt))
        End Using
        '' writing
        ' An empty file gives no table.
        If rows.Count = 0 Then Return Nothing
        ' HeaderAbsent keeps the first line as data, and the array width is taken from that first
        ' line's column count.
        Dim ans(rows.Count - 1, rows(0).ColumnCount - 1) As String
        For i = 0 To rows.Count - 1
            For j = 0 To rows(i).ColumnCount - 1
                ans(i, j) = If(rows(i)(j), " ")
                ' Null and empty fields both become " ", so "a;;b" yields the cells "a", " ", "b".
                If ans(i, j) = "" Then ans(i, j) = " "
            Next
        Next
        Return ans
    End Function

    ''' <summary>
    ''' The row index of the last row with any filled cell, scanning at most MaxLength + 1 rows. It
    ''' returns 0 both when only row 0 is filled and when nothing is.
    ''' </summary>
    Private Shared Function GetActualLastRowNum(sheet As ISheet, Optional MaxLength As Integer = 200) As Integer
        Dim ans As Integer = 0
        Dim EmptyRow As Boolean

        ' The bound is inclusive, so at most MaxLength + 1 rows are scanned. Returns the index of
        ' the last filled row, or 0 when none is found.
        For i = 0 To Math.Min(sheet.LastRowNum, MaxLength)
            Dim NPOIRow As IRow = sheet.GetRow(i)
            If NPOIRow IsNot Nothing Then
                EmptyRow = True
                ' Cells holds only the cells the row defines, so j indexes that collection rather
                ' than the sheet column.
                For j As Integer = 0 To Math.Min(NPOIRow.Cells.Count - 1, MaxLength)
                    ' Any cell whose type is not Blank marks the row as filled, including a string
                    ' cell holding only whitespace. If row 4 has text and row 5 has only
                    ' blank-formatted cells, the result is 4.
                    If NPOIRow.Cells(j).CellType <> CellType.Blank OrElse NPOIRow.Cells(j).CellType = CellType.String AndAlso Not String.IsNullOrWhiteSpace(NPOIRow.Cells(j).StringCellValue) Then
                        EmptyRow = False
                    End If
                Next

                If Not EmptyRow Then ans = i
            End If
        Next
        Return ans
    End Function
    ''' <summary>
    ''' LastCellNum is one past the last cell index, so the result is a column count, capped at
    ''' MaxLength. ReadExcelSheet uses it as an exclusive bound. A row that throws is skipped.
    ''' </summary>
    Private Shared Function GetActualLastColumnNum(sheet As ISheet, Optional MaxLength As Integer = 200) As Integer
        Dim ans As Integer = 0
        For i = 0 To GetActualLastRowNum(sheet, 200)
            Try
                Dim NPOIRow As IRow = sheet.GetRow(i)
                If NPOIRow IsNot Nothing AndAlso ans < NPOIRow.LastCellNum Then ans = sheet.GetRow(i).LastCellNum
            Catch ex As Exception
            End Try
        Next
        Return Math.Min(ans, MaxLength)
    End Function
    ''' <summary>
    ''' The first pass finds the highest column index holding a string, a number or an evaluable
    ''' formula, and the second pass copies cells up to that column.
    ''' </summary>
    Public Shared Function ReadExcelSheet(sheet As ISheet) As String(,)
        If sheet Is Nothing Then Return Nothing
        Dim LastColNum As Integer = GetActualLastColumnNum(sheet, 200)
        Dim LastFilledColumn As Integer = 0

        For i = 0 To GetActualLastRowNum(sheet)
            Dim row As IRow = sheet.GetRow(i)
            If row IsNot Nothing Then
                For j As Integer = 0 To LastColNum - 1
                    Dim cel As ICell = row.GetCell(j)
                    If cel IsNot Nothing Then
                        Select Case cel.CellType
                            Case CellType.String
                                If cel.StringCellValue <> "" AndAlso j > LastFilledColumn Then LastFilledColumn = j
                            Case CellType.Numeric
                                ' A number's ToString is never empty, so any numeric cell counts
                                ' as filled.
                                If cel.NumericCellValue.ToString <> "" AndAlso j > LastFilledColumn Then LastFilledColumn = j
                            Case CellType.Formula
                                ' The formula is evaluated first so its cached result can be read.
                                ' NumericCellValue throws on a text result, which falls through to
                                ' the string read.
                                sheet.Workbook.GetCreationHelper().CreateFormulaEvaluator().EvaluateFormulaCell(cel)
                                Try
                                    If cel.NumericCellValue.ToString <> "" AndAlso j > LastFilledColumn Then LastFilledColumn = j
                                Catch ex As Exception
                                    Try
                                        If cel.StringCellValue <> "" AndAlso j > LastFilledColumn Then LastFilledColumn = j
                                    Catch ex2 As Exception

                                    End Try
                                End Try
                        End Select
                    End If
                Next
            End If
        Next


        Dim LastRow As Integer = GetActualLastRowNum(sheet)
        Dim LastCol As Integer = LastFilledColumn
        ' Both indexes must be at least 1, so a sheet whose data sits in a single row or a single
        ' column, such as A1:A10 (LastCol 0), is rejected.
        If LastRow <= 0 OrElse LastCol <= 0 Then
            MsgBox("RowNum <= 0 or ColNum <= 0", MsgBoxStyle.Exclamation, "Table plugin Error: ReadExcelFile()")
            Return Nothing
        End If
        ' VB array bounds are inclusive, so the table is (LastRow + 1) by (LastCol + 1).
        Dim ans(LastRow, LastCol) As String
        For Row = 0 To GetActualLastRowNum(sheet)
            For Col = 0 To LastFilledColumn
                Dim TempRow As IRow = sheet.GetRow(Row)
                If TempRow IsNot Nothing Then
                    Dim tempCell As ICell = TempRow.GetCell(Col)
                    If tempCell IsNot Nothing Then
                        Select Case tempCell.CellType
                            Case CellType.String
                                ans(Row, Col) = tempCell.StringCellValue
                            Case CellType.Numeric
                                ans(Row, Col) = tempCell.NumericCellValue.ToString
                            Case CellType.Formula
                                sheet.Workbook.GetCreationHelper().CreateFormulaEvaluator().EvaluateFormulaCell(tempCell)
                                Try
                                    Try
                                        ' The Double is converted implicitly to String. A text
                                        ' result throws and is read as a string instead.
                                        ans(Row, Col) = tempCell.NumericCellValue
                                    Catch ex As Exception
                                        ans(Row, Col) = tempCell.StringCellValue
                                    End Try
                                Catch ex As Exception
                                    ' "!!!!" marks a formula cell whose result could be read
                                    ' neither as a number nor as text.
                                    ans(Row, Col) = "!!!!"
                                End Try
                            Case CellType.Blank
                                ans(Row, Col) = " "
                            Case Else
                                ' Other cell types, such as Boolean or Error, are written as
                                ' "!!!".
                                ans(Row, Col) = "!!!"
                        End Select
                    Else
                        ans(Row, Col) = " "
                    End If

                Else
                    ans(Row, Col) = " "
                End If
            Next
        Next
        Return ans
    End Function

    ''' <summary>
    ''' read a file containing table (csv, excel with multiple sheets)
    ''' </summary>
    ''' <param name="SpreadSheetIndex">[in-out] index of spreadsheet if it's an excel file, if input -1 show user interface and returns your answer</param>
    Public Shared Function ReadTableFile(Path As String, Optional Csv_Separator As String = ";", Optional Csv_ShowUISeparator As Boolean = True, Optional ByRef SpreadSheetIndex As Integer = -1) As DataTable
        ' A missing file, or an extension other than .xlsx, .xls or .csv, gives Nothing.
        If Not My.Computer.FileSystem.FileExists(Path) Then Return Nothing
        If (String.Equals(My.Computer.FileSystem.GetFileInfo(Path).Extension, ".XLSX", StringComparison.InvariantCultureIgnoreCase) OrElse
            String.Equals(My.Computer.FileSystem.GetFileInfo(Path).Extension, ".XLS", StringComparison.InvariantCultureIgnoreCase)) Then
            ' SpreadSheetIndex is forwarded by reference, so a sheet picked in the dialog is
            ' returned to the caller.
            Dim WorkSheet As ISheet = SelectSheetFromWorkBook(ReadExcelWorkbook(Path), SpreadSheetIndex)
            If WorkSheet Is Nothing Then Return Nothing
            Return ValsaRix.DatasetConverters.ToDataTable(ReadExcelSheet(WorkSheet), WorkSheet.SheetName)
        End If
        If (String.Equals(My.Computer.FileSystem.GetFileInfo(Path).Extension, ".csv", StringComparison.InvariantCultureIgnoreCase)) Then
            Return ValsaRix.DatasetConverters.ToDataTable(ReadCSVFile(Path, Csv_Separator, Csv_ShowUISeparator), "Table")
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds an XSSF workbook for .xlsx and an HSSF workbook for .xls. Any exception while opening
    ''' or parsing is shown to the user and yields Nothing.
    ''' </summary>
    Public Shared Function ReadExcelWorkbook(Path As String) As IWorkbook
        Dim workbook As IWorkbook
        Try
            Using streamReader As System.IO.Stream = New System.IO.FileStream(Path, IO.FileMode.Open, IO.FileAccess.Read)
                If String.Equals(My.Computer.FileSystem.GetFileInfo(Path).Extension, ".XLSX", StringComparison.InvariantCultureIgnoreCase) Then
                    workbook = New XSSFWorkbook(streamReader)
                ElseIf String.Equals(My.Computer.FileSystem.GetFileInfo(Path).Extension, ".XLS", StringComparison.InvariantCultureIgnoreCase) Then
                    workbook = New HSSFWorkbook(streamReader)
                Else
                    MsgBox("Not an excel file", MsgBoxStyle.Exclamation, "MSW ExT Error: ReadExcelFile()")
                    Return Nothing
                End If
            End Using
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "MSW ExT Error: ReadExcelFile()")
            Return Nothing
        End Try
        Return workbook
    End Function
    Private Shared Function SelectSheetFromWorkBook(WorkBook As IWorkbook, Optional ByRef SpreadSheetIndex As Integer = -1) As ISheet
        If WorkBook Is Nothing Then Return Nothing
        Dim NPOIsheet As ISheet = Nothing
        ' With exactly one sheet, the active sheet is used and the index and dialog are ignored.
        If WorkBook.NumberOfSheets = 1 Then NPOIsheet = WorkBook.GetSheet(WorkBook.GetSheetName(WorkBook.ActiveSheetIndex))
        If WorkBook.NumberOfSheets <= 0 Then
            MsgBox("No valid sheet in Excel file", MsgBoxStyle.Exclamation, "MSW ExT Error: ReadExcelFile()")
            Return Nothing
        End If
        If WorkBook.NumberOfSheets > 1 Then
            Try
                ' An index of -1 or one out of range throws, and the exception is swallowed, which
                ' leaves NPOIsheet empty and opens the selection list below.
                NPOIsheet = WorkBook.GetSheetAt(SpreadSheetIndex)
            Catch ex As Exception

            End Try
            If NPOIsheet Is Nothing Then
                Dim SheetNames As New List(Of String)
                For i = 0 To WorkBook.NumberOfSheets - 1
                    SheetNames.Add(WorkBook.GetSheetAt(i).SheetName)
                Next
                If SheetNames.Count > 0 Then
                    Dim SelectedName As String = Rhino.UI.Dialogs.ShowListBox("Please select the sheet", "", SheetNames, SheetNames.Item(0))
                    ' A cancelled or empty choice falls back to the first sheet.
                    If String.IsNullOrEmpty(SelectedName) Then SelectedName = SheetNames(0)
                    If Not String.IsNullOrEmpty(SelectedName) Then
                        NPOIsheet = WorkBook.GetSheet(SelectedName)
                        ' The chosen sheet's index is written back so the next call can skip the
                        ' dialog.
                        SpreadSheetIndex = WorkBook.GetSheetIndex(SelectedName)
                    End If
                End If


            End If
        End If
        ' LastRowNum below 1 means at most row 0 exists, so a sheet with only a header-like first
        ' row counts as empty.
        If NPOIsheet.LastRowNum < 1 Then
            MsgBox("The selected sheet is empty", MsgBoxStyle.Exclamation, "MSW ExT Error: ReadExcelFile()")
            Return Nothing
        End If

        Return NPOIsheet
    End Function
#End Region


End Class
