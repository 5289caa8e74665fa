using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace JalleRio.WinForms
{
	/// <summary>
	/// The window behind CustomMessageBox: a prompt above one button per label.
	/// </summary>
	internal class CustomMessageBoxPrv : Form
	{
		private string mPressed;

		public CustomMessageBoxPrv(MessageBoxOptions pOptions)
		{
			FormBorderStyle = FormBorderStyle.FixedDialog;
			StartPosition = FormStartPosition.CenterScreen;
			MinimizeBox = false;
			MaximizeBox = false;
			ShowInTaskbar = false;
			Size = new Size(400, 180);
			pOptions.ApplyTo(this);
		}

		/// <summary>
		/// Shows the dialog modally and returns the label of the button pressed, or null when the
		/// window is closed without one.
		/// </summary>
		public string Display(string pPrompt, IEnumerable<string> pButtonLabels, string pTitle)
		{
			Text = pTitle;
			var buttons = new FlowLayoutPanel { Dock = DockStyle.Bottom, AutoSize = true, FlowDirection = FlowDirection.RightToLeft, Padding = new Padding(6) };
			// RightToLeft flow puts the first label rightmost, so add them in reverse to keep their order.
			var labels = new List<string>(pButtonLabels);
			labels.Reverse();
			foreach (var label in labels)
			{
				var button = new Button { Text = label, AutoSize = true };
				button.Click += (s, e) => { mPressed = label; Close(); };
				buttons.Controls.Add(button);
			}
			// Docking runs from the last control added, so the fill comes first.
			Controls.Add(new Label { Text = pPrompt, Dock = DockStyle.Fill, Padding = new Padding(12) });
			Controls.Add(buttons);
			ShowDialog();
			return mPressed;
		}
	}
}
