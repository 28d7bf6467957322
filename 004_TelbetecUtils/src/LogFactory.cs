using System;

namespace Telbetec.Utils
{
    /// <summary>
    /// Can create logging classes for writing in the TELBETEC standard
    /// </summary>
    public class LogFactory
    {
		/// <summary>
		/// Function create the event log file writer with the aditional
		/// debug messages console log writer
		/// </summary>
		/// <param name="f_LogIdentName">TELBETEC standard conform string for log identification eg. "efi.cfg_gen"</param>
		public static IEventLogMsg CreateEventLog(string f_LogIdentName)
		{ return new CEventLog(f_LogIdentName); }

		/// <summary>
		/// Creates the logger that records connection, read and send events for communication
		/// endpoints.
		/// </summary>
		public static IDataCommLogMsg CreateDataCommLog(string f_LogIdentName)
		{ return new CDataCommLog(f_LogIdentName); }
    }

    /// <summary>
    /// Log writer which discards all messages
    /// </summary>
	internal sealed class CNulLogWriter : IStateLogMsg, IEventLogMsg, IDataCommLogMsg
	{

		#region INullConsoleLog methods

		void IStateLogMsg.SetState(string f_StateName)
		{
		}

		void IEventLogMsg.WriteEvent(string f_Msg)
		{
		}

		void IEventLogMsg.WriteEvent(string f_Msg, params string[] f_rgParams)
		{
		}

		void IEventLogMsg.WriteError(string f_ErrorText)
		{
		}
		void IEventLogMsg.WriteError(string f_ErrorText, params string[] f_rgParams)
		{
		}

		void IEventLogMsg.WriteError(System.Exception f_Exception)
		{
		}

		void IEventLogMsg.ClearLog()
		{
		}

		// IDataCommLog methods **************************

		void IDataCommLogMsg.Connect(object f_ConnectPoint)
		{
		}
		void IDataCommLogMsg.Disconnect(object f_ConnectPoint)
		{
		}

		void IDataCommLogMsg.ConnectionError(object f_ConnectPoint, string f_ErrorText)
		{
		}

		void IDataCommLogMsg.ConnectionError(object f_ConnectPoint, string f_ErrorText, params string[] f_rgParams)
		{
		}

		void IDataCommLogMsg.ConnectionError(object f_ConnectPoint, System.Exception f_Exception)
		{
		}


		void IDataCommLogMsg.ReadStart(object f_ConnectPoint)
		{
		}

		void IDataCommLogMsg.ReadedData(object f_ConnectPoint, string f_ReadedData, bool f_ReadFinished)
		{
		}

		void IDataCommLogMsg.ReadEnd(object f_ConnectPoint)
		{
		}

		void IDataCommLogMsg.ReadError(object f_ConnectPoint, string f_ErrorText)
		{
		}

		void IDataCommLogMsg.ReadError(object f_ConnectPoint, string f_ErrorText, params string[] f_rgParams)
		{
		}

		void IDataCommLogMsg.ReadError(object f_ConnectPoint, System.Exception f_Exception)
		{
		}


		void IDataCommLogMsg.SendStart(object f_ConnectPoint)
		{
		}
		void IDataCommLogMsg.SendEnd(object f_ConnectPoint)
		{
		}

		void IDataCommLogMsg.SendData(object f_ConnectPoint, string f_SentData, bool f_SendFinished)
		{
		}
		
		void IDataCommLogMsg.SendError(object f_ConnectPoint, string f_ErrorText)
		{
		}

		void IDataCommLogMsg.SendError(object f_ConnectPoint, string f_ErrorText, params string[] f_rgParams)
		{
		}

		void IDataCommLogMsg.SendError(object f_ConnectPoint, System.Exception f_Exception)
		{
		}

		void IDataCommLogMsg.ClearLog()
		{
		}

		/// <summary>
		/// Do nothing, because we don't have ls file.
		/// </summary>
		void IDisposable.Dispose()
		{
		}
		#endregion
	}
}
