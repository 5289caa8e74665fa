using System.Drawing;
using System.Windows.Forms;

namespace JalleRio.WinForms
{
	/// <summary>
	/// A resizable dialog for text too long for a message box: read-only and scrollable.
	/// </summary>
	public static class BigMessageBox
	{
		public static void Show(string pText, string pPrompt, string pTitle, MessageBoxOptions pOptions)
		{
			using (var form = new Form { Text = pTitle, StartPosition = FormStartPosition.CenterScreen, ShowInTaskbar = false, Size = new Size(500, 350) })
			{
				pOptions.ApplyTo(form);

				var close = new Button { Text = "Close", Dock = DockStyle.Bottom };
				form.CancelButton = close;
				// Docking runs from the last control added, so the fill comes first.
				form.Controls.Add(new TextBox { Text = pText, Multiline = true, ReadOnly = true, WordWrap = false, ScrollBars = ScrollBars.Both, Dock = DockStyle.Fill });
				if (pPrompt != "")
					form.Controls.Add(new Label { Text = pPrompt, Dock = DockStyle.Top, AutoSize = true, Padding = new Padding(6) });
				form.Controls.Add(close);
				form.ShowDialog();
			}
		}
	}
}
