#region Using Statements
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using System.Windows.Forms;
#endregion

namespace Blocktool_Super_Deluxe
{
	/// <summary>
	/// Main class - The window of the tool
	/// </summary>
	public class Main : Form
	{
		#region Variables for Main class

		// The tool's name, which also marks its area in the ROM
		private const string toolname = "Blocktool Super Deluxe";

		// The unheadered offset where the expanded part of the ROM begins
		private const int expandedstart = 0x80000;

		// The size of a RATS tag in bytes
		private const int ratssize = 8;

		private ROM rom = new ROM();
		private BINReader binreader = new BINReader();

		private ListView blocklist;
		private ColumnHeader idcolumn;
		private ColumnHeader filecolumn;
		private Button openbutton;
		private Button insertbutton;
		private Button savebutton;
		private Label statuslabel;
		#endregion

		#region Methods for Main class

		/// <summary>
		/// Makes the window and shows the blocks in blocks.txt.
		/// </summary>
		public Main()
		{
			InitializeComponent();
			ReadBlockList();
		}

		private void InitializeComponent()
		{
			this.blocklist = new ListView();
			this.idcolumn = new ColumnHeader();
			this.filecolumn = new ColumnHeader();
			this.openbutton = new Button();
			this.insertbutton = new Button();
			this.savebutton = new Button();
			this.statuslabel = new Label();
			this.SuspendLayout();
			// 
			// blocklist
			// 
			this.blocklist.Columns.AddRange(new ColumnHeader[] { this.idcolumn, this.filecolumn });
			this.blocklist.FullRowSelect = true;
			this.blocklist.Location = new System.Drawing.Point(12, 41);
			this.blocklist.Name = "blocklist";
			this.blocklist.Size = new System.Drawing.Size(360, 180);
			this.blocklist.View = View.Details;
			this.idcolumn.Text = "Block ID";
			this.idcolumn.Width = 70;
			this.filecolumn.Text = "BIN file";
			this.filecolumn.Width = 270;
			// 
			// openbutton
			// 
			this.openbutton.Location = new System.Drawing.Point(12, 12);
			this.openbutton.Name = "openbutton";
			this.openbutton.Size = new System.Drawing.Size(100, 23);
			this.openbutton.Text = "Open ROM...";
			this.openbutton.Click += new EventHandler(this.OpenButton_Click);
			// 
			// insertbutton
			// 
			this.insertbutton.Enabled = false;
			this.insertbutton.Location = new System.Drawing.Point(118, 12);
			this.insertbutton.Name = "insertbutton";
			this.insertbutton.Size = new System.Drawing.Size(100, 23);
			this.insertbutton.Text = "Insert blocks";
			this.insertbutton.Click += new EventHandler(this.InsertButton_Click);
			// 
			// savebutton
			// 
			this.savebutton.Enabled = false;
			this.savebutton.Location = new System.Drawing.Point(224, 12);
			this.savebutton.Name = "savebutton";
			this.savebutton.Size = new System.Drawing.Size(100, 23);
			this.savebutton.Text = "Save ROM";
			this.savebutton.Click += new EventHandler(this.SaveButton_Click);
			// 
			// statuslabel
			// 
			this.statuslabel.Location = new System.Drawing.Point(12, 227);
			this.statuslabel.Name = "statuslabel";
			this.statuslabel.Size = new System.Drawing.Size(360, 23);
			this.statuslabel.Text = "No ROM loaded.";
			// 
			// Main
			// 
			this.ClientSize = new System.Drawing.Size(384, 256);
			this.Controls.Add(this.blocklist);
			this.Controls.Add(this.openbutton);
			this.Controls.Add(this.insertbutton);
			this.Controls.Add(this.savebutton);
			this.Controls.Add(this.statuslabel);
			this.FormBorderStyle = FormBorderStyle.FixedSingle;
			this.MaximizeBox = false;
			this.Name = "Main";
			this.Text = "Blocktool Super Deluxe";
			this.ResumeLayout(false);
		}

		/// <summary>
		/// Reads blocks.txt in the program folder: a block ID in hex, white space and a BIN file
		/// name on each line; blank lines are skipped.
		/// </summary>
		/// <returns>The blocks, or null after an error box naming the first bad line.</returns>
		private List<BlockInfo> ReadBlockList()
		{
			List<BlockInfo> blocks = new List<BlockInfo>();
			string[] lines = File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "blocks.txt"));
			blocklist.Items.Clear();
			
			for(int i = 0; i < lines.Length; i++)
			{
				string line = lines[i].Trim();
				if(line == "")
				{
					continue;
				}
				
				string[] parts = line.Split(new char[] { ' ', '\t' }, 2, StringSplitOptions.RemoveEmptyEntries);
				int id;
				if(parts.Length != 2 || parts[0].Length > 4 || !int.TryParse(parts[0], NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture, out id))
				{
					MessageBox.Show("Line " + (i + 1) + " of blocks.txt isn't a block ID in hex followed by a BIN file name.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
					return null;
				}
				
				BlockInfo block = new BlockInfo(id, parts[1].Trim());
				blocks.Add(block);
				blocklist.Items.Add(new ListViewItem(new string[] { id.ToString("X"), block.BINFileName }));
			}
			
			return blocks;
		}

