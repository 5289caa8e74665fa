// Stand-in for the event argument classes of ClientApp's CefGlue wrapper over Xilium.CefGlue (Chromium).
using System;
using Xilium.CefGlue;

namespace CefGlue
{
	public class LoadingStateChangedEventArgs : EventArgs
	{
	}

	public class BeforeRequestEventArgs : EventArgs
	{
	}

	public class BeforeDownloadEventArgs : EventArgs
	{
		public string SuggestedName { get; internal set; }
		public string FullPath { get; set; }
		public bool SkipPrompt { get; set; }
	}

	public class DownloadUpdatedEventArgs : EventArgs
	{
		public CefDownloadItem DownloadItem { get; internal set; }
	}

	public class LoadErrorEventArgs : EventArgs
	{
		public string ErrorText { get; internal set; }
		public int ErrorCode { get; internal set; }
	}
}
