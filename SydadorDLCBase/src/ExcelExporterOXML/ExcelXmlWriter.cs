/*
 * Writes a flat XML file of row elements, each holding text field elements, under one root
 * element. Call Initialize once, then WriteRow, any WriteCell calls and CloseRow for each row, and
 * dispose to close the root element and the file.
 */
using System;
using System.Xml;

namespace Sydador.DLC.Base.ExcelExporterOXML
{
	public class ExcelXmlWriter : IDisposable
	{
		private readonly string _outputFileName;
		private readonly XmlWriter _dataWriter;
		
		public ExcelXmlWriter(string outputFileName)
		{
			_outputFileName = outputFileName;
			var xmlSettings = new XmlWriterSettings
			{
				Indent = true,
			};
			_dataWriter = XmlWriter.Create(outputFileName, xmlSettings);
		}

		public void Initialize()
		{
			_dataWriter.WriteStartDocument();
			_dataWriter.WriteStartElement("root");
		}

		private void Close()
		{
			// The writer is closed even when it is in error state and the end tags throw.
			try
			{
				_dataWriter.WriteEndElement();
				_dataWriter.WriteEndDocument();
				_dataWriter.Flush();
			}
			finally
			{
				_dataWriter.Close();
			}

		}

		public void WriteRow(string schemeName)
		{
			_dataWriter.WriteStartElement(schemeName);
		}

		public void CloseRow()
		{
			_dataWriter.WriteEndElement();
		}

		/// <summary>
		/// A null value gives an empty element. Names must be valid XML names, or XmlWriter throws.
		/// </summary>
		public void WriteCell(string fieldName, string value)
		{
			_dataWriter.WriteStartElement(fieldName);
			_dataWriter.WriteString(value);
			_dataWriter.WriteEndElement();
		}

		public void Dispose()
		{
			Close();
		}

	}
}
