// Stand-in for CefCustomWebBrowser of ClientApp's CefGlue wrapper, a Chromium (Xilium.CefGlue) browser control: it
// loads pages over HTTP with its session's cookies, keeps their source, title and a history, saves downloads and
// paints the page's text plainly. It renders no HTML and runs no scripts.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;
using Newtonsoft.Json;
using Xilium.CefGlue;

namespace CefGlue
{
	public class CefCustomWebBrowser : Control
	{
		private static readonly Regex _tags = new Regex(@"<(head|script|style)\b.*?</\1\s*>|<[^>]*>", RegexOptions.Singleline | RegexOptions.IgnoreCase);
		private static readonly Regex _title = new Regex(@"<title[^>]*>(.*?)</title", RegexOptions.Singleline | RegexOptions.IgnoreCase);
		private static readonly Regex _fileName = new Regex(@"filename\s*=\s*""?([^"";]+)", RegexOptions.IgnoreCase);

		private readonly object _sync = new object();
		// Pages as loaded, for GoBack; _index is the one shown.
		private readonly List<CefResponse> _history = new List<CefResponse>();
		private int _index = -1;
		// Only the load holding the latest id may show its page or raise its events.
		private int _loadId;
		private volatile bool _loading;
		private bool _started;
		private WebRequest _request;
		private string _source = "";
		private string _text = "";

		public event EventHandler<LoadingStateChangedEventArgs> LoadingStateChanged;
		public event EventHandler<BeforeRequestEventArgs> BeforeRequest;
		public event EventHandler<BeforeDownloadEventArgs> BeforeDownload;
		public event EventHandler<DownloadUpdatedEventArgs> DownloadUpdated;
		public event EventHandler<LoadErrorEventArgs> LoadError;

		public CefCustomWebBrowser()
		{
			BackColor = Color.White;
			ResizeRedraw = true;
			Address = "";
			Title = "";
		}

		/// <summary>
		/// Loaded once the control's window is created.
		/// </summary>
		public string StartUrl { get; set; }
		public CefCookieManager CookieManager { get; private set; }
		public string Address { get; private set; }
		public string Title { get; private set; }
		public double ZoomLevel { get; set; }
		public bool IsLoading { get { return _loading; } }
		public bool CanGoBack { get { return _index > 0; } }

		/// <summary>
		/// Starts a new browser session. Its cookies are kept in memory only, so the path and flag go unused.
		/// </summary>
		public void AssignNewCookieManager(string pCachePath, bool pPersistSessionCookies)
		{
			CookieManager = new CefCookieManager();
		}

		public void AssignCookieManager(CefCookieManager pCookieManager)
		{
			CookieManager = pCookieManager;
		}

		public void LoadUrl(string pUrl)
		{
			Navigate(pUrl, () => Fetch(pUrl), _index + 1);
		}

		public void LoadString(string pHtml, string pUrl)
		{
			Navigate(pUrl, () => new CefResponse { Url = pUrl, MimeType = "text/html", Body = Encoding.UTF8.GetBytes(pHtml) }, _index + 1);
		}

		public void Reload()
		{
			string lUrl = Address;
			Navigate(lUrl, () => Fetch(lUrl), Math.Max(_index, 0));
		}

		public void GoBack()
		{
			if (!CanGoBack) return;
			CefResponse lPage = _history[_index - 1];
			Navigate(lPage.Url, () => lPage, _index - 1);
		}

		public void StopLoad()
		{
			Cancel();
			if (_loading) SetLoading(false);
		}

		public string GetSource()
		{
			return _source;
		}

		/// <summary>
		/// No scripts run here: the script is written to the log file named in CefSettings.
		/// </summary>
		public void ExecuteJavaScript(string pCode)
		{
			File.AppendAllText(CefRuntime.Settings.LogFile, "ExecuteJavaScript: " + pCode + Environment.NewLine);
		}

		public void ExecuteJavaScriptFunction(string pName, params object[] pArgs)
		{
			ExecuteJavaScript(pName + "(" + string.Join(", ", pArgs.Select(a => JsonConvert.SerializeObject(a))) + ");");
		}

		public void ShowDevTools()
		{
			Form lForm = new Form { Text = "Dev Tools - " + Address, Width = 800, Height = 600 };
			lForm.Controls.Add(new TextBox { Multiline = true, ReadOnly = true, ScrollBars = ScrollBars.Both, WordWrap = false, Dock = DockStyle.Fill, Text = Regex.Replace(_source, "\r?\n", "\r\n") });
			lForm.Show();
		}

		protected override void OnHandleCreated(EventArgs e)
		{
			base.OnHandleCreated(e);
			if (_started || StartUrl == null) return;
			_started = true;
			LoadUrl(StartUrl);
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			base.OnPaint(e);
			Rectangle lBounds = ClientRectangle;
			lBounds.Inflate(-8, -8);
			TextRenderer.DrawText(e.Graphics, _text, Font, lBounds, ForeColor, TextFormatFlags.WordBreak);
		}

