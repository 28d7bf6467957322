/*
 * Keeps one process-wide list of status sources and joins their current status lines into a single
 * text on request.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace Telbetec.Utils
{
	/// <summary>
	/// Static tool for collecting status lines from different log managers
	/// </summary>
	public static class SStatusLogMemory
	{
		static SStatusLogMemory()
		{
			s_LogList = new List<ILogStatusDisplay>(31);
		}

		static List<ILogStatusDisplay> s_LogList;

		internal static void AddLog(ILogStatusDisplay f_LogDD)
		{
			string LogIdentName = f_LogDD.LogIdentification;
			// Identifications must be unique; a second log with the same name throws instead of
			// being added.
			for (int I = 0; I < s_LogList.Count; I++ )
				if (LogIdentName.Equals(s_LogList[I].LogIdentification))
					throw new ApplicationException("Duplicate log identification");
			s_LogList.Add(f_LogDD);
		}

		internal static void RemoveLog(ILogStatusDisplay f_LogDD)
		{
			// Removing a log that is not in the list does nothing.
			s_LogList.Remove(f_LogDD);
		}

		public static string GetStatusList()
		{
			if (s_LogList == null)
				return null;

			StringBuilder strAns = new StringBuilder(150);
			for (int I = 0; I < s_LogList.Count; I++)
			{
				string singleLine = s_LogList[I].StatusLineText;
				if (!string.IsNullOrEmpty(singleLine))
				{
					// Empty lines are skipped and the rest are joined with a newline, so the lines
					// A, empty and B give A, newline, B.
					if (strAns.Length > 0)
						strAns.Append('\n');
					strAns.Append(singleLine);
				}
			}

			return strAns.ToString();
		}

	}
}
