/*
 * Tests the library's modal dialogs by showing each one on a background STA thread while a timer
 * on that same thread finds the open form and acts as the user: it reads controls, edits text and
 * clicks a button by its label. Values seen inside the dialog are copied to locals and asserted
 * only after the thread ends. A dialog that never closes fails its test after 15 seconds instead
 * of hanging it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using JalleRio.WinForms;
using Xunit;

namespace JalleRio.WinForms.Tests
{
	public class DialogTests
	{
		/// <summary>
		/// Runs pShow on its own STA thread; once its dialog is open, pUser acts on it like a user would.
		/// </summary>
		private static void Drive(Action pShow, Action<Form> pUser)
		{
			var thread = new Thread(() =>
			{
				// The timer is created on the dialog's thread, so its Tick runs inside the modal
				// loop that ShowDialog starts, on the form's own thread.
				var timer = new System.Windows.Forms.Timer { Interval = 50 };
				timer.Tick += (s, e) =>
				{
					// Checking InvokeRequired skips open forms whose handles belong to other
					// threads.
					var form = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible && !f.InvokeRequired);
					if (form == null)
						return;
					// The timer stops before pUser acts, so a later tick cannot drive the same
					// dialog a second time.
					timer.Stop();
					pUser(form);
				};
				timer.Start();
				pShow();
				// pShow returns only after the dialog has closed.
				timer.Dispose();
			});
			// As a background thread, a dialog stuck open does not keep the test process alive
			// after Join gives up.
			thread.IsBackground = true;
			thread.SetApartmentState(ApartmentState.STA);
			thread.Start();
			Assert.True(thread.Join(15000), "the dialog did not close");
		}

		private static IEnumerable<Control> All(Control pParent)
		{
			// Walks depth-first, each control before its children, so buttons nested in panels are
			// found too.
			return pParent.Controls.Cast<Control>().SelectMany(c => new[] { c }.Concat(All(c)));
		}

		private static void Press(Form pForm, string pLabel)
		{
			// Single throws if no button, or more than one, has this text.
			All(pForm).OfType<Button>().Single(b => b.Text == pLabel).PerformClick();
		}

		[Fact]
		public void CustomMessageBox_ShowReturnsPressedLabel()
		{
			string result = null, title = null;
			bool topMost = true;
			Drive(() => result = CustomMessageBox.Show("Save changes?", new[] { "Yes", "No", "Later" }, "Save"),
				f => { title = f.Text; topMost = f.TopMost; Press(f, "No"); });
			Assert.Equal("No", result);
			Assert.Equal("Save", title);
			Assert.False(topMost);
		}

		[Fact]
		public void CustomMessageBox_ShowTopMostIsTopMost()
		{
			string result = null;
			bool topMost = false;
			Drive(() => result = CustomMessageBox.ShowTopMost("Continue?", new[] { "Go" }),
				f => { topMost = f.TopMost; Press(f, "Go"); });
			Assert.Equal("Go", result);
			Assert.True(topMost);
		}

		[Fact]
		public void BigMessageBox_ShowsTextReadOnlyAndCloses()
		{
			var text = "line 1" + Environment.NewLine + "line 2";
			string boxText = null;
			var readOnly = false;
			var scrollBars = ScrollBars.None;
			var size = default(System.Drawing.Size);
			Drive(() => BigMessageBox.Show(text, "", "Errors", new MessageBoxOptions { Width = 600, Height = 400 }),
				f =>
				{
					size = f.Size;
					var box = All(f).OfType<TextBox>().Single();
					boxText = box.Text;
					readOnly = box.ReadOnly;
					scrollBars = box.ScrollBars;
					Press(f, "Close");
				});
			Assert.Equal(text, boxText);
			Assert.True(readOnly);
			Assert.Equal(ScrollBars.Both, scrollBars);
			Assert.Equal(new System.Drawing.Size(600, 400), size);
		}

		[Theory]
		[InlineData("OK", DialogResult.OK, "New name")]
		[InlineData("Cancel", DialogResult.Cancel, "Old name")]
		public void PromptForm_OkReturnsEditedTextCancelKeepsValue(string pButton, DialogResult pExpected, string pExpectedValue)
		{
			var value = "Old name";
			string shown = null;
			var result = DialogResult.None;
			// The box text is always changed, so the Cancel case shows that the edit is discarded.
			Drive(() => result = PromptForm.PromptForSingleLineString(ref value, "Enter a new name", "Rename"),
				f =>
				{
					var box = All(f).OfType<TextBox>().Single();
					shown = box.Text;
					box.Text = "New name";
					Press(f, pButton);
				});
			Assert.Equal("Old name", shown);
			Assert.Equal(pExpected, result);
			Assert.Equal(pExpectedValue, value);
		}
	}
}
