/*
 * Command-line entry point that reads switches into an ExchangeParams, picks a log destination,
 * can print a banner and usage text, and then runs one ExchangeManager save whose outcome becomes
 * the process exit code. Main builds a Shell and calls Run. Run has to call ParseCommandLine
 * before it picks a log writer, because the log file, silent and help settings are all set during
 * parsing. The parameters object and the trace helper are fields that parsing, logging and the
 * exchange run all share. Exit code 0 means the save succeeded; help output, a failed save and any
 * caught exception all give 1.
 */
using System;
using System.Reflection;
using System.IO;
using Sydador.DLC.Base.Common;
using Sydador.DLC.Base.Engine;

namespace Sydador.DLC.Shell
{
	internal class Shell
	{
		[STAThread]
		static int Main(string[] args)
		{
			Shell shell = new Shell();
			return shell.Run(args);
		}

		private int Run(string[] args)
		{
			try
			{
				// The parameters object is created fresh before parsing, because ParseCommandLine
				// writes into it; any setting not given on the command line keeps the default that
				// ExchangeParams has.
				_parameters = new ExchangeParams();
				// Establish the TextWriter for console error messages.
				TextWriter tw = System.Console.Error;

				// Parse the command line.
				ParseCommandLine(args);

				// ---- open log file
				if (!string.IsNullOrEmpty(_parameters.LogFile))
				{
					// main logging
					_trace.AddWriter(new LogFileWriter(_parameters.LogFile, -1, -1));
				}
				else if (!_silent)
				{
					// main logging
					_trace.AddWriter(new ConsoleWriter());
				}

				// The banner goes straight to standard error rather than through the trace, so it
				// still appears when a log file is set; only -nologo or -silent clears it.
				if (_showLogo)
				{
					Assembly thisExe = Assembly.GetExecutingAssembly();

					tw.WriteLine("Sydador xDataLink Connect {0}", thisExe.GetName().Version);
					tw.WriteLine("Copyright (C) Sydador-Info 2007-2024. All rights reserved.");
					tw.WriteLine();
				}

				// Help is checked after the banner and before any exchange, so -? prints usage
				// without starting the exchange. Options are read left to right, so -silent clears
				// an earlier -? but a later -? turns help back on.
				if (_showHelp)
				{
					tw.WriteLine("Usage:  dlc.exe [-?] [-nologo]");
					tw.WriteLine();
					tw.WriteLine("        -url    Web Service URL (required)");
					tw.WriteLine("        -proxy  Proxy url:port");
					tw.WriteLine("        -pl     Proxy login");
					tw.WriteLine("        -pp     Proxy password");
					tw.WriteLine("        -direct Direct connection without proxy server");
					tw.WriteLine();
					tw.WriteLine("        -u      User Name");
					tw.WriteLine("        -p      Password");
					tw.WriteLine("        -s      Server Name");
					tw.WriteLine("        -scheme Data Scheme");
					tw.WriteLine();
					tw.WriteLine("        -in     Input XML file");
					tw.WriteLine("        -data   Input XML with data.");
					tw.WriteLine("        -excel  Input Excel document with data.");
					tw.WriteLine("        -out    Output XML file");
					tw.WriteLine("        -log    Log file name");
					tw.WriteLine("        -silent Silent mode");
					tw.WriteLine("        -stdin  Use stdin file");
					tw.WriteLine("        -dc     Disable data compression");
					tw.WriteLine("        -soap   Soap Mode");
					tw.WriteLine("        -timeout Timeout (sec) Default= 3600");
					tw.WriteLine("        -ssldiag server SSL protocols diagnostics");

					// Showing usage counts as a failure exit code, the same as a failed exchange.
					return 1;
				}

				// ---- start loader
				var expMgr = new ExchangeManager(_parameters, _trace);

				// A true result from DoExchangeSave becomes exit code 0 and false becomes 1.
				bool success = expMgr.DoExchangeSave();
				return success ? 0 : 1;
			}
			catch (DLCException ex)
			{
				// A DLCException, including the "Unexpected argument" error thrown while parsing,
				// is logged with its message only; other exceptions are logged through ToString,
				// which includes the stack trace.
				_trace.Show(MessageLevel.FatalError, "{0}", ex.Message);
				return 1;
			}
			catch (Exception ex)
			{
				_trace.Show(MessageLevel.FatalError, "{0}", ex.ToString());
				return 1;
			}
			finally
			{
				// Close runs on every path out of the try, including the early help return and
				// both catch blocks.
				_trace.Close();
			}
		}

