using System;

namespace Telbetec.Utils
{
	/// <summary>
	/// Class managing the lifetime of console log for debug purposes
	/// It creates ls handles and writes debug messages, but the ls log should not be
	/// delivered to customer. So the ls logging is not started by default. 
	/// It must by manually set.
	/// This class can register itself on any console writer class hooked in StateLogMemory
	/// </summary>
	internal sealed class CConsoleLog : ITextLogWriter, IObjConsoleDisplayData
	{
		/// <summary>
		/// Registers itself with SConsoleWriter on construction; Dispose must be called to
		/// unregister.
		/// </summary>
		public CConsoleLog(ILogIdentification f_LogingClass)
		{
			m_LogIdentName = f_LogingClass.LogIdentification;
			SConsoleWriter.AddLog(this);
		}
		string m_LogIdentName;

		#region ITextLogWriter Members

		/// <summary>
		/// An empty text only ends the console line. Tabs are shown as '→'.
		/// </summary>
		void ITextLogWriter.WriteFinished(string f_Text)
		{
			if (string.IsNullOrEmpty(f_Text))
				SConsoleWriter.NewLine();
			else
				SConsoleWriter.WriteFinished(this, f_Text.Replace('\t', '→'));
		}
		void ITextLogWriter.WriteProgress(string f_Text)
		{
			if (!string.IsNullOrEmpty(f_Text))
				f_Text = f_Text.Replace('\t', '→');
			SConsoleWriter.WriteProgress(this, f_Text);
		}

		/// <summary>
		/// Names are matched case-insensitively; unknown or null names return false.
		/// </summary>
		bool ITextLogWriter.SetConfigValue(string f_CfgName, string f_CfgVal)
		{
			if (f_CfgName == null)
				return false;
			switch (f_CfgName.ToUpper())
			{
				case "PRINTBEFORE":
					m_PrintBefore = f_CfgVal;
					return true;
				case "PRINTAFTER":
					m_PrintAfter = f_CfgVal;
					return true;
				case "PRINTBEFOREADV":
					m_PrintBeforeAdv = f_CfgVal;
					return true;
				case "PRINTAFTERADV":
					m_PrintAfterAdv = f_CfgVal;
					return true;
				default:
					break;
			}
			return false;
		}

		string ITextLogWriter.Type
		{
			get { return "con"; }
		}

		void ITextLogWriter.ClearLog()
		{
		}

		#endregion

		string m_PrintBefore;
		string m_PrintAfter;
		string m_PrintBeforeAdv;
		string m_PrintAfterAdv;

		string IObjConsoleDisplayData.PrintBefore
		{
			// The basic and "Adv" parts are joined, and a null part adds nothing.
			get { return m_PrintBefore+m_PrintBeforeAdv; }
		}
		string IObjConsoleDisplayData.PrintAfter
		{
			get { return m_PrintAfter+m_PrintAfterAdv; }
		}


		#region ILogIdentification Members

		string ILogIdentification.LogIdentification
		{
			get { return m_LogIdentName; }
		}

		#endregion

		#region IDisposable Members

		public void Dispose()
		{
			SConsoleWriter.RemoveLog(this);
		}

		#endregion
	}
}
