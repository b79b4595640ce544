/*
 * Reads the whole BIN file named by a BlockInfo into a byte array. A missing file, an access error
 * or an invalid name is reported in an error dialog instead of being thrown.
 */
#region Using Statements
using System;
#endregion

namespace Blocktool_Super_Deluxe
{
	/// <summary>
	/// BINReader class
	/// Used to open BIN files
	/// </summary>
	public class BINReader
	{
		public byte[] OpenBIN(BlockInfo bi)
		{
			// Sets the process-wide current directory, so a relative BINFileName resolves against
			// the executable's folder, as do later relative paths elsewhere.
			System.IO.Directory.SetCurrentDirectory(System.Windows.Forms.Application.StartupPath);
			byte[] r = null;
			
			if(System.IO.File.Exists(bi.BINFileName))
			{	
				try
				{
					r = System.IO.File.ReadAllBytes(bi.BINFileName);
				}
				
				catch(System.IO.FileNotFoundException)
				{
					System.Windows.Forms.MessageBox.Show("File \"" + bi.BINFileName + "\" for block ID " + bi.BlockID + " does not exist.", "Error", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
				}
	
				catch(UnauthorizedAccessException)
				{
					System.Windows.Forms.MessageBox.Show("File \"" + bi.BINFileName + "\" for block ID " + bi.BlockID + " is read only and can't be accessed", "Error", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
				}
				
				catch(System.ArgumentException)
				{
					System.Windows.Forms.MessageBox.Show("An invalid filename was entered for block ID " + bi.BlockID + ".", "Error", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
				}
			}
			
			else
			{
				System.Windows.Forms.MessageBox.Show("File \"" + bi.BINFileName + "\" for block ID " + bi.BlockID + " does not exist.", "Error", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error);
			}
			
			// Stays null after any reported error, so callers must check for null before using the
			// bytes.
			return r;
		}
	}
}
