#region Using Statements
using System;
using System.Text;
#endregion

namespace Blocktool_Super_Deluxe
{
	/// <summary>
	/// General class - Helpers used across the tool
	/// </summary>
	public static class General
	{
		#region Methods for General class

		/// <summary>
		/// Finds the ASCII bytes of a text in the data.
		/// </summary>
		/// <returns>The index of the first match at or after start, or -1 if there is none.</returns>
		public static int StringSearch(string text, byte[] data, int start)
		{
			byte[] pattern = Encoding.ASCII.GetBytes(text);
			
			for(int i = start; i <= data.Length - pattern.Length; i++)
			{
				int j = 0;
				while(j < pattern.Length && data[i + j] == pattern[j])
				{
					j++;
				}
				
				if(j == pattern.Length)
				{
					return i;
				}
			}
			
			return -1;
		}
		#endregion
	}
}
