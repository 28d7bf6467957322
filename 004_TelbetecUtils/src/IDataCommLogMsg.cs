using System;

namespace Telbetec.Utils
{
	/// <summary>
	/// Writes messages about data communication
	/// </summary>
	/// <remarks>
	/// For use with the ELIDataCommLog.
	/// <para>
	/// An event log is used to store information on the start of communications and errors that can be used by users, 
	/// administrators and system technicians. 
	/// It is intended to provide a record of communications between components of a system.
	/// </para>
	/// </remarks>
	public interface IDataCommLogMsg : IDisposable
	{
		void Connect(object f_ConnectPoint);
		void Disconnect(object f_ConnectPoint);
		void ConnectionError(object f_ConnectPoint, string f_ErrorText);
		void ConnectionError(object f_ConnectPoint, string f_ErrorText, params string[] f_rgParams);
		void ConnectionError(object f_ConnectPoint, Exception f_Exception);

		void ReadStart(object f_ConnectPoint);
		/// <summary>
		/// f_ReadFinished marks the last part of a read that arrives in several pieces.
		/// </summary>
		void ReadedData(object f_ConnectPoint, string f_ReadedData, bool f_ReadFinished);
		void ReadEnd(object f_ConnectPoint);
		void ReadError(object f_ConnectPoint, string f_ErrorText);
		void ReadError(object f_ConnectPoint, string f_ErrorText, params string[] f_rgParams);
		void ReadError(object f_ConnectPoint, Exception f_Exception);

		void SendStart(object f_ConnectPoint);
		/// <summary>
		/// f_SendFinished marks the last part of a send that goes out in several pieces.
		/// </summary>
		void SendData(object f_ConnectPoint, string f_SentData, bool f_SendFinished);
		void SendEnd(object f_ConnectPoint);
		void SendError(object f_ConnectPoint, string f_ErrorText, params string[] f_rgParams);
		void SendError(object f_ConnectPoint, string f_ErrorText);
		void SendError(object f_ConnectPoint, Exception f_Exception);

		void ClearLog();
	}
}
