// Stand-in for ClientApp's CefGlue wrapper (CefCustomApp, CefCustomMethodRunner) over Xilium.CefGlue: page calls to
// http://clientapp/Method?param=value run that public method of a .NET object and answer its result as JSON.
using System;
using System.Collections.Specialized;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Web;
using Newtonsoft.Json;
using Xilium.CefGlue;

namespace CefGlue
{
	public class CefCustomApp : CefApp
	{
		public CefCustomApp(string pName)
		{
		}
	}

	public class CefCustomMethodRunner : CefSchemeHandlerFactory
	{
		private readonly object _target;

		public CefCustomMethodRunner(object pTarget)
		{
			_target = pTarget;
		}

		/// <summary>
		/// Calls the target's public method named by the path, each parameter taken from the query value of that name.
		/// </summary>
		internal override CefResponse Create(Uri pUri)
		{
			MethodInfo lMethod = _target.GetType().GetMethod(pUri.AbsolutePath.Trim('/'), BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
			if (lMethod == null) throw new MissingMethodException(_target.GetType().Name, pUri.AbsolutePath.Trim('/'));
			NameValueCollection lQuery = HttpUtility.ParseQueryString(pUri.Query);
			object[] lArgs = lMethod.GetParameters().Select(p => Convert.ChangeType(lQuery[p.Name], p.ParameterType, CultureInfo.InvariantCulture)).ToArray();
			object lResult = lMethod.Invoke(_target, lArgs);
			return new CefResponse { Url = pUri.ToString(), MimeType = "application/json", Body = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(lResult)) };
		}
	}
}
