/*
 * Pairs a WinForms DialogResult with a typed payload, so one return value carries both.
 */
using System.Windows.Forms;

namespace JalleRio.WinForms
{
	public class DialogResultWithPayload<TPayload>
	{
		public DialogResult DialogResult { get; set; }
		public TPayload Payload { get; set; }

		public DialogResultWithPayload(DialogResult pResult, TPayload pPayload)
		{
			DialogResult = pResult;
			Payload = pPayload;
		}
	}
}
