using System;
using System.Text;

namespace Bin
{
	/// <summary>
	/// Converts a string of binary digits into hexadecimal digits, four bits a digit, from the left (a last group of
	/// fewer than four bits is filled with zeros on the right), as the SGTIN is written to a tag.
	/// </summary>
	public static class Conversion
	{
		public static string BinToHex(string bin)
		{
			var hex = new StringBuilder();
			for (int i = 0; i < bin.Length; i += 4)
				hex.Append(Convert.ToInt32(bin.Substring(i, Math.Min(4, bin.Length - i)).PadRight(4, '0'), 2).ToString("X"));
			return hex.ToString();
		}
	}
}
