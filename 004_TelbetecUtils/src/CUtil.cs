using System;
using System.Collections.Generic;

namespace Telbetec.Utils
{
	/// <summary>
	/// General static functions
	/// </summary>
	internal static class CUtil
	{
		/// <summary>
		/// True when the text holds a control character below space other than tab; null counts as
		/// not binary.
		/// </summary>
		public static bool IsTextBinary(string f_Text)
		{
			if (f_Text == null)
				return false;
			foreach (char c in f_Text)
				if (c < ' ' && c != '\t') // Tab is special char, but not bad
					return true;
			return false;
		}

		/// <summary>
		/// Separate string on first occurrence of separator character. 
		/// </summary>
		public static string SeparateStr(ref string f_InStr, char f_Separator)
		{
			if (f_InStr == null)
				return null;

			string outStr;
			int pos = f_InStr.IndexOf(f_Separator); // separator is not at present find it  

			if (pos < 0)
			{   // No separator found set work string to null
				outStr = f_InStr;
				f_InStr = null;
			}
			else if (pos > 0)
			{   // We found not empty string. Copy it to outStr and remove this element 
				outStr = f_InStr.Substring(0, pos);
				f_InStr = f_InStr.Remove(0, pos + 1);
			}
			else
			{   // We found empty string, so just remove this element
				outStr = "";
				f_InStr = f_InStr.Remove(0, 1);
			}

			return outStr;
		}
	}


	/// <summary>
	/// Reflected CRC-32 with polynomial 0x04C11DB7, start value 0xFFFFFFFF and final XOR; one
	/// instance accumulates over several blocks.
	/// </summary>
	internal class CCRC32
	{
		private uint m_dwCRC32 = 0xFFFFFFFF;

		private static uint[] s_adwTable = null;

		private static uint ReverseBites(uint InNum, byte ReversCount)
		{
			uint RetVal = 0;
			for (; ReversCount > 0; ReversCount--)
			{
				RetVal = (RetVal << 1) | (InNum & 1);
				InNum >>= 1;
			}
			return RetVal;
		}


		/// <summary>
		/// Builds the table from bit-reversed MSB-first entries, which gives the reflected table;
		/// the table is built lazily without locking and shared only once it is complete.
		/// </summary>
		private static void SInitTable()
		{
			if (s_adwTable != null)
				return;

			uint[] adwTable = new uint[256];
			uint dwCRC32Poly = 0x04C11DB7;

			for (uint iBytePos = 0; iBytePos <= 255; iBytePos++)
			{
				adwTable[iBytePos] = ReverseBites(iBytePos, 8) << 24;
				for (byte j = 0; j < 8; j++)
					adwTable[iBytePos] = (adwTable[iBytePos] << 1) ^ (((adwTable[iBytePos] & 0x80000000) != 0) ? dwCRC32Poly : 0);
				adwTable[iBytePos] = ReverseBites(adwTable[iBytePos], 32);
			}
			s_adwTable = adwTable;
		}


		public void CalculateDataBlock(byte[] BytesArray)
		{
			if (s_adwTable == null)
				SInitTable();

			for (uint i = 0; i < BytesArray.Length; i++)
				m_dwCRC32 = (m_dwCRC32 >> 8) ^ (s_adwTable[((m_dwCRC32 & 0x000000FF) ^ BytesArray[i])]);
		}

		public uint GetCRC32Value()
		{
			return m_dwCRC32 ^ 0xFFFFFFFF;
		}

	}
}
