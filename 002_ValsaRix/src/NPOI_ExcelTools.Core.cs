/*
 * Helpers for NPOI workbooks that find a named range, read evaluated cell values and write text,
 * numbers, formulas and whole rows. The writers create a row or cell when it is missing, and by
 * default they change only cells that are blank or hold an empty string. SetCellText,
 * SetCellNumeric and SetCellFormula show exceptions in a message box instead of throwing them. The
 * readers evaluate the cell with a new formula evaluator on each call and return NaN or null when
 * the value is missing or not usable. EvaluateWorkBook recomputes every formula, for example after
 * SetCellFormula, and CloneSheet copies a sheet under a new name.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.VisualBasic;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;
using NPOI.SS.Util;
using NPOI.XSSF.UserModel;
using static Microsoft.VisualBasic.Interaction;
namespace ValsaRix
{
	public static class NPOI_Tools
	{
		/// <summary>
		/// Holds the result of GetNamedRangeInfo, which fills it through a ref parameter so the
		/// fields reach the caller's struct.
		/// </summary>
		public struct NamedRangeinfo
		{
			public IName Name;
			public AreaReference AreaReference;
			public List<CellReference> CellReferences;
			public ISheet Sheet;
			public IRow FirstRow;
			public IRow LastRow;
			public ICell FirstCell;
		}
		/// <summary>
		/// Returns false when the name is absent or covers no cells; on true, rslt holds the sheet,
		/// first and last rows and the top-left cell (null where the row was never created). With a
		/// SheetName, the last matching name wins.
		/// </summary>
		public static bool GetNamedRangeInfo(IWorkbook Workbook, string RangeName, ref NamedRangeinfo rslt, string SheetName = "")
		{
			// An empty SheetName looks up the name without filtering by sheet scope.
			if (SheetName == "")
			{
				rslt.Name = Workbook.GetName(RangeName);
			}
			else
			{
				foreach (IName n in Workbook.GetNames(RangeName))
				{
					if (n.SheetName == SheetName)
					{
						rslt.Name = n;
					}
				}
			}

			//Check if Range was found
			if (rslt.Name == null)
			{
				return false;
			}

			// Parses the name's formula text, such as "Sheet1!$B$2:$D$5", using the workbook's row
			// and column limits.
			rslt.AreaReference = new AreaReference(rslt.Name.RefersToFormula, Workbook.SpreadsheetVersion);
			if (rslt.AreaReference == null)
			{
				return false;
			}

			//Get Ranges CellReferences
			rslt.CellReferences = rslt.AreaReference.GetAllReferencedCells().ToList();
			if (rslt.CellReferences == null || rslt.CellReferences.Count == 0)
			{
				return false;
			}
			// The bounds start at the first cell so that Min and Max have a real value to compare
			// with. For B2:D5 the loop gives top row index 1 and left column 1, so FirstCell is
			// B2.
			int TopRowIndex = rslt.CellReferences[0].Row;
			int BottomRowIndex = rslt.CellReferences[0].Row;
			int LeftColIndex = rslt.CellReferences[0].Col;

			foreach (CellReference c in rslt.CellReferences)
			{
				// Sheet is set from each cell in turn, so it ends as the sheet of the last
				// referenced cell.
				rslt.Sheet = Workbook.GetSheet(c.SheetName);
				TopRowIndex = Math.Min(TopRowIndex, c.Row);
				BottomRowIndex = Math.Max(TopRowIndex, c.Row);
				LeftColIndex = Math.Min(LeftColIndex, c.Col);
			}

			// GetRow returns null for a row never created; FirstRow and FirstCell are then null.
			rslt.FirstRow = rslt.Sheet.GetRow(TopRowIndex);
			// A column index of -1 is read as column 0 before the cell lookup.
			if (LeftColIndex == -1)
			{
				LeftColIndex = 0;
			}
			rslt.FirstCell = rslt.FirstRow?.GetCell(LeftColIndex);
			rslt.LastRow = rslt.Sheet.GetRow(BottomRowIndex);
			return true;
		}

		public static void EvaluateWorkBook(ref IWorkbook workbook)
		{
			// Evaluates every formula cell on all sheets and stores the result in each cell.
			workbook.GetCreationHelper().CreateFormulaEvaluator().EvaluateAll();
		}

		/// <summary>
		/// Each entry of Values goes to the column with the same index, starting at 0, and is a
		/// format string with ModelUnit as {0}. For example, "Length [{0}]" with "mm" gives "Length
		/// [mm]", and a null entry gives an empty cell text.
		/// </summary>
		public static void FillRow(IRow row, List<string> Values, string ModelUnit, bool SkipCellsWithContent = true)
		{
			for (int col = 0; col < Values.Count; col++)
			{
				ICell cell = row.GetCell(col) ?? row.CreateCell(col);
				if (!SkipCellsWithContent || (cell.CellType == CellType.String && cell.StringCellValue == "") || cell.CellType == CellType.Blank)
				{
					cell.SetCellType(CellType.String);
					cell.SetCellValue(string.Format(Values[col] ?? "", ModelUnit));
				}
			}
		}

		/// <summary>
		/// Formula cells are evaluated first, so "=2*3" gives 6. Text, blank, error and other
		/// result types all give NaN, and so do a missing row, a missing cell or any exception.
		/// Test the result with double.IsNaN, because NaN never equals itself.
		/// </summary>
		public static double GetCellNumericValue(ISheet Sheet, int RowIndex, int ColumnIndex)
		{
			if (Sheet.GetRow(RowIndex) != null)
			{
				IRow excelRow = Sheet.GetRow(RowIndex);
				//and the cell
				if (excelRow.GetCell(ColumnIndex) != null)
				{
					try
					{
						IFormulaEvaluator Evaluator = Sheet.Workbook.GetCreationHelper().CreateFormulaEvaluator();
						CellValue Result = Evaluator.Evaluate(excelRow.GetCell(ColumnIndex));

						switch (Result.CellType)
						{
							case CellType.String:
								{
									return double.NaN;
								}

							case CellType.Blank:
								{
									return double.NaN;
								}

							case CellType.Numeric:
								{
									return Result.NumberValue;
								}

							case CellType.Error:
								{
									return double.NaN;
								}

							default:
								return double.NaN;
						}


					}
					catch (Exception)
					{
						return double.NaN;
					}
				}
			}
			return double.NaN;
		}

		/// <summary>
		/// A missing row or cell gives null and a blank cell gives "". Numbers are formatted with
		/// the current culture's ToString, errors give "#ERROR", and other types such as boolean
		/// give null.
		/// </summary>
		public static string GetCellStringValue(ISheet Sheet, int RowIndex, int ColumnIndex)
		{
			if (Sheet.GetRow(RowIndex) != null)
			{
				IRow excelRow = Sheet.GetRow(RowIndex);
				//and the cell
				if (excelRow.GetCell(ColumnIndex) != null)
				{
					IFormulaEvaluator Evaluator = Sheet.Workbook.GetCreationHelper().CreateFormulaEvaluator();
					CellValue Result = Evaluator.Evaluate(excelRow.GetCell(ColumnIndex));

					switch (Result?.CellType ?? CellType.Blank)
					{
						case CellType.String:
							{
								return Result.StringValue;
							}

						case CellType.Blank:
							{
								return "";
							}

						case CellType.Numeric:
							{
								return Result.NumberValue.ToString();
							}

						case CellType.Error:
							{
								return "#ERROR";
							}


						default:
							{
								return null;
							}
					}
				}
			}
			return null;
		}

		/// <summary>
		/// The formula is passed by ref, so the caller's string loses its leading "=":
		/// "=SUM(A1:A3)" becomes "SUM(A1:A3)". The formula is written whatever the cell already
		/// holds, and the cell is returned even if setting the formula failed.
		/// </summary>
		public static ICell SetCellFormula(ISheet Sheet, int RowIndex, int ColumnIndex, ref string formula)
		{

			if (formula.StartsWith("="))
			{
				formula = formula.Remove(0, 1);
			}

			IRow row = Sheet.GetRow(RowIndex) ?? Sheet.CreateRow(RowIndex);

			ICell cell = row.GetCell(ColumnIndex) ?? row.CreateCell(ColumnIndex);
			try
			{
				cell.SetCellType(CellType.Formula);
				cell.SetCellFormula(formula);
			}
			catch (Exception ex)
			{
				MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error");
			}
			return cell;
		}

		public static ICell SetCellText(ISheet Sheet, int RowIndex, int ColumnIndex, string text, bool SkipCellsWithContent = true)
		{
			IRow row = Sheet.GetRow(RowIndex) ?? Sheet.CreateRow(RowIndex);

			ICell cell = row.GetCell(ColumnIndex) ?? row.CreateCell(ColumnIndex);
			// Writes only when skipping is off, or when the cell is blank or holds an empty
			// string. Numeric, formula and boolean cells are kept as they are.
			if (!SkipCellsWithContent || (cell.CellType == CellType.String && cell.StringCellValue == "") || cell.CellType == CellType.Blank)
			{
				try
				{
					cell.SetCellType(CellType.String);
					cell.SetCellValue(text);
				}
				catch (Exception ex)
				{
					MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error");
				}
			}
			return cell;
		}

		public static void SetCellNumeric(ISheet Sheet, int RowIndex, int ColumnIndex, double value, bool SkipCellsWithContent = true)
		{
			IRow row = Sheet.GetRow(RowIndex) ?? Sheet.CreateRow(RowIndex);
			ICell cell = row.GetCell(ColumnIndex) ?? row.CreateCell(ColumnIndex);

			if (!SkipCellsWithContent || (cell.CellType == CellType.String && cell.StringCellValue == "") || cell.CellType == CellType.Blank)
			{
				try
				{
					cell.SetCellType(CellType.Numeric);
					cell.SetCellValue(value);
				}
				catch (Exception ex)
				{
					MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Error");
				}
			}
		}

		/// <summary>
		/// If the source sheet is missing, a blank sheet named NewSheetName is created instead.
		/// Otherwise the copy is renamed, and the source sheet's visibility is set to
		/// OriginalSheetState, so passing Hidden hides the source.
		/// </summary>
		public static ISheet CloneSheet(IWorkbook workbook, string OriginalSheetName, string NewSheetName, SheetState OriginalSheetState = SheetState.Visible)
		{
			ISheet Sheet;
			if (workbook.GetSheet(OriginalSheetName) == null)
			{
				Sheet = workbook.CreateSheet(NewSheetName);
			}
			else
			{
				int index = workbook.GetSheetIndex(workbook.GetSheet(OriginalSheetName));
				Sheet = workbook.CloneSheet(index);
				workbook.SetSheetName(workbook.GetSheetIndex(Sheet), NewSheetName);
				workbook.SetSheetHidden(index, OriginalSheetState);
			}

			return Sheet;
		}
	}
}
