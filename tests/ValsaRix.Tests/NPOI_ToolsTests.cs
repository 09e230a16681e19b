/*
 * Exercises the NPOI_Tools helpers against workbooks built in memory, with no files read or
 * written. Most tests start from NewSheet, a fresh XSSF workbook with one sheet, so no state is
 * shared between tests. Each test writes, evaluates or copies cells through the helper, then reads
 * the result back through NPOI to check it. One FillRow case uses an HSSF row so that both
 * workbook formats are covered.
 */
using System.Collections.Generic;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;
using NPOI.XSSF.UserModel;
using Xunit;

namespace ValsaRix.Tests
{
	public class NPOI_ToolsTests
	{
		// A sheet "S" with A1 = 2, B1 = A1*3, C1 = "text", D1 blank, E1 = 1/0 and A2 = "".
		static ISheet NewSheet()
		{
			// S is the workbook's only sheet, so it sits at index 0, which
			// CloneSheet_CopiesRenamesAndHidesOriginal relies on.
			ISheet s = new XSSFWorkbook().CreateSheet("S");
			IRow r = s.CreateRow(0);
			r.CreateCell(0).SetCellValue(2);
			r.CreateCell(1).SetCellFormula("A1*3");
			r.CreateCell(2).SetCellValue("text");
			r.CreateCell(3);
			// 1/0 evaluates to a division error, which drives the error cases in the numeric and
			// string getters.
			r.CreateCell(4).SetCellFormula("1/0");
			// A2 holds empty text rather than nothing, and the setters treat that as empty, so
			// writes to it go through.
			s.CreateRow(1).CreateCell(0).SetCellValue("");
			return s;
		}

		[Fact]
		public void GetNamedRangeInfo_ByNameAndBySheet()
		{
			IWorkbook wb = new XSSFWorkbook();
			// Both sheets get a 4 by 3 grid of blank cells, A1:C4, so ranges inside it resolve to
			// real rows and cells.
			ISheet s1 = wb.CreateSheet("S1"), s2 = wb.CreateSheet("S2");
			for (int r = 0; r < 4; r++)
				for (int c = 0; c < 3; c++) { (s1.GetRow(r) ?? s1.CreateRow(r)).CreateCell(c); (s2.GetRow(r) ?? s2.CreateRow(r)).CreateCell(c); }
			// B2:C4 spans 3 rows by 2 columns, which gives 6 cells, row indices 1 to 3 and a first
			// column index of 1.
			IName n = wb.CreateName(); n.NameName = "Area"; n.RefersToFormula = "S1!$B$2:$C$4";
			n = wb.CreateName(); n.NameName = "Rng"; n.RefersToFormula = "S2!$A$1";
			// This second Rng is scoped to S2, so two Rng names exist, and both point at S2.
			n = wb.CreateName(); n.SheetIndex = 1; n.NameName = "Rng"; n.RefersToFormula = "S2!$B$3";

			var info = new NPOI_Tools.NamedRangeinfo();
			Assert.True(NPOI_Tools.GetNamedRangeInfo(wb, "Area", ref info));
			Assert.Same(s1, info.Sheet);
			Assert.Equal(6, info.CellReferences.Count);
			Assert.Equal(1, info.FirstRow.RowNum);
			Assert.Equal(3, info.LastRow.RowNum);
			Assert.Equal(1, info.FirstCell.ColumnIndex);

			info = new NPOI_Tools.NamedRangeinfo();
			Assert.True(NPOI_Tools.GetNamedRangeInfo(wb, "Rng", ref info, "S2"));
			Assert.Equal(2, info.FirstCell.RowIndex); // the last name matching S2 wins

			// A range below the created rows: no first row or cell.
			n = wb.CreateName(); n.NameName = "Below"; n.RefersToFormula = "S1!$A$9:$B$10";
			info = new NPOI_Tools.NamedRangeinfo();
			Assert.True(NPOI_Tools.GetNamedRangeInfo(wb, "Below", ref info));
			Assert.Null(info.FirstRow);
			Assert.Null(info.FirstCell);

			info = new NPOI_Tools.NamedRangeinfo();
			Assert.False(NPOI_Tools.GetNamedRangeInfo(wb, "Missing", ref info));
			// Neither Rng definition refers to S1, so filtering by S1 finds nothing.
			Assert.False(NPOI_Tools.GetNamedRangeInfo(wb, "Rng", ref info, "S1"));
		}

		[Fact]
		public void EvaluateWorkBook_StoresFormulaResults()
		{
			IWorkbook wb = NewSheet().Workbook;
			// After evaluation, B1 holds the cached result of A1*3, that is 2*3 = 6.
			NPOI_Tools.EvaluateWorkBook(ref wb);
			Assert.Equal(6, wb.GetSheet("S").GetRow(0).GetCell(1).NumericCellValue);
		}

		[Fact]
		public void FillRow_FormatsWithUnitAndSkipsCellsWithContent()
		{
			ISheet s = NewSheet();
			IRow r = s.GetRow(0);
			// Emptying C1 makes it writable, so the "{0}/h" entry becomes "kg/h".
			r.GetCell(2).SetCellValue("");
			// Entries for A1, B1 and E1 are skipped because those cells hold a number or a
			// formula. D1 and the new F1 read as empty text.
			NPOI_Tools.FillRow(r, new List<string> { "a", "b", "{0}/h", null, "e", null }, "kg");
			Assert.Equal(2, r.GetCell(0).NumericCellValue);
			Assert.Equal(CellType.Formula, r.GetCell(1).CellType);
			Assert.Equal("kg/h", r.GetCell(2).StringCellValue);
			Assert.Equal("", r.GetCell(3).StringCellValue);
			Assert.Equal("", r.GetCell(5).StringCellValue);

			// Passing false overwrites A1's number anyway, and "a {0}" with "m" gives "a m".
			NPOI_Tools.FillRow(r, new List<string> { "a {0}" }, "m", false);
			Assert.Equal("a m", r.GetCell(0).StringCellValue);

			// The cells of a new .xls row are made blank, then filled.
			IRow x = new HSSFWorkbook().CreateSheet("S").CreateRow(0);
			NPOI_Tools.FillRow(x, new List<string> { "Flow", "{0}/h", null, "t [{0}]" }, "kg");
			Assert.Equal(new[] { "Flow", "kg/h", "", "t [kg]" }, x.Cells.ConvertAll(c => c.StringCellValue));
		}

