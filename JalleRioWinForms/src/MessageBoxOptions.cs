namespace JalleRio.WinForms
{
	/// <summary>
	/// How a dialog is shown. A Width or Height of 0 (unset) keeps the dialog's own size.
	/// </summary>
	public class MessageBoxOptions
	{
		public bool TopMost { get; set; }
		public int Width { get; set; }
		public int Height { get; set; }

		internal void ApplyTo(System.Windows.Forms.Form pForm)
		{
			pForm.TopMost = TopMost;
			if (Width > 0)
				pForm.Width = Width;
			if (Height > 0)
				pForm.Height = Height;
		}
	}
}
