using System.IO;

namespace Sydador.DLC.Base.Engine
{
    /// <summary>
    /// Формирует запрос к web-сервису.
    /// Считывает входные данные из указанного 
    /// входного потока и записывает полученные 
    /// данные в выходной поток.
    /// </summary>
    internal interface IRequestRenderer
    {
        /// <summary>
        /// Формирование запроса
        /// </summary>
        /// <param name="inputStream">Входной поток данных.</param>
        /// <param name="outputStream">Выходной поток данных с запросом к web-сервису.</param>
        /// <param name="addPostPrefix">Добавлять префикс "XMLData=" в формате  X-WWW-FORM-URLENCODED (нужно для http-запроса).</param>
        void Render(Stream inputStream, Stream outputStream, bool addPostPrefix);
    }

    /// <summary>
    /// Интерфейс взаимодействия с web-сервисом.
    /// Получает запрос от потока запроса.
    /// Возвращает ответ в строку.
    /// </summary>
    internal interface IWebServiceInvoker
    {
        /// <summary>
        /// Взаимодействие с web-сервисом.
        /// </summary>
        /// <param name="inputStream">Входной поток с запросом.</param>
        /// <returns>Строка с результатом обработки запроса.</returns>
        string Send(Stream inputStream);
    }
}
