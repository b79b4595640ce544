#region Using Statements
using System;
using System.Windows.Forms;
#endregion

namespace Blocktool_Super_Deluxe
{
	/// <summary>
	/// Class that launches the application
	/// </summary>
	static class Program
	{
		/// <summary>
		/// The main entry point for the application.
		/// </summary>
		[STAThread]
		static void Main()
		{
			Application.EnableVisualStyles();
			// Must run before any window is created, otherwise it throws.
			Application.SetCompatibleTextRenderingDefault(false);
			Application.Run(new Main());
		}
	}
}