		/// <summary>
		/// Analyzes command line arguments.
		/// </summary>
		/// <param name="args">Command line.</param>
		private void ParseCommandLine(string[] args)
		{
			// Options that take a value also advance i inside the loop, so the value they use is
			// skipped by the next pass.
			for (int i = 0; i < args.Length; i++)
			{
				string arg = args[i];

				// Empty arguments, and arguments that do not start with '-' or '/', are skipped
				// without an error, so stray words on the command line have no effect.
				if (!string.IsNullOrEmpty(arg))
				{
					if ((arg[0] == '-') || (arg[0] == '/'))
					{
						// The leading '-' or '/' is removed and names are compared
						// case-insensitively, so "/Url" and "-URL" select the same option.
						string option = arg.Substring(1);

						if (option.Equals("NOLOGO", StringComparison.InvariantCultureIgnoreCase))
						{
							_showLogo = false;
						}
						else if (option.Equals("U", StringComparison.InvariantCultureIgnoreCase))
						{
							// Each value-taking option looks ahead with ++i. If there is no next
							// argument, or it starts with '/' or '-', i is moved back and the
							// setting stays unset; for example "-u -p x" leaves UserName unset and
							// then reads x as the password. A value that starts with '-' or '/'
							// therefore can't be passed.
							if ((++i >= args.Length) || (args[i][0] == '/') || (args[i][0] == '-'))
							{
								--i;
							}
							else
							{
								_parameters.UserName = args[i];
							}
						}
						else if (option.Equals("URL", StringComparison.InvariantCultureIgnoreCase))
						{
							if ((++i >= args.Length) || (args[i][0] == '/') || (args[i][0] == '-'))
							{
								--i;
							}
							else
							{
								_parameters.WebServiceUrl = args[i];
							}
						}
						else if (option.Equals("PROXY", StringComparison.InvariantCultureIgnoreCase))
						{
							if ((++i >= args.Length) || (args[i][0] == '/') || (args[i][0] == '-'))
							{
								--i;
							}
							else
							{
								_parameters.ProxyUrl = args[i];
							}
						}
						else if (option.Equals("PP", StringComparison.InvariantCultureIgnoreCase))
						{
							if ((++i >= args.Length) || (args[i][0] == '/') || (args[i][0] == '-'))
							{
								--i;
							}
							else
							{
								_parameters.ProxyPassword = args[i];
							}
						}
						else if (option.Equals("PL", StringComparison.InvariantCultureIgnoreCase))
						{
							if ((++i >= args.Length) || (args[i][0] == '/') || (args[i][0] == '-'))
							{
								--i;
							}
							else
							{
								_parameters.ProxyLogin = args[i];
							}
						}
						else if (option.Equals("DIRECT", StringComparison.InvariantCultureIgnoreCase))
						{
							_parameters.UseDefaultProxy = false;
						}
						else if (option.Equals("P", StringComparison.InvariantCultureIgnoreCase))
						{
							if ((++i >= args.Length) || (args[i][0] == '/') || (args[i][0] == '-'))
							{
								--i;
							}
							else
							{
								_parameters.Password = args[i];
							}
						}
						else if (option.Equals("S", StringComparison.InvariantCultureIgnoreCase))
						{
							if ((++i >= args.Length) || (args[i][0] == '/') || (args[i][0] == '-'))
							{
								--i;
							}
							else
							{
								_parameters.ServerName = args[i];
							}
						}
						else if (option.Equals("SCHEME", StringComparison.InvariantCultureIgnoreCase))
						{
							if ((++i >= args.Length) || (args[i][0] == '/') || (args[i][0] == '-'))
							{
								--i;
							}
							else
							{
								_parameters.DataScheme = args[i];
							}
						}
						else if (option.Equals("IN", StringComparison.InvariantCultureIgnoreCase))
						{
							if ((++i >= args.Length) || (args[i][0] == '/') || (args[i][0] == '-'))
							{
								--i;
							}
							else
							{
								_parameters.InputFile = args[i];
							}
						}
						else if (option.Equals("DATA", StringComparison.InvariantCultureIgnoreCase))
						{
							if ((++i >= args.Length) || (args[i][0] == '/') || (args[i][0] == '-'))
							{
								--i;
							}
							else
							{
								_parameters.DataFile = args[i];
							}
						}
						else if (option.Equals("EXCEL", StringComparison.InvariantCultureIgnoreCase))
						{
							if ((++i >= args.Length) || (args[i][0] == '/') || (args[i][0] == '-'))
							{
								--i;
							}
							else
							{
								_parameters.ExcelDataFile = args[i];
							}
						}
						else if (option.Equals("OUT", StringComparison.InvariantCultureIgnoreCase))
						{
							if ((++i >= args.Length) || (args[i][0] == '/') || (args[i][0] == '-'))
							{
								--i;
							}
							else
							{
								_parameters.OutputFile = args[i];
							}
						}
						else if (option.Equals("LOG", StringComparison.InvariantCultureIgnoreCase))
						{
							if ((++i >= args.Length) || (args[i][0] == '/') || (args[i][0] == '-'))
							{
								--i;
							}
							else
							{
								_parameters.LogFile = args[i];
							}
						}
						else if (option.Equals("TIMEOUT", StringComparison.InvariantCultureIgnoreCase))
						{
							if ((++i >= args.Length) || (args[i][0] == '/') || (args[i][0] == '-'))
							{
								--i;
							}
							else
							{
								// Int32.Parse throws on text that is not a number, and Run's
								// general catch reports that as a fatal error with exit code 1.
								_parameters.Timeout = Int32.Parse(args[i]);
							}
						}
						else if ((option == "?") || option.Equals("HELP", StringComparison.InvariantCultureIgnoreCase))
						{
							// "?" must match exactly, while HELP is compared without case.
							_showHelp = true;
						}
						else if (option.Equals("SILENT", StringComparison.InvariantCultureIgnoreCase))
						{
							// Silent mode also stops console logging, but only when no -log file
							// was given; with -log the file writer is still added.
							_showHelp = false;
							_showLogo = false;
							_silent = true;
						}
						else if (option.Equals("DC", StringComparison.InvariantCultureIgnoreCase))
						{
							_parameters.UseCompression = false;
						}
						else if (option.Equals("SOAP", StringComparison.InvariantCultureIgnoreCase))
						{
							_parameters.UseSoap = true;
						}
						else if (option.Equals("SSLDIAG", StringComparison.InvariantCultureIgnoreCase))
						{
							_parameters.SslDiag = true;
						}
						else if (option.Equals("STDIN", StringComparison.InvariantCultureIgnoreCase))
						{
							_parameters.UseStdIn = true;
						}
						else
						{
							// Any other option beginning with '-' or '/' stops parsing with this
							// exception.
							throw new DLCException(string.Format("Unexpected argument: {0}", arg));
						}
					}
				}
			}
		}

		/// <summary>
		/// The banner is shown by default and stays on unless -nologo or -silent clears it.
		/// </summary>
		private bool _showLogo = true;
		private bool _showHelp = false; // show help
		private bool _silent = false;	// show nothing

		/// <summary>
		/// The trace helper is created along with the Shell, before Run starts, so the catch and
		/// finally blocks in Run can use it even when parsing throws.
		/// </summary>
		private readonly TraceHelper _trace = new TraceHelper();

		/// <summary>
		/// Assigned at the start of Run, before parsing fills it in.
		/// </summary>
		private ExchangeParams _parameters;
	}
}
