using System;

namespace Telbetec.Utils
{
    /// <summary>
    /// Log for user messages. Writes the Event and Error messages
    /// </summary>
    /// <remarks>
    /// Makes write string only. For use with the ELIEventLog log.
    /// The application writes an event when an operation is successful. 
    /// For example, an event is written when a report is printed.
    /// 	<para>
    ///     Note that in accordance with TELBETEC Coding guides Lines are limited to 200 chars. 
    ///     Messages written to log are truncated and envelope by 3 points "..." if longer.
    ///     </para>
    /// </remarks>
    public interface IEventLogMsg : IDisposable
    {
        #region Write Event methods

        /// <summary>
        /// Write normal user message
        /// </summary>
        void WriteEvent(string f_Msg);

        /// <summary>
        /// Write parametrized message placed in format string. Format text accepts number of 
        /// minimal width in brackets. Negative number is "left align" filler. 
        /// </summary>
        /// <param name="f_Msg">Format string ie."Setting socket {0} to {1}"</param>
        /// <param name="f_rgParams">string array with parameters ("11", "47")</param>
        void WriteEvent(string f_Msg, params string[] f_rgParams);
        #endregion

        #region Write Error methods

        /// <summary>
        /// Signalize user that error occured
        /// </summary>
        void WriteError(string f_ErrorText);

        /// <summary>
        /// Write parametrized error message placed in format string. Format text 
        /// accepts number of  minimal width in brackets. Negative number is "left align" filler. 
        /// </summary>
        /// <param name="f_ErrorText">Format string</param>
        /// <param name="f_rgParams">string array with parameters</param>
        void WriteError(string f_ErrorText, params string[] f_rgParams);
		/// <summary>
		/// Records an exception as an error message.
		/// </summary>
		void WriteError(Exception f_Exception);
		#endregion

		/// <summary> 
		/// Empty the console
		/// </summary>
		void ClearLog();
    }
}
