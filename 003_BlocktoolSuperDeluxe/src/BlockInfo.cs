namespace Blocktool_Super_Deluxe
{
	/// <summary>
	/// BlockInfo class - One line of blocks.txt
	/// </summary>
	public class BlockInfo
	{
		#region Variables and properties for BlockInfo class

		private int blockid;

		/// <summary>
		/// The Map16 tile number the block takes.
		/// </summary>
		public int BlockID
		{
			get
			{
				return blockid;
			}
		}

		private string binfilename;

		/// <summary>
		/// The block's BIN file; a relative name is taken from the program folder.
		/// </summary>
		public string BINFileName
		{
			get
			{
				return binfilename;
			}
		}
		#endregion

		/// <summary>
		/// Makes the information of one block.
		/// </summary>
		public BlockInfo(int blockid, string binfilename)
		{
			this.blockid = blockid;
			this.binfilename = binfilename;
		}
	}
}