		[Fact]
		public void GetCellNumericValue_EvaluatesFormulasElseNaN()
		{
			ISheet s = NewSheet();
			Assert.Equal(2, NPOI_Tools.GetCellNumericValue(s, 0, 0));
			// B1 is evaluated on the fly, giving 6. Text, blank and error cells, a missing column
			// and a missing row all give NaN.
			Assert.Equal(6, NPOI_Tools.GetCellNumericValue(s, 0, 1));
			Assert.True(double.IsNaN(NPOI_Tools.GetCellNumericValue(s, 0, 2)));
			Assert.True(double.IsNaN(NPOI_Tools.GetCellNumericValue(s, 0, 3)));
			Assert.True(double.IsNaN(NPOI_Tools.GetCellNumericValue(s, 0, 4)));
			Assert.True(double.IsNaN(NPOI_Tools.GetCellNumericValue(s, 0, 9)));
			Assert.True(double.IsNaN(NPOI_Tools.GetCellNumericValue(s, 9, 0)));
		}

		[Fact]
		public void GetCellStringValue_NumbersTextBlankErrorMissing()
		{
			ISheet s = NewSheet();
			Assert.Equal("6", NPOI_Tools.GetCellStringValue(s, 0, 1));
			Assert.Equal("text", NPOI_Tools.GetCellStringValue(s, 0, 2));
			// A blank cell gives "" while a missing cell or row gives null, so callers can tell
			// the two apart.
			Assert.Equal("", NPOI_Tools.GetCellStringValue(s, 0, 3));
			Assert.Equal("#ERROR", NPOI_Tools.GetCellStringValue(s, 0, 4));
			Assert.Null(NPOI_Tools.GetCellStringValue(s, 0, 9));
			Assert.Null(NPOI_Tools.GetCellStringValue(s, 9, 0));
		}

		[Fact]
		public void SetCellFormula_StripsEqualsAndCreatesRowAndCell()
		{
			ISheet s = NewSheet();
			string f = "=A1+1";
			// f is passed by ref, so the caller's string loses its leading "=". Row 5 and its cell
			// do not exist yet and are created, and the formula A1+1 later evaluates to 3.
			ICell c = NPOI_Tools.SetCellFormula(s, 5, 2, ref f);
			Assert.Equal("A1+1", f);
			Assert.Same(c, s.GetRow(5).GetCell(2));
			Assert.Equal("A1+1", c.CellFormula);
			Assert.Equal(3, NPOI_Tools.GetCellNumericValue(s, 5, 2));
		}

		[Fact]
		public void SetCellTextAndNumeric_WriteEmptyCellsAndSkipCellsWithContent()
		{
			ISheet s = NewSheet();
			Assert.Equal("new", NPOI_Tools.SetCellText(s, 1, 0, "new").StringCellValue);
			Assert.Equal("x", NPOI_Tools.SetCellText(s, 7, 1, "x").StringCellValue);
			// A2 already holds "new", so the second write is skipped and the old text is returned.
			Assert.Equal("new", NPOI_Tools.SetCellText(s, 1, 0, "other").StringCellValue);
			Assert.Equal(2, NPOI_Tools.SetCellText(s, 0, 0, "other").NumericCellValue);
			Assert.Equal("other", NPOI_Tools.SetCellText(s, 0, 0, "other", false).StringCellValue);

			NPOI_Tools.SetCellNumeric(s, 8, 3, 4.5);
			Assert.Equal(4.5, s.GetRow(8).GetCell(3).NumericCellValue);
			// A1 now holds the text "other", so the numeric write is skipped. Passing false, as
			// below, forces the overwrite.
			NPOI_Tools.SetCellNumeric(s, 0, 0, 9);
			Assert.Equal("other", s.GetRow(0).GetCell(0).StringCellValue);
			NPOI_Tools.SetCellNumeric(s, 8, 3, 7, false);
			Assert.Equal(7, s.GetRow(8).GetCell(3).NumericCellValue);
		}

		[Fact]
		public void CloneSheet_CopiesRenamesAndHidesOriginal()
		{
			IWorkbook wb = NewSheet().Workbook;
			wb.CreateSheet("Other");
			// The copy is named "Copy", and SheetState.Hidden is applied to the source sheet at
			// index 0.
			ISheet copy = NPOI_Tools.CloneSheet(wb, "S", "Copy", SheetState.Hidden);
			Assert.Equal("Copy", copy.SheetName);
			Assert.Equal("text", copy.GetRow(0).GetCell(2).StringCellValue);
			Assert.True(wb.IsSheetHidden(0));

			// An unknown source name gives a new empty sheet under the target name.
			ISheet empty = NPOI_Tools.CloneSheet(wb, "Missing", "New");
			Assert.Same(empty, wb.GetSheet("New"));
			Assert.Equal(0, empty.PhysicalNumberOfRows);
		}
	}
}
