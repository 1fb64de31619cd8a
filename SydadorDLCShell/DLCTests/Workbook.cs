using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;

namespace DLCTests
{
    /// <summary>
    /// Builds a workbook whose A1 names the scheme "Goods", with two XML-mapped single cells
    /// (/root/Header) and an XML-mapped table A3:D7 (/root/Row) with a row below it. The table's
    /// row 6 has no cell in its first column and a number with an exponent, row 7 has no cells,
    /// and its last header holds a space.
    /// </summary>
    static class Workbook
    {
        public static void Build(string path)
        {
            using (var doc = SpreadsheetDocument.Create(path, SpreadsheetDocumentType.Workbook))
            {
                WorkbookPart book = doc.AddWorkbookPart();
                book.AddNewPart<SharedStringTablePart>().SharedStringTable = new SharedStringTable(
                    new SharedStringItem(new Text("Goods")), new SharedStringItem(new Text("Price list")), new SharedStringItem(new Text("Tea")), new SharedStringItem(new Text("In stock")));
                // Style 1 is the number format 0.00, style 2 a date.
                book.AddNewPart<WorkbookStylesPart>().Stylesheet = new Stylesheet(new CellFormats(
                    new CellFormat { NumberFormatId = 0 }, new CellFormat { NumberFormatId = 2 }, new CellFormat { NumberFormatId = 14 }));

                WorksheetPart sheet = book.AddNewPart<WorksheetPart>();
                sheet.Worksheet = new Worksheet(new SheetData(
                    Row(Cell("A1", "0", CellValues.SharedString), Cell("B1", "1", CellValues.SharedString), Cell("C1", "1", CellValues.Boolean)),
                    Row(Cell("A3", "0", CellValues.SharedString), Cell("B3", "0", CellValues.SharedString), Cell("C3", "0", CellValues.SharedString), Cell("D3", "3", CellValues.SharedString)),
                    Row(Cell("A4", "1"), Cell("B4", "2", CellValues.SharedString), Cell("C4", "2.5", style: 1), Cell("D4", "4")),
                    Row(Cell("A5", "2"), Cell("B5", "45000", style: 2), Cell("C5", "3", style: 1)),
                    Row(Cell("B6", "2", CellValues.SharedString), Cell("C6", "1.5E-2", style: 1), Cell("D6", "1E+3")),
                    Row(),
                    Row(Cell("A8", "9"))));

                sheet.AddNewPart<SingleCellTablePart>().SingleXmlCells = new SingleXmlCells(
                    MappedCell(1, "B1", "Title"), MappedCell(2, "C1", "Active"));
                sheet.AddNewPart<TableDefinitionPart>().Table = new Table(new TableColumns(
                    Column(1, "Code"), Column(2, "Name"), Column(3, "Price"), Column(4, "In stock")) { Count = 4 })
                { Id = 1, Name = "Rows", DisplayName = "Rows", Reference = "A3:D7", TableType = TableValues.Xml };

                book.Workbook = new DocumentFormat.OpenXml.Spreadsheet.Workbook(new Sheets(
                    new Sheet { Id = book.GetIdOfPart(sheet), SheetId = 1, Name = "Sheet1" }));
            }
        }

        static Row Row(params Cell[] cells)
        {
            return new Row(cells);
        }

        static Cell Cell(string reference, string value, CellValues? type = null, uint? style = null)
        {
            var cell = new Cell { CellReference = reference, CellValue = new CellValue(value) };
            if (type != null) cell.DataType = type.Value;
            if (style != null) cell.StyleIndex = style.Value;
            return cell;
        }

        static SingleXmlCell MappedCell(uint id, string reference, string name)
        {
            return new SingleXmlCell(new XmlCellProperties(new XmlProperties { MapId = 1, XPath = "/root/Header/" + name, XmlDataType = XmlDataValues.String })
            { Id = 1, UniqueName = name }) { Id = id, CellReference = reference, ConnectionId = 1 };
        }

        static TableColumn Column(uint id, string name)
        {
            return new TableColumn(new XmlColumnProperties { MapId = 1, XPath = "/root/Row/" + name, XmlDataType = XmlDataValues.String })
            { Id = id, Name = name };
        }
    }
}
