/*
 * Appends each message as a timestamped line to a text file, opening the file on the first write
 * and flushing after every line; progress text and finished text are written the same way.
 */
using System;
using System.IO;

namespace Telbetec.Utils
{
	internal sealed class CFileLog : ITextLogWriter
	{
		public CFileLog(string f_FileName)
		{
			m_FileName = f_FileName;
		}
		string m_FileName;
		StreamWriter m_OutWriter;

		/// <summary>
		/// Add date and time to the begining of text
		/// </summary>
		internal static string AddDateTime(string msg)
		{
			try
			{
				if (msg == null)
					return null;

				// Uses the current culture's short date and long time patterns, which gives lines
				// like date time # message.
				string date = DateTime.Now.ToString("d");
				string time = DateTime.Now.ToString("T");

				return date + " " + time + " # " + msg;
			}
			catch { return msg; }
		}

		#region Open/Close functions

		/// <summary>
		/// Open the %Log file for writting
		/// </summary>
		/// <returns>Retval for writting to this log</returns>
		private bool TestWriter()
		{
			try
			{
				if (m_OutWriter != null)
					return true;

				// Opens in append mode, so earlier log content is kept.
				m_OutWriter = new StreamWriter(m_FileName, true);
				return (m_OutWriter != null);
			}
			catch
			{
				return false;
			}
		}


		private bool Close()
		{
			try
			{
				if (m_OutWriter == null)
					return true;

				m_OutWriter.Close();
				m_OutWriter.Dispose();
				m_OutWriter = null;
				return true;
			}
			catch
			{
				// The writer is dropped even when closing fails, so a later write opens a new one.
				m_OutWriter = null;
				return false;
			}
		}

		#endregion

		#region ITextLogWriter methods

		void ITextLogWriter.WriteFinished(string f_Text)
		{
			try
			{
				if (TestWriter())
					m_OutWriter.WriteLine(AddDateTime(f_Text));
				if (m_OutWriter != null)
					m_OutWriter.Flush();
			}
			catch { }
		}
		void ITextLogWriter.WriteProgress(string f_Text)
		{
			try
			{
				if (TestWriter())
					m_OutWriter.WriteLine(AddDateTime(f_Text));
				if (m_OutWriter != null)
					m_OutWriter.Flush();
			}
			catch { }
		}

		bool ITextLogWriter.SetConfigValue(string f_CfgName, string f_CfgVal)
		{
			// Nothing in this log can be configured, so every name is rejected.
			return false;
		}

		string ITextLogWriter.Type
		{
			get { return "file:" + m_FileName; }
		}
		void ITextLogWriter.ClearLog()
		{
		}

		#endregion

		#region IDisposable Members

		public void Dispose()
		{
			Close();
		}

		#endregion
	}
}
