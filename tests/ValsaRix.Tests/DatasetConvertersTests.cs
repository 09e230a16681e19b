/*
 * Checks two table converters: a DataSet exported to .xlsx gets one sheet per table with a header
 * row, a link column expanded into HYPERLINK rows and a styled last row, while a 2D string array
 * becomes a named DataTable.
 */
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using NPOI.SS.UserModel;
using NPOI.XSSF.UserModel;
using Xunit;

namespace ValsaRix.Tests
{
	public class DatasetConvertersTests
	{
		[Fact]
		public void ExportDataSetToExcel2007_WritesSheetsHeaderBodyFooterAndLinks()
		{
			// A fresh temporary folder means only the three created files exist when link paths
			// are checked.
			string dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
			Directory.CreateDirectory(dir);
			string f1 = Path.Combine(dir, "one.txt"), f2 = Path.Combine(dir, "two.txt"), f3 = Path.Combine(dir, "three.txt");
			File.WriteAllText(f1, ""); File.WriteAllText(f2, ""); File.WriteAllText(f3, "");
			var set = new DataSet();
			DataTable t = set.Tables.Add("Parts");
			t.Columns.Add("Name"); t.Columns.Add("Links", typeof(object)); t.Columns.Add("Qty", typeof(int));
			// Of row a's four paths, the missing gone.txt is dropped, so its three files fill
			// sheet rows 1 to 3 and row b moves to sheet row 4.
			t.Rows.Add("a", new List<string> { f1, f2, Path.Combine(dir, "gone.txt"), f3 }, 1);
			t.Rows.Add("b", null, 2);
			t.Rows.Add("total", new List<string> { f1 }, 3);
			set.Tables.Add("Second").Columns.Add("X");
			set.Tables["Second"].Rows.Add("x1");
			string output = Path.Combine(dir, "out.xlsx");

			DatasetConverters.ExportDataSetToExcel2007(set, true, "Links", output);

			IWorkbook wb;
			using (var fs = File.OpenRead(output)) wb = new XSSFWorkbook(fs);
			Assert.Equal(2, wb.NumberOfSheets);
			ISheet s = wb.GetSheet("Parts");
			Assert.Equal(new[] { "Name", "Links", "Qty" }, new[] { 0, 1, 2 }.Select(c => s.GetRow(0).GetCell(c).StringCellValue));
			Assert.Equal("a", s.GetRow(1).GetCell(0).StringCellValue);
			// The int Qty of 1 is read back as text, so cell values are written as strings.
			Assert.Equal("1", s.GetRow(1).GetCell(2).StringCellValue);
			Assert.Equal("HYPERLINK(\"" + f1 + "\",\"one.txt\")", s.GetRow(1).GetCell(1).CellFormula);
			Assert.Equal("HYPERLINK(\"" + f2 + "\",\"two.txt\")", s.GetRow(2).GetCell(1).CellFormula);
			Assert.Equal("HYPERLINK(\"" + f3 + "\",\"three.txt\")", s.GetRow(3).GetCell(1).CellFormula);
			Assert.Equal("two.txt", s.GetRow(2).GetCell(1).StringCellValue);
			Assert.Equal(CellType.Blank, s.GetRow(2).GetCell(0).CellType);
			// Only the first of the two merged regions is pinned: row a's Name cell spans its
			// three link rows.
			Assert.Equal(2, s.NumMergedRegions);
			Assert.Equal("A2:A4", s.GetMergedRegion(0).FormatAsString());
			Assert.Equal("b", s.GetRow(4).GetCell(0).StringCellValue);
			Assert.Equal(CellType.Blank, s.GetRow(4).GetCell(1).CellType);
			Assert.Equal("total", s.GetRow(5).GetCell(0).StringCellValue);
			// With the flag true, the last row gets fill color 22 and row b does not.
			Assert.Equal(22, s.GetRow(5).GetCell(2).CellStyle.FillForegroundColor);
			Assert.NotEqual(22, s.GetRow(4).GetCell(2).CellStyle.FillForegroundColor);
			// Row total has a single link, so it adds no extra row.
			Assert.Null(s.GetRow(6));
			Assert.Equal("x1", wb.GetSheet("Second").GetRow(1).GetCell(0).StringCellValue);
			Directory.Delete(dir, true);
		}

		[Fact]
		public void ToDataTable_EveryRowIsDataAndTableIsNamed()
		{
			// The first array row is kept as data, not used as headers.
			DataTable dt = DatasetConverters.ToDataTable(new string[,] { { "h1", "h2", "h3" }, { "a", "b", "c" } }, "Sheet1");
			Assert.Equal("Sheet1", dt.TableName);
			Assert.Equal(3, dt.Columns.Count);
			Assert.Equal(2, dt.Rows.Count);
			Assert.Equal("h1", dt.Rows[0][0]);
			Assert.Equal("c", dt.Rows[1][2]);
			Assert.Null(DatasetConverters.ToDataTable(null, "Table"));
		}
	}
}