		protected override void Dispose(bool pDisposing)
		{
			Cancel();
			base.Dispose(pDisposing);
		}

		/// <summary>
		/// Drops the load under way, if any, and returns the id for the next one.
		/// </summary>
		private int Cancel()
		{
			lock (_sync)
			{
				// The id moves first: the aborted load then sees that it is no longer the latest.
				int lId = ++_loadId;
				if (_request != null) _request.Abort();
				return lId;
			}
		}

		/// <summary>
		/// Runs a load off the UI thread; a page it brings lands in the history at pIndex.
		/// </summary>
		private void Navigate(string pUrl, Func<CefResponse> pFetch, int pIndex)
		{
			int lId = Cancel();
			_loading = true;
			ThreadPool.QueueUserWorkItem(s => Run(lId, pUrl, pFetch, pIndex));
		}

		private void Run(int pId, string pUrl, Func<CefResponse> pFetch, int pIndex)
		{
			if (pId == _loadId) SetLoading(true);
			CefResponse lResponse = null;
			try
			{
				lResponse = pFetch();
			}
			catch (Exception ex)
			{
				if (pId == _loadId)
				{
					Address = pUrl;
					LoadError?.Invoke(this, new LoadErrorEventArgs { ErrorText = ex.Message, ErrorCode = ex is WebException ? (int)((WebException)ex).Status : 0 });
				}
			}
			if (lResponse != null && pId == _loadId)
			{
				if (IsDownload(lResponse)) Download(lResponse);
				else Show(lResponse, pIndex);
			}
			if (pId == _loadId) SetLoading(false);
		}

		private CefResponse Fetch(string pUrl)
		{
			BeforeRequest?.Invoke(this, new BeforeRequestEventArgs());
			Uri lUri = new Uri(pUrl);
			CefSchemeHandlerFactory lFactory = CefRuntime.FindFactory(lUri);
			if (lFactory != null) return lFactory.Create(lUri);

			HttpWebRequest lRequest = (HttpWebRequest)WebRequest.Create(lUri);
			lRequest.CookieContainer = CookieManager?.Cookies;
			_request = lRequest;
			HttpWebResponse lResponse;
			try
			{
				lResponse = (HttpWebResponse)lRequest.GetResponse();
			}
			catch (WebException ex) when (ex.Response != null)
			{
				// An HTTP error status still brings a page to show.
				lResponse = (HttpWebResponse)ex.Response;
			}
			using (lResponse)
			using (MemoryStream lBody = new MemoryStream())
			{
				lResponse.GetResponseStream().CopyTo(lBody);
				return new CefResponse { Url = lResponse.ResponseUri.ToString(), MimeType = lResponse.ContentType.Split(';')[0].Trim().ToLowerInvariant(), Disposition = lResponse.Headers["Content-Disposition"], Body = lBody.ToArray() };
			}
		}

		/// <summary>
		/// An attachment, or a type a browser does not show (neither HTML, text nor JSON), is saved rather than shown.
		/// </summary>
		private static bool IsDownload(CefResponse pResponse)
		{
			return (pResponse.Disposition ?? "").Trim().StartsWith("attachment", StringComparison.OrdinalIgnoreCase)
				|| !new[] { "text/html", "text/plain", "application/json" }.Contains(pResponse.MimeType);
		}

		private void Download(CefResponse pFile)
		{
			Match lName = _fileName.Match(pFile.Disposition ?? "");
			BeforeDownloadEventArgs lArgs = new BeforeDownloadEventArgs { SuggestedName = lName.Success ? lName.Groups[1].Value.Trim() : Path.GetFileName(new Uri(pFile.Url).AbsolutePath) };
			BeforeDownload?.Invoke(this, lArgs);
			File.WriteAllBytes(lArgs.FullPath, pFile.Body);
			CefDownloadItem lItem = new CefDownloadItem { IsComplete = true, Url = pFile.Url, MimeType = pFile.MimeType, FullPath = lArgs.FullPath };
			DownloadUpdated?.Invoke(this, new DownloadUpdatedEventArgs { DownloadItem = lItem });
		}

		private void Show(CefResponse pPage, int pIndex)
		{
			string lSource = Encoding.UTF8.GetString(pPage.Body);
			string lText = Regex.Replace(Regex.Replace(WebUtility.HtmlDecode(_tags.Replace(lSource, " ")), @"[ \t]+", " "), @"\s*\n\s*", "\n").Trim();
			Match lTitle = _title.Match(lSource);
			lock (_sync)
			{
				_history.RemoveRange(pIndex, _history.Count - pIndex);
				_history.Add(pPage);
				_index = pIndex;
				_source = lSource;
				_text = lText;
				Address = pPage.Url;
				Title = lTitle.Success ? WebUtility.HtmlDecode(lTitle.Groups[1].Value).Trim() : pPage.Url;
			}
			if (IsHandleCreated) BeginInvoke((Action)Invalidate);
		}

		private void SetLoading(bool pLoading)
		{
			_loading = pLoading;
			LoadingStateChanged?.Invoke(this, new LoadingStateChangedEventArgs());
		}
	}
}