		/// <summary>
		/// The size of the body that a RATS tag at the position protects.
		/// </summary>
		/// <returns>The body size, or -1 if there is no valid tag.</returns>
		private static int RATSBodySize(byte[] data, int position)
		{
			if(position < 0 || position + ratssize > data.Length || data[position] != 'S' || data[position + 1] != 'T' || data[position + 2] != 'A' || data[position + 3] != 'R')
			{
				return -1;
			}
			
			int size = data[position + 4] | (data[position + 5] << 8);
			int check = data[position + 6] | (data[position + 7] << 8);
			return ((size ^ 0xFFFF) == check) ? size + 1 : -1;
		}

		/// <summary>
		/// Finds the lowest place in the expanded part where the given number of zero bytes lie
		/// inside one bank and outside every RATS-protected block.
		/// </summary>
		/// <returns>The unheadered offset, or -1 if there is no room.</returns>
		private static int FindFreeSpace(byte[] data, int length)
		{
			int position = expandedstart;
			
			while(position + length <= data.Length)
			{
				int protectedsize = RATSBodySize(data, position);
				if(protectedsize >= 0)
				{
					position += ratssize + protectedsize;
					continue;
				}
				
				if(data[position] != 0)
				{
					position++;
					continue;
				}
				
				int bankend = (position / ROM.BankSize + 1) * ROM.BankSize;
				if(position + length > bankend)
				{
					position = bankend;
					continue;
				}
				
				int end = position;
				while(end < position + length && data[end] == 0)
				{
					end++;
				}
				
				if(end == position + length)
				{
					return position;
				}
				position = end;
			}
			
			return -1;
		}

		/// <summary>
		/// Writes a little-endian number of the given size in bytes.
		/// </summary>
		private static void WriteNumber(byte[] data, ref int position, int value, int size)
		{
			for(int i = 0; i < size; i++)
			{
				data[position++] = (byte)(value >> (8 * i));
			}
		}

		/// <summary>
		/// Inserts every block in blocks.txt into the loaded image as one RATS-protected area:
		/// the name, the number of blocks, each block's ID and the SNES address of its code, then
		/// the code of every block. An area that an earlier insert left is removed first.
		/// </summary>
		private void InsertBlocks()
		{
			List<BlockInfo> blocks = ReadBlockList();
			if(blocks == null)
			{
				return;
			}
			
			List<byte[]> code = new List<byte[]>();
			foreach(BlockInfo block in blocks)
			{
				byte[] bin = binreader.OpenBIN(block);
				if(bin == null)
				{
					return;
				}
				code.Add(bin);
			}
			
			if(rom.ROMStore.Length <= expandedstart)
			{
				MessageBox.Show("This ROM hasn't been expanded. Save a level in Lunar Magic first.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
				return;
			}
			
			byte[] image = (byte[])rom.ROMStore.Clone();
			
			// Remove the area of an earlier insert
			int oldname = General.StringSearch(toolname, image, 0);
			int oldsize = RATSBodySize(image, oldname - ratssize);
			if(oldname >= 0 && oldsize >= 0)
			{
				Array.Clear(image, oldname - ratssize, ratssize + oldsize);
			}
			
			int bodysize = toolname.Length + 2 + 5 * blocks.Count;
			foreach(byte[] bin in code)
			{
				bodysize += bin.Length;
			}
			
			int start = FindFreeSpace(image, ratssize + bodysize);
			if(start < 0)
			{
				MessageBox.Show("There is no free space for the blocks in this ROM.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
				return;
			}
			
			int position = start;
			Encoding.ASCII.GetBytes("STAR").CopyTo(image, position);
			position += 4;
			WriteNumber(image, ref position, bodysize - 1, 2);
			WriteNumber(image, ref position, (bodysize - 1) ^ 0xFFFF, 2);
			Encoding.ASCII.GetBytes(toolname).CopyTo(image, position);
			position += toolname.Length;
			WriteNumber(image, ref position, blocks.Count, 2);
			
			int codeposition = position + 5 * blocks.Count;
			for(int i = 0; i < blocks.Count; i++)
			{
				WriteNumber(image, ref position, blocks[i].BlockID, 2);
				WriteNumber(image, ref position, ((codeposition / ROM.BankSize) << 16) | 0x8000 | (codeposition % ROM.BankSize), 3);
				code[i].CopyTo(image, codeposition);
				codeposition += code[i].Length;
			}
			
			rom.ROMStore = image;
			statuslabel.Text = blocks.Count + " blocks inserted. The ROM is not saved yet.";
		}
		#endregion

		#region Events for Main class

		private void OpenButton_Click(object sender, EventArgs e)
		{
			ROM.OpenROMResult result = rom.OpenROM();
			if(result == ROM.OpenROMResult.Failed)
			{
				return;
			}
			
			statuslabel.Text = rom.ROMSafeFileName + (result == ROM.OpenROMResult.SucceededPatched ? " is patched." : " is not patched yet.");
			insertbutton.Enabled = rom.IsROMLoaded;
			savebutton.Enabled = rom.IsROMLoaded;
		}

		private void InsertButton_Click(object sender, EventArgs e)
		{
			InsertBlocks();
		}

		private void SaveButton_Click(object sender, EventArgs e)
		{
			rom.SaveROM();
			statuslabel.Text = rom.ROMSafeFileName + " saved.";
		}
		#endregion
	}
}
