namespace Sydador.DLC.Base.Common
{
    /// <summary>
    /// Уровень важности сообщения
    /// </summary>
    public enum MessageLevel
    {
        /// <summary>
        /// Информация о ходе выполнения операции (только для режимов повышенной подробности)
        /// </summary>
        Information,
        /// <summary>
        /// Общая информационное сообщение
        /// </summary>
        GeneralInformation,
        /// <summary>
        /// Сообщения
        /// </summary>
        Warning,
        /// <summary>
        /// Ошибки
        /// </summary>
        Error,
        /// <summary>
        /// Ошибки от которых схема аварийно завершается
        /// </summary>
        FatalError
    }
}
