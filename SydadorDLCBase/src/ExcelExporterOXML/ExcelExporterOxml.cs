/*
 * Converts an .xlsx workbook with XML maps into a flat XML file in the temp folder. DoXmlExport
 * opens an ExcelXmlWriter, and ProcessSpreadSheet walks every sheet. Mapped single cells become
 * one row element per sheet, and each mapped table gives one row element per data row, with child
 * elements named after the column headers. Row element names come from the third segment of the
 * mapped XPath, while the scheme returned to the caller is read from cell A1 of the first sheet.
 * GetCellValue turns each cell into text by data type and number format, and the reference helpers
 * turn cell addresses into column and row numbers.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using Sydador.DLC.Base.Common;
using Sydador.DLC.Base.XlsXmlData;

namespace Sydador.DLC.Base.ExcelExporterOXML
{
	public class ExcelExporterOxml
	{
		readonly TraceHelper _trace;

		public ExcelExporterOxml(TraceHelper trace)
		{
			_trace = trace;
		}


		/// <summary>
		/// The thread culture is en-US for the whole export, so culture-dependent parsing and
		/// formatting in GetCellValue use '.' as the decimal separator. Returning inside the
		/// writer's using runs Dispose before the caller gets the result, so the root element is
		/// closed and the file flushed before Path is read.
		/// </summary>
		public ExcellProcessResult DoXmlExport(string excelFileName)
		{
			_trace.Show("Begin parsing excel file: {0}", excelFileName);
			using (new LocaleSwitcher("en-US"))
			{
				string filePath = GetFilePath();
				_trace.Show("Temp xml file: {0}", filePath);
				using (var writer = new ExcelXmlWriter(filePath))
				{
					writer.Initialize();

					ExcellProcessResult result = ProcessSpreadSheet(new FileInfo(excelFileName), writer);
					result.Path = filePath;
					return result;
				}
			}
		}

		/// <summary>
		/// Each call gives a new name of the form &lt;guid&gt;.xml in the expanded %TEMP% folder.
		/// </summary>
		static string GetFilePath()
		{
			return Environment.ExpandEnvironmentVariables(
				   Path.Combine(
					   "%TEMP%",
					   Guid.NewGuid().ToString() + ".xml"));
		}

		/// <summary>
		/// Requires a shared string part and a styles part in the workbook, as both are read
		/// directly. The result carries only Scheme; DoXmlExport adds Path.
		/// </summary>
		ExcellProcessResult ProcessSpreadSheet(FileInfo fileName, ExcelXmlWriter writer)
		{
			string schemeName;
			_trace.Show("Opening spreadsheet");
			using (SpreadsheetDocument doc = SpreadsheetDocument.Open(fileName.FullName, false))
			{
				WorkbookPart workbookPart = doc.WorkbookPart;
				// Получение работающих таблиц в книге
				Workbook wb = workbookPart.Workbook;

				// Подготовка данных для загрузки строк для каждой таблицы 
				//Загрузка общей ТАБЛИЦЫ СТРОК (где хранятся строковые данные, используемые для обработанной книги)
				string[] sharedStringTable = workbookPart.SharedStringTablePart.SharedStringTable.ChildElements.Select(e => e.InnerText).ToArray();
				// A cell's StyleIndex is a position in this list, used by GetCellValue to pick the
				// number format.
				CellFormats cellFormats = workbookPart.WorkbookStylesPart.Stylesheet.CellFormats;

				// Get the first worksheet.
				Sheet sheetMetadata = wb.Descendants<Sheet>().First();
				// If A1 of the first sheet has no stored cell, GetCellByRef returns null and
				// Scheme becomes null.
				Cell metadataCell = GetCellByRef((WorksheetPart)workbookPart.GetPartById(sheetMetadata.Id), "A1");
				schemeName = GetCellValue(sharedStringTable, cellFormats, metadataCell);


				foreach (Sheet sheet in wb.Descendants<Sheet>())
				{
					_trace.Show("Processing worksheet: {0}", sheet.Name);
					WorksheetPart worksheetPart = (WorksheetPart)workbookPart.GetPartById(sheet.Id);
					SingleCellTablePart singleCellTablePart = worksheetPart.SingleCellTablePart;
					// All mapped single cells of a sheet go into one row element, named after the
					// scheme in the first cell's XPath. A mapped cell with no stored value still
					// gives an empty field element.
					if (singleCellTablePart != null && singleCellTablePart.SingleXmlCells.Any())
					{
						_trace.Show("Processing SingleCellTablePart");
						string currentScheme = null;
						foreach (SingleXmlCell singleXmlCell in singleCellTablePart.SingleXmlCells)
						{
							XmlCellProperties xmlCellProperties = singleXmlCell.Descendants<XmlCellProperties>().First();
							XmlProperties xmlProperties = xmlCellProperties.Descendants<XmlProperties>().First();

							if (currentScheme == null)
							{
								currentScheme = GetSchemeName(xmlProperties.XPath);
								writer.WriteRow(currentScheme);
							}

							string cellRef = singleXmlCell.CellReference.Value;
							Cell singleCell = GetCellByRef(worksheetPart, cellRef);

							string cellValue = GetCellValue(sharedStringTable, cellFormats, singleCell);

							// The mapping's UniqueName is the element name, not the last XPath
							// segment.
							writer.WriteCell(xmlCellProperties.UniqueName, cellValue);
						}
						writer.CloseRow();
					}

					foreach (TableDefinitionPart tableDefinitionPart in worksheetPart.TableDefinitionParts)
					{
						_trace.Show("Processing TableDefinitionPart: {0}", tableDefinitionPart.Table.Reference);
						string tableScheme = null;
						Table currentTable = tableDefinitionPart.Table;
						List<string> columnNames = new List<string>();
						// Only the first column's XPath sets the scheme. Header names are kept in
						// column order, so columnNames[0] belongs to the table's leftmost column.
						foreach (OpenXmlElement tableColumnElement in currentTable.TableColumns)
						{
							TableColumn tableColumn = (TableColumn)tableColumnElement;
							XmlColumnProperties xmlColumnProperties = tableColumn.XmlColumnProperties;
							if (tableScheme == null)
							{
								tableScheme = GetSchemeName(xmlColumnProperties.XPath);
							}
							// The header text may hold spaces; it is encoded into a valid element name.
							columnNames.Add(XmlConvert.EncodeLocalName(tableColumn.Name));
						}

						SheetData sheetData = worksheetPart.Worksheet.Elements<SheetData>().First();

						int rowsProcessed = 0;
						foreach (OpenXmlElement sheetDataRow in sheetData)
						{
							// A row counts if its first stored cell lies inside the table range,
							// below the header row. A row without cells does not count.
							if (IsInTable(sheetDataRow.Descendants<Cell>().FirstOrDefault(), currentTable.Reference, true))
							{
								writer.WriteRow(tableScheme);
								// Column positions count from the table's left edge, so a blank
								// cell that is not stored shifts no value.
								int firstColumn = ConvertColumnNameToNumber(GetColumnName(currentTable.Reference));
								foreach (Cell cell in sheetDataRow.Elements<Cell>())
								{
									string cellValue = GetCellValue(sharedStringTable, cellFormats, cell);
									string columnName = GetColumnName(cell.CellReference);
									int columnIndex = ConvertColumnNameToNumber(columnName);
									// Example: table B2:D10 gives firstColumn 1; cell D5 gives
									// index 3, so columnNumber is 2 and the value goes under the
									// third header.
									int columnNumber = columnIndex - firstColumn;
									// Cells to the right of the last table column give a number
									// past the list and are dropped.
									if (columnNames.Count > columnNumber)
										writer.WriteCell(columnNames[columnNumber], cellValue);
								}
								writer.CloseRow();
								rowsProcessed++;
							}
						}
						_trace.Show("Rows processed: {0}", rowsProcessed);

					}
				}
			}
			_trace.Show("Processing complete");
			return new ExcellProcessResult
			{
				Scheme = schemeName,
			};
		}


		/// <summary>
		/// Scans every cell of the sheet in document order; the match is exact and case-sensitive.
		/// </summary>
		static Cell GetCellByRef(WorksheetPart worksheetPart, string cellRef)
		{
			return worksheetPart.Worksheet.Descendants<Cell>().FirstOrDefault(c => c.CellReference.Value == cellRef);
		}

		/// <summary>
		/// Example: "/ns:root/Person/Name" splits into "", "ns:root", "Person" and "Name", so the
		/// scheme is "Person". A path with fewer than three segments, such as "/ns:root", gives
		/// null.
		/// </summary>
		static string GetSchemeName(StringValue prXPath)
		{
			string[] arrScheme = prXPath.Value.Split('/');
			if (arrScheme.Length >= 3)
				return arrScheme[2];
			return null;
		}

		/// <summary>
		/// Returns null for a missing cell or value. Numbers may carry an exponent; unparsable
		/// ones become "0".
		/// </summary>
		static string GetCellValue(string[] sharedStringTable, CellFormats cellFormats, Cell cell)
		{
			string value = string.Empty;
			if (cell == null || cell.CellValue == null)
			{
				return null;
			}

			// With no data type the stored text is numeric, and the number format of the cell's
			// style decides the output.
			if (cell.DataType == null)
			{
				if (cell.StyleIndex != null)
				{
					// ElementAt throws if the style index is past the end of the format list.
					CellFormat cellFormat = cellFormats.Descendants<CellFormat>().ElementAt(Convert.ToInt32(cell.StyleIndex.Value));
					// Format ids 0 to 13 print the value as a decimal, formatted with the thread
					// culture.
					if (cellFormat.NumberFormatId != null && cellFormat.NumberFormatId >= 0 && cellFormat.NumberFormatId <= 13)
					{
						decimal numberValue = 0m;
						decimal.TryParse(cell.CellValue.Text, NumberStyles.Float, CultureInfo.InvariantCulture, out numberValue);
						value = numberValue.ToString();
					}
					else if (cellFormat.NumberFormatId != null && cellFormat.NumberFormatId >= 14 && cellFormat.NumberFormatId <= 22) //Дата
					{
						DateTime date = DateTime.FromOADate(Convert.ToDouble(cell.CellValue.Text));
						value = date.ToString("s");
					}
					else
					{
						// Any other format id, including custom ones, passes the stored text
						// through unchanged.
						value = cell.CellValue.Text;
					}
				}
				else
				{
					if (cell.CellValue == null)
					{
						value = null;
					}
					else
					{
						decimal number;
						decimal.TryParse(cell.CellValue.Text, NumberStyles.Float, CultureInfo.InvariantCulture, out number);
						// With no style, the number is printed with the invariant culture.
						value = number.ToString(CultureInfo.InvariantCulture);
					}

				}

			}
			else
			{
				// Handle booleans, dates, strings
				switch (cell.DataType.Value)
				{
					case CellValues.SharedString:
						if (sharedStringTable == null) break;
						// The stored text is an index into the flattened shared strings, e.g. "3"
						// selects the fourth entry. A non-integer or out-of-range index throws.
						string stringValue = sharedStringTable[Convert.ToInt32(cell.CellValue.Text)];
						if (stringValue != null)
						{
							value = stringValue;
						}
						break;

					case CellValues.Boolean:
						// Only "1" maps to "true"; any other stored text gives "false".
						value = cell.CellValue.Text == "1" ? "true" : "false";
						break;

					case CellValues.Date:
						DateTime dateValue = DateTime.FromOADate(Convert.ToDouble(cell.CellValue.Text));
						// Unlike the styled date branch, this uses the thread culture's default
						// date and time pattern.
						value = dateValue.ToString();
						break;
					case CellValues.Number:
						decimal number;

						decimal.TryParse(cell.CellValue.Text, NumberStyles.Float, CultureInfo.InvariantCulture, out number);
						value = number.ToString();
						break;

					default:
						// Other types, such as String and Error, pass their stored text through.
						if (cell.CellValue != null)
						{
							string stringValue2 = cell.CellValue.Text;
							if (stringValue2 != null)
							{
								value = stringValue2;
							}
						}
						break;
				}
			}
			return value;
		}

		/// <summary>
		/// Splits at the first digit: "AB12" gives "AB" and 12, then (28, 12). The reference must
		/// hold letters followed by a row number.
		/// </summary>
		static Tuple<int, int> ReturnCellReference(string cellRef)
		{
			int index = cellRef.IndexOfAny("0123456789".ToCharArray());
			string reference = cellRef.Substring(0, index);
			int row = int.Parse(cellRef.Substring(index));
			return new Tuple<int, int>(TextToNumber(reference), row);
		}

		static int TextToNumber(string text)
		{
			// One-based base-26 number: A=1, Z=26, AA=27. Only uppercase letters give these
			// values, and empty text throws from Aggregate.
			return text.Select(c => c - 'A' + 1).Aggregate((sum, next) => sum * 26 + next);
		}

		/// <summary>
		/// Compares the cell's column and row with the table's start and end corners; with
		/// headerRow true, the first table row is excluded. Example: range B2:D10 accepts columns 2
		/// to 4 and rows 3 to 10, so C3 is in and C2 is not.
		/// </summary>
		static bool IsInTable(Cell testCell, String tableRef, bool headerRow)
		{
			bool tableFlag = false;
			if (testCell == null)
				return false;
			Tuple<int, int> cellRef = ReturnCellReference(testCell.CellReference.ToString());
			// Test to see if the referenced table is a range, be comparing each element
			// and applying the bits that are coincidental
			if (tableRef.Contains(":"))
			{
				int headerRowCheckAmount = 0;
				if (headerRow) headerRowCheckAmount = 1;
				string startRef = tableRef.Split(':')[0];
				string endRef = tableRef.Split(':')[1];
				Tuple<int, int> startCellRef = ReturnCellReference(startRef);
				Tuple<int, int> endCellRef = ReturnCellReference(endRef);

				if (cellRef.Item1 >= startCellRef.Item1 && cellRef.Item1 <= endCellRef.Item1 &&
					cellRef.Item2 >= startCellRef.Item2 + headerRowCheckAmount && cellRef.Item2 <= endCellRef.Item2)
				{
					tableFlag = true;
				}
				else
				{
					tableFlag = false;
				}
			}
			else // Single cell reference
			{
				Tuple<int, int> testRef = ReturnCellReference(tableRef);
				if (cellRef.Equals(testRef))
				{
					tableFlag = true;
				}
				else
				{
					tableFlag = false;
				}
			}
			return tableFlag;
		}



		/// <summary>
		/// Matches the reference built from column and row case-insensitively, so "b" and 3 find
		/// B3. First throws InvalidOperationException when the row has no such cell.
		/// </summary>
		static Cell GetCell(Worksheet worksheet, string columnName, uint rowIndex)
		{
			Row row = GetRow(worksheet, rowIndex);
			if (row == null)
				return null;

			Cell cell = row.Elements<Cell>().First(c => string.Compare(c.CellReference.Value, columnName + rowIndex, StringComparison.OrdinalIgnoreCase) == 0);
			return cell;
		}

		static Row GetRow(Worksheet worksheet, uint rowIndex)
		{
			// First throws InvalidOperationException when no row has this RowIndex.
			Row row = worksheet.GetFirstChild<SheetData>().Elements<Row>().First(r => r.RowIndex == rowIndex);
			return row;
		}

		/// <summary>
		/// Returns the first run of letters and keeps its case: "AB12" gives "AB", and a reference
		/// without letters gives an empty string.
		/// </summary>
		public static string GetColumnName(string cellReference)
		{
			// Create a regular expression to match the column name portion of the cell name.
			System.Text.RegularExpressions.Regex regex = new System.Text.RegularExpressions.Regex("[A-Za-z]+");
			System.Text.RegularExpressions.Match match = regex.Match(cellReference);
			return match.Value;
		}

		/// <summary>
		/// Zero-based, unlike TextToNumber: A=0, Z=25, AA=26, AB=27. Only uppercase letters are
		/// accepted; anything else, including an empty name, throws ArgumentException.
		/// </summary>
		public static int ConvertColumnNameToNumber(string columnName)
		{
			var regex = new System.Text.RegularExpressions.Regex("^[A-Z]+$");
			if (!regex.IsMatch(columnName))
			{
				throw new ArgumentException();
			}

			char[] characters = columnName.ToCharArray();
			Array.Reverse(characters);

			int sum = 0;
			for (int i = 0; i < characters.Length; i++)
			{
				char current = characters[i];
				// The lowest digit is zero-based and higher digits are one-based. Example: "AB"
				// reversed is "BA", giving 1·1 + 1·26 = 27.
				int value = i == 0 ? current - 'A' : current - 'A' + 1;
				sum += value * (int)Math.Pow(26, i);
			}

			return sum;
		}

	}
}
