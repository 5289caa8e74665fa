using System.Drawing;
using System.Windows.Forms;

namespace JalleRio.WinForms
{
	/// <summary>
	/// Asks the user for one line of text.
	/// </summary>
	public class PromptForm : Form
	{
		private readonly TextBox mValue;

		/// <summary>
		/// Private so the form is only used through its static prompt.
		/// </summary>
		private PromptForm(string pValue, string pPrompt, string pTitle)
		{
			Text = pTitle;
			FormBorderStyle = FormBorderStyle.FixedDialog;
			StartPosition = FormStartPosition.CenterScreen;
			MinimizeBox = false;
			MaximizeBox = false;
			ShowInTaskbar = false;
			ClientSize = new Size(360, 110);

			mValue = new TextBox { Text = pValue, Location = new Point(12, 36), Width = 336 };
			var ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Location = new Point(192, 72) };
			var cancel = new Button { Text = "Cancel", Location = new Point(273, 72) };
			AcceptButton = ok;
			CancelButton = cancel;
			Controls.Add(new Label { Text = pPrompt, Location = new Point(12, 12), AutoSize = true });
			Controls.Add(mValue);
			Controls.Add(ok);
			Controls.Add(cancel);
		}

		/// <summary>
		/// Shows pValue for editing; on OK pValue receives the edited text, otherwise it is left as it was.
		/// </summary>
		public static DialogResult PromptForSingleLineString(ref string pValue, string pPrompt, string pTitle)
		{
			using (var form = new PromptForm(pValue, pPrompt, pTitle))
			{
				var result = form.ShowDialog();
				if (result == DialogResult.OK)
					pValue = form.mValue.Text;
				return result;
			}
		}
	}
}
