using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

namespace Blocktool_Super_Deluxe.Tests
{
	/// <summary>
	/// Answers the dialogs the tool opens while a test clicks its buttons: a file dialog gets
	/// FileName and Open, a message box is counted and closed.
	/// </summary>
	public sealed class DialogAnswerer : IDisposable
	{
		private readonly Timer timer = new Timer();
		public string FileName;
		public int Boxes;

		public DialogAnswerer()
		{
			timer.Interval = 100;
			timer.Tick += Answer;
			timer.Start();
		}

		private void Answer(object sender, EventArgs e)
		{
			foreach(Form f in Application.OpenForms.Cast<Form>().ToArray())
			{
				if(f.GetType().Name == "DialogForm")
				{
					f.Controls.OfType<ComboBox>().First(c => c.GetType() == typeof(ComboBox) && c.DropDownStyle == ComboBoxStyle.DropDown).Text = FileName;
					f.Controls.OfType<Button>().First(b => b.Text == "Open").PerformClick();
				}
				else if(f.Modal)
				{
					Boxes++;
					f.Close();
				}
			}
		}

		public void Dispose()
		{
			timer.Dispose();
		}
	}
}
