/*
 * Sets the current thread's CurrentCulture for the lifetime of a using block and restores the
 * previous culture on Dispose; CurrentUICulture is left unchanged.
 */
using System;
using System.Globalization;
using System.Threading;

namespace Sydador.DLC.Base.ExcelExporterOXML
{
	class LocaleSwitcher : IDisposable
	{
		private readonly CultureInfo _currentCulture;

		public LocaleSwitcher(string targetLocale = "en-US")
		{
			_currentCulture = Thread.CurrentThread.CurrentCulture;
			var culture = new CultureInfo(targetLocale);
			Thread.CurrentThread.CurrentCulture = culture;
		}

		public void Dispose()
		{
			Thread.CurrentThread.CurrentCulture = _currentCulture;
		}
	}
}
