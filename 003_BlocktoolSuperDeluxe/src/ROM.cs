#region Using Statements
using System;
using System.IO;
using System.Windows;
using System.Windows.Forms;
#endregion

namespace Blocktool_Super_Deluxe
{
	/// <summary>
	/// ROM class - Used for the ROM in general
	/// </summary>
	public class ROM
	{	
		/// <summary>
		/// An enumeration used when opening a ROM.
		/// </summary>
		public enum OpenROMResult
		{
			/// <summary>
			/// Patched means the tool's own name string was already found in the image; both
			/// success values leave the image loaded.
			/// </summary>
			SucceededPatched, SucceededUnpatched, Failed
		}
	
		#region Variables and properties for ROM class

		//The header size in bytes
		private const int headersize = 512;

		// The size of a bank (lorom) in bytes
		private const int banksize = 32768;
	
		/// <summary> 
		/// Contains the size of an SNES ROM bank (LoROM).
		/// </summary> 
		public static int BankSize
		{ 
			get
			{
				return banksize;
			}
		}
		
		// The string that marks a ROM saved in Lunar Magic
		private const string lmstring = "Lunar Magic";

		// The offset of the string
		private const int lmstringoffset = 520352;

		/// <summary>
		/// Set only after a successful open and never cleared afterwards.
		/// </summary>
		private bool isromloaded;
		
		/// <summary>Used to determine if a ROM has been loaded</summary>
		public bool IsROMLoaded
		{
                get
                {
                       return isromloaded;
                }

           }
           
           private string romfilename;
           
           /// <summary>
           /// Contains the full path of the ROM file.
           /// </summary>
	     public string ROMFileName
		{	
			get
			{
				return romfilename;
			}
		}
		
		private string romsafefilename;
		
		/// <summary>
		/// Contains the name of the ROM file (without path).
		/// </summary>
	     	public string ROMSafeFileName
		{	
			get
			{
				return romsafefilename;
			}
		}
		
		private byte[] romstore;
		
		/// <summary>
		/// Contains the ROM itself.
		/// </summary>
		public byte[] ROMStore
		{
			get
			{
				return romstore;
			}
			
			set
			{
				romstore = value;
			}
		}
				
		private byte[] romstorecopy;
		private bool hasHeader;
		const string romfilter = "SNES ROMs (*.smc, *.fig, *.bin) | *.smc;*.fig;*.bin| All Files (*.*)|*.*";
		#endregion
		
		#region Methods for ROM class
		
		/// <summary>
		/// Open the ROM.
		/// </summary>
		public OpenROMResult OpenROM()
		{
			OpenFileDialog romopen = new OpenFileDialog();
			romopen.Filter = romfilter;
			
			if(romopen.ShowDialog() == DialogResult.OK)
			{
				try
				{
					FileStream romstream = new FileStream(romopen.FileName,FileMode.Open);
					
					// Check if there is a 512 byte header by checking the filesize
					bool header = ((romstream.Length % banksize) == headersize);
					
					// Move the stream past the header if there is one
					romstream.Seek(header ? headersize : 0,SeekOrigin.Begin);
					
					BinaryReader romReader;
					romReader = new BinaryReader(romstream);
					// Example: a 524,800-byte file leaves 512 after dividing by 32,768, so it
					// counts as headered and 524,288 bytes are read.
					byte[] store = romReader.ReadBytes((int) romstream.Length - (header ? headersize : 0));
					
					// Search for the Lunar Magic string, if the string isn't found give up
					if(General.StringSearch(lmstring, store, 0) != lmstringoffset)
					{
						MessageBox.Show("This isn't a SMW ROM that has been saved in Lunar Magic", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
						romstream.Close();
						return OpenROMResult.Failed;
					}

					// Only an accepted file replaces the loaded image
					hasHeader = header;
					romstore = store;
					
					// Snapshot of the image as loaded; SaveROM compares against it byte by byte,
					// so both arrays must keep the same length.
					romstorecopy = new byte[romstore.Length];
					Array.Copy(romstore, 0, romstorecopy, 0, romstore.Length);

					// Get the ROM file name
					romfilename = romopen.FileName;
					romsafefilename = new FileInfo(romfilename).Name;
					
					isromloaded = true;
					
					// Check if it's patched or unpatched
					if(General.StringSearch("Blocktool Super Deluxe", romstore, 0) >= 0)
					{
						romstream.Close();
						return OpenROMResult.SucceededPatched;
					}
					
					else
					{
						romstream.Close();
						return OpenROMResult.SucceededUnpatched;
					}

				}
				
				catch(UnauthorizedAccessException)
				{
					MessageBox.Show("Application doesn't have authorized access", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
					return OpenROMResult.Failed;
				}

				catch(IOException)
				{
					MessageBox.Show("The file is being used by another process or is otherwise inaccessible", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
					return OpenROMResult.Failed;
				}
			}
		
			else		
			{
				return OpenROMResult.Failed;
			}
		}
	
		/// <summary>
		/// Save the ROM.
		/// </summary>
		public void SaveROM() 
		{
			FileStream romstream;

			try
			{
				// FileMode.Open needs the file to still exist; it is updated in place and never
				// recreated.
				romstream = new FileStream(romfilename,FileMode.Open);
			}

			catch(FileNotFoundException)
			{
				MessageBox.Show("The file has been moved since it has been opened", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
				return;
			}

			catch(IOException)
			{
				MessageBox.Show("The file is being used by another process or is otherwise inaccessible", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
				return;
			}
			
			// Go past the 512 byte header if it exists or go past nothing
			romstream.Seek(hasHeader ? headersize : 0, SeekOrigin.Begin);

			// Only the first romstore.Length bytes after the header are read and written back;
			// anything beyond them is left untouched.
			byte[] tempstore = new byte[romstore.Length];

			// Get the original contents of the file
			romstream.Read(tempstore,0,romstore.Length);
			
			// Have the tempstore copy the actual romstore, but only for the stuff that has changed, this prevents our application from
			// overwriting changes made to the rom while our app is running.
			for(int i = 0; i < romstore.Length; i++)
			{
			    if(romstore[i] != romstorecopy[i])
			    {
				    tempstore[i] = romstore[i];
			    }
			}		
			
			// Go past the 512 byte header if it exists or go past nothing so it can write the new stuff to the file
			romstream.Seek(hasHeader ? headersize : 0, SeekOrigin.Begin);

			// Write the new stuff into the file
			romstream.Write(tempstore, 0, romstore.Length);

			// Copy the romstore to the romstorecopy so that way when the ROM gets saved again it'll only overwrite the stuff you changed
			Array.Copy(romstore, 0, romstorecopy, 0, romstore.Length);
			
			romstream.Close();
		}
		#endregion
	}
}
