/*
 * Static entry points that pass a prompt, button labels and title to a short-lived
 * CustomMessageBoxPrv, which is disposed once its Display call returns; ShowTopMost differs only
 * by setting TopMost in the options.
 */
using System.Collections.Generic;
using System.Windows.Forms;

namespace JalleRio.WinForms
{
	public class CustomMessageBox
	{
		/// <summary>
		/// The private constructor leaves the static methods as the only way in.
		/// </summary>
		private CustomMessageBox()
		{
		}

		public static string Show(string pPrompt, IEnumerable<string> pButtonLabels, string pTitle = "Prompt")
		{
			return Show(pPrompt, pButtonLabels, new MessageBoxOptions(), pTitle);
		}

		public static string ShowTopMost(string pPrompt, IEnumerable<string> pButtonLabels, string pTitle = "Prompt")
		{
			return Show(pPrompt, pButtonLabels,
				new MessageBoxOptions { TopMost = true }, pTitle);
		}

		public static string Show(string pPrompt, IEnumerable<string> pButtonLabels, MessageBoxOptions pOptions, string pTitle = "Prompt")
		{
			using (var prv = new CustomMessageBoxPrv(pOptions))
				return prv.Display(pPrompt, pButtonLabels, pTitle);
		}
	}
}
