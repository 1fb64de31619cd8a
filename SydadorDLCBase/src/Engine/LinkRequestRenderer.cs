using System;
using System.IO;
using System.Text;
using System.Xml;

namespace Sydador.DLC.Base.Engine
{
    /// <summary>
    /// Формирует запрос к web-сервису.
    /// Считывает данные в формате XLink из указанного 
    /// входного потока и записывает полученный запрос в 
    /// выходной поток.
    /// </summary>
    internal class LinkRequestRenderer : IRequestRenderer
    {
        private readonly ExchangeHeaderDesription _headerDescr;
        private readonly XmlWriterSettings _settings;

        /// <summary>
        /// Данные заголовка обмена запроса с web-сервисом
        /// </summary>
        /// <param name="headerDescr"></param>
        public LinkRequestRenderer(ExchangeHeaderDesription headerDescr)
        {
            _headerDescr = headerDescr;
            if (string.IsNullOrEmpty(_headerDescr.User))
            {
                throw new ArgumentException("Missing user name");
            }

            if (string.IsNullOrEmpty(_headerDescr.Name))
            {
                throw new ArgumentException("Missing scheme name");
            }

            _settings = new XmlWriterSettings
                        {
                            Indent = false,
                            ConformanceLevel = ConformanceLevel.Fragment,
                            Encoding = new UTF8Encoding(false)
                        };
        }

        /// <summary>
        /// Постоение запроса
        /// </summary>
        /// <param name="inputStream">Входной поток данных с файлом в формате XLink</param>
        /// <param name="outputStream">Выходной поток данных с запросом к web-сервису</param>
        /// <param name="addPostPrefix">Добавлять префикс "XMLData=" в формате  X-WWW-FORM-URLENCODED (нужно для http-запроса)</param>
        public void Render(Stream inputStream, Stream outputStream, bool addPostPrefix)
        {
            if (addPostPrefix)
            {
                // Добавляем префикс "XMLData=" в формате x-www-form-urlencoded
                byte[] prefix = Encoding.UTF8.GetBytes("XMLData=");
                outputStream.Write(prefix, 0, prefix.Length);
                outputStream.Flush();
            }

            using (XmlReader xreader = XmlReader.Create(inputStream))
            {
                using (XmlWriter xwriter = XmlWriter.Create(outputStream, _settings))
                {
                    // Добавляем секцию "extdata". В нее входит Scheme. 
                    // После открывающего тэга extdata добавляем секцию metadata
                    // Секция metadata из входного потока не обрабатывается.
                    WriteExtData(xwriter);
                    WriteMetadata(xwriter);
                    WriteScheme(xwriter);
 
                    while (xreader.Read())
                        Transformation(xreader, xwriter);

                    // Заключительные закрывающиеся тэги
                    xwriter.WriteEndElement();
                    xwriter.WriteEndElement();
                }
            }

            outputStream.Flush();
        }

        // Добавление scheme
        private void WriteScheme(XmlWriter xwriter)
        {
            xwriter.WriteStartElement("scheme"); // <scheme>
            xwriter.WriteAttributeString("name", _headerDescr.Name); // name=''
            xwriter.WriteAttributeString("request", _headerDescr.Request); // request=''
        }

        private void WriteMetadata(XmlWriter xwriter)
        {
            if (!string.IsNullOrEmpty(_headerDescr.MetaData))
            {
                xwriter.WriteElementString("metadata", _headerDescr.MetaData);
            }
        }

        // Добавление extdata
        private void WriteExtData(XmlWriter xwriter)
        {
            xwriter.WriteStartElement("extdata"); // <extdata>
            xwriter.WriteAttributeString("user", _headerDescr.User); // user='' 
            if (!string.IsNullOrEmpty(_headerDescr.Server))
                xwriter.WriteAttributeString("server", _headerDescr.Server); // server=''

            if (!string.IsNullOrEmpty(_headerDescr.Passwd))
                xwriter.WriteAttributeString("passwd", _headerDescr.Passwd); // passwd=''
        }

        bool _inMetadata;

        // Трансформация входного потока
        private void Transformation(XmlReader xreader, XmlWriter xwriter)
        {
            // Тэги extdata и scheme из входного потока пропускаются:
            // стартовые добавляются перед чтением данных, закрывающиеся - в конце
            if (xreader.IsStartElement("extdata") || xreader.IsStartElement("scheme"))
                return;

            if (xreader.NodeType == XmlNodeType.EndElement && xreader.Name == "extdata")
                return;

            if (xreader.NodeType == XmlNodeType.EndElement && xreader.Name == "scheme")
                return;

            // An empty <metadata/> has no end tag that would clear the flag below.
            if (xreader.IsStartElement("metadata") && xreader.IsEmptyElement)
                return;

            if (xreader.IsStartElement("metadata"))
                _inMetadata = true;

            if (xreader.NodeType == XmlNodeType.EndElement && xreader.Name == "metadata")
            {
                _inMetadata = false;
                return;
            }

            if (_inMetadata)
                return;

            WriteShallowNode(xreader, xwriter);
        }

        // Запись отдельного узла 
        private static void WriteShallowNode(XmlReader reader, XmlWriter writer)
        {
            switch (reader.NodeType)
            {
                case XmlNodeType.Element:
                    writer.WriteStartElement(reader.Prefix, reader.LocalName, reader.NamespaceURI);
                    writer.WriteAttributes(reader, true);
                    if (reader.IsEmptyElement)
                    {
                        writer.WriteEndElement();
                    }
                    break;

                case XmlNodeType.Text:
                    writer.WriteString(reader.Value);
                    break;

                case XmlNodeType.Whitespace:
                case XmlNodeType.SignificantWhitespace:
                    writer.WriteWhitespace(reader.Value);
                    break;

                case XmlNodeType.CDATA:
                    writer.WriteCData(reader.Value);
                    break;

                case XmlNodeType.EntityReference:
                    writer.WriteEntityRef(reader.Name);
                    break;

                case XmlNodeType.ProcessingInstruction:
                case XmlNodeType.XmlDeclaration:
                    writer.WriteProcessingInstruction(reader.Name, reader.Value);
                    break;

                case XmlNodeType.DocumentType:
                    writer.WriteDocType(reader.Name, reader.GetAttribute("PUBLIC"), reader.GetAttribute("SYSTEM"), reader.Value);
                    break;

                case XmlNodeType.Comment:
                    writer.WriteComment(reader.Value);
                    break;

                case XmlNodeType.EndElement:
                    writer.WriteFullEndElement();
                    break;
            }
        }
    }
}
