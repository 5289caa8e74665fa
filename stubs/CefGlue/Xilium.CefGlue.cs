// Stand-in for Xilium.CefGlue, the .NET binding of Chromium (CEF): the runtime, its settings, scheme handler
// factories, cookie managers and download items, with only the members ClientApp uses. No Chromium runs here.
using System;
using System.Collections.Generic;
using System.Net;

namespace Xilium.CefGlue
{
	public enum CefLogSeverity
	{
		Verbose,
		Error
	}

	public sealed class CefMainArgs
	{
		public CefMainArgs(string[] pArgs)
		{
		}
	}

	public abstract class CefApp
	{
	}

	public sealed class CefSettings
	{
		public bool SingleProcess { get; set; }
		public bool MultiThreadedMessageLoop { get; set; }
		public string CachePath { get; set; }
		public CefLogSeverity LogSeverity { get; set; }
		public int RemoteDebuggingPort { get; set; }
		public string LogFile { get; set; }
	}

	/// <summary>
	/// Answers requests to one scheme and domain in place of the network.
	/// </summary>
	public abstract class CefSchemeHandlerFactory
	{
		internal abstract CefResponse Create(Uri pUri);
	}

	/// <summary>
	/// A browser session: the cookies that the tabs sharing this instance send and receive.
	/// </summary>
	public sealed class CefCookieManager
	{
		internal readonly CookieContainer Cookies = new CookieContainer();
	}

	public sealed class CefDownloadItem
	{
		public bool IsComplete { get; internal set; }
		public string Url { get; internal set; }
		public string MimeType { get; internal set; }
		public string FullPath { get; internal set; }
	}

	/// <summary>
	/// What a load brought back: final address, media type without parameters, Content-Disposition and body.
	/// </summary>
	internal sealed class CefResponse
	{
		public string Url;
		public string MimeType;
		public string Disposition;
		public byte[] Body;
	}

	public static class CefRuntime
	{
		private static readonly Dictionary<string, CefSchemeHandlerFactory> _factories = new Dictionary<string, CefSchemeHandlerFactory>(StringComparer.OrdinalIgnoreCase);

		internal static CefSettings Settings { get; private set; }

		public static void Load()
		{
		}

		/// <summary>
		/// Always answers -1: this is the browser process, there are no child processes.
		/// </summary>
		public static int ExecuteProcess(CefMainArgs pArgs, CefApp pApp)
		{
			return -1;
		}

		public static void Initialize(CefMainArgs pArgs, CefSettings pSettings, CefApp pApp)
		{
			Settings = pSettings;
		}

		public static void RegisterSchemeHandlerFactory(string pSchemeName, string pDomainName, CefSchemeHandlerFactory pFactory)
		{
			_factories[pSchemeName + "://" + pDomainName] = pFactory;
		}

		public static void Shutdown()
		{
			_factories.Clear();
		}

		internal static CefSchemeHandlerFactory FindFactory(Uri pUri)
		{
			CefSchemeHandlerFactory lFactory;
			_factories.TryGetValue(pUri.Scheme + "://" + pUri.Host, out lFactory);
			return lFactory;
		}
	}
}
