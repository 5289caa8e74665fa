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
	}
}
