/*
 * Builds a workbook with the Workbook helper, exports it and compares the scheme name and the
 * exact exported XML, then deletes the export, which the exporter leaves to its caller.
 */
using System.IO;
using System.Xml.Linq;
using Sydador.DLC.Base.Common;
using Sydador.DLC.Base.ExcelExporterOXML;
using Xunit;

namespace DLCTests
{
    public class ExcelExporterTests
    {
        [Fact]
        public void ExportsMappedCellsAndTableRowsWithTheirTypes()
        {
            string book = Path.GetTempFileName();
            Workbook.Build(book);

            var result = new ExcelExporterOxml(new TraceHelper()).DoXmlExport(book);

            Assert.Equal("Goods", result.Scheme);
            // A column name with a space is written as In_x0020_stock, and a date cell is written
            // as an ISO date-time. Cells left empty produce no element, so rows can have fewer
            // children than the header row.
            Assert.Equal(
                "<root><Header><Title>Price list</Title><Active>true</Active></Header>" +
                "<Row><Code>1</Code><Name>Tea</Name><Price>2.5</Price><In_x0020_stock>4</In_x0020_stock></Row>" +
                "<Row><Code>2</Code><Name>2023-03-15T00:00:00</Name><Price>3</Price></Row>" +
                "<Row><Name>Tea</Name><Price>0.015</Price><In_x0020_stock>1000</In_x0020_stock></Row></root>",
                XElement.Load(result.Path).ToString(SaveOptions.DisableFormatting));
            File.Delete(result.Path);
        }
    }
}
