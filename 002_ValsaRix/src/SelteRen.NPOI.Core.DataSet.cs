using System.Collections.Generic;
using System.Data;
using System.IO;
using NPOI.SS.Formula;
using NPOI.SS.UserModel;
using NPOI.SS.Util;
using NPOI.XSSF.UserModel;
namespace ValsaRix
{
	/// <summary>
	/// Exports each DataTable to its own sheet of one .xlsx file.
	/// </summary>
	public static class DatasetConverters
	{
		/// <summary>
		/// ListLinksHeader names the column whose values are List&lt;string&gt; of file paths;
		/// LastRowIsFooter styles the last data row as a footer.
		/// </summary>
		public static void ExportDataSetToExcel2007(DataSet MySet, bool LastRowIsFooter, string ListLinksHeader, string OutPutPath)
		{
			//Create workbook
			IWorkbook Workbook = new XSSFWorkbook();
			//Create sheet for each datatable

			foreach (DataTable dt in MySet.Tables)
			{
				ISheet Sheet = Workbook.CreateSheet(dt.TableName);

				//Header Settings
				int RowCount = 0;
				//Header Cell Style
				XSSFCellStyle HeaderStyle = (XSSFCellStyle)Workbook.CreateCellStyle();
				HeaderStyle.FillForegroundColor = IndexedColors.PaleBlue.Index;
				HeaderStyle.FillPattern = FillPattern.SolidForeground;
				HeaderStyle.Alignment = HorizontalAlignment.Center;
				HeaderStyle.VerticalAlignment = VerticalAlignment.Center;
				HeaderStyle.BorderRight = BorderStyle.Thin;
				HeaderStyle.BorderLeft = BorderStyle.Thin;
				HeaderStyle.BorderBottom = BorderStyle.Medium;
				HeaderStyle.BorderTop = BorderStyle.Medium;

				//create Header Row
				IRow HeaderRow = Sheet.CreateRow(RowCount);
				RowCount++;
				//Add Headers to first row

				for (int col = 0; col < dt.Columns.Count; col++)
				{
					DataColumn column = dt.Columns[col];
					ICell headercell = HeaderRow.CreateCell(column.Ordinal);
					headercell.SetCellValue(column.ColumnName);
					headercell.CellStyle = HeaderStyle;
				}

				//BodyCell Style
				XSSFCellStyle CellStyle = (XSSFCellStyle)Workbook.CreateCellStyle();
				CellStyle.FillPattern = FillPattern.NoFill;
				CellStyle.Alignment = HorizontalAlignment.Center;
				CellStyle.VerticalAlignment = VerticalAlignment.Center;
				CellStyle.BorderRight = BorderStyle.Thin;
				CellStyle.BorderLeft = BorderStyle.Thin;
				CellStyle.BorderBottom = BorderStyle.Thin;
				CellStyle.BorderTop = BorderStyle.Thin;
				CellStyle.WrapText = true;

				//Footer Style
				XSSFCellStyle FooterStyle = (XSSFCellStyle)Workbook.CreateCellStyle();
				FooterStyle.FillForegroundColor = IndexedColors.Grey25Percent.Index;
				FooterStyle.FillPattern = FillPattern.SolidForeground;
				FooterStyle.Alignment = HorizontalAlignment.Center;
				FooterStyle.VerticalAlignment = VerticalAlignment.Center;
				FooterStyle.BorderRight = BorderStyle.Thin;
				FooterStyle.BorderLeft = BorderStyle.Thin;
				FooterStyle.BorderBottom = BorderStyle.Thin;
				FooterStyle.BorderTop = BorderStyle.Thin;

				// RowCount is the sheet-row offset: the header plus every extra link row added so
				// far, so later tables rows shift down.
				for (int drow = 0; drow < dt.Rows.Count; drow++)
				{
					//Create a row for each datatable row

					IRow DataRow = Sheet.CreateRow(drow + RowCount);
					int RowIndex = drow + RowCount;
					int MaxRowIndex = RowIndex;

					//Filling all Cells in rows
					for (int dcol = 0; dcol < dt.Columns.Count; dcol++)
					{
						DataColumn column = dt.Columns[dcol];
						var cell = DataRow.CreateCell(column.Ordinal);
						cell.CellStyle = CellStyle;

						//If it is the Hyperlinks field, which should be added to sheet
						if (dt.Columns[dcol].ColumnName == ListLinksHeader)
						{
							// Paths that do not exist on disk are skipped without a row, and if
							// even the first path is missing, the cell stays typed Formula with no
							// formula set.
							List<string> HyperlinkList = dt.Rows[drow][dcol] as List<string>;
							//Lists first element should now be added in same line
							if (HyperlinkList != null && HyperlinkList.Count > 0)
							{
								cell.SetCellType(CellType.Formula);
								for (int i = 0; i < HyperlinkList.Count; i++)
								{
									string s = HyperlinkList[i];
									if (File.Exists(s))
									{
										string Hyperlinkname = new FileInfo(s).Name;
										if (i == 0)
										{
											// The link text is only the file name, while the
											// target is the full path.
											cell.SetCellFormula("HYPERLINK(\"" + s + "\",\"" + Hyperlinkname + "\")");
										}
										else
										{
											//If its then saved in new row
											RowCount++;
											// Each further link gets its own row under the data
											// row, with only the links column filled and the rest
											// blank but bordered.
											IRow NewRow = Sheet.CreateRow(drow + RowCount);
											MaxRowIndex++;
											string hyperlink = "HYPERLINK(\"" + s + "\",\"" + Hyperlinkname + "\")";
											for (int ncol = 0; ncol <= dt.Columns.Count - 1; ncol++)
											{
												ICell Newcell = NewRow.CreateCell(ncol);
												Newcell.CellStyle = CellStyle;
												NewRow.Height = 300;
												if (ncol == column.Ordinal)
												{
													Newcell.SetCellFormula(hyperlink);
												}
												else
												{
													Newcell.SetCellType(CellType.Blank);
												}
											}

										}
									}
								}
							}
							else
							{
								cell.SetCellType(CellType.Blank);
							}
						}
						else
						{
							cell.SetCellValue(dt.Rows[drow][dcol].ToString());
						}
						//Footer Settings
						if (LastRowIsFooter && drow ==dt.Rows.Count - 1)
						{
							cell.CellStyle = FooterStyle;
						}
					}
					DataRow.Height = 300;
					//Is Row is to be merged ?
					if (RowIndex < MaxRowIndex)
					{
						//merging cells from RowIndex To MaxRowIndex
						for (int mdcol = 0; mdcol <= dt.Columns.Count - 1; mdcol++)
						{
							if (dt.Columns[mdcol].ColumnName != ListLinksHeader)
							{
								CellRangeAddress cr = new CellRangeAddress(RowIndex, MaxRowIndex, mdcol, mdcol);
								Sheet.AddMergedRegion(cr);
							}
						}
					}
				}
				// Runs on the whole workbook once per table, so the cached values of the HYPERLINK
				// formulas are stored in the file.
				BaseFormulaEvaluator.EvaluateAllFormulaCells(Workbook);
				//Set autowidth for columns
				for (int acol = 0; acol <= dt.Columns.Count - 1; acol++)
				{
					Sheet.AutoSizeColumn(acol);
				}
			}
            // File.Create overwrites any existing file at OutPutPath.
            using (FileStream outputStream = File.Create(OutPutPath))
			{
				Workbook.Write(outputStream);
				outputStream.Close();
			}
		}

		/// <summary>
		/// Every row of cells becomes a data row (none is taken as a header) and every column a
		/// text column; the table is named TableName. A null array gives null.
		/// </summary>
		public static DataTable ToDataTable(string[,] cells, string TableName)
		{
			if (cells == null)
			{
				return null;
			}
			DataTable dt = new DataTable(TableName);
			for (int col = 0; col <= cells.GetLength(1) - 1; col++)
			{
				dt.Columns.Add();
			}
			for (int row = 0; row <= cells.GetLength(0) - 1; row++)
			{
				object[] values = new object[cells.GetLength(1)];
				for (int col = 0; col <= cells.GetLength(1) - 1; col++)
				{
					values[col] = cells[row, col];
				}
				dt.Rows.Add(values);
			}
			return dt;
		}
	}
}
