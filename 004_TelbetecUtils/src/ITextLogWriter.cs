using System;

namespace Telbetec.Utils
{
    /// <summary>
    /// Output target for formatted log text, such as a console or a file.
    /// </summary>
    internal interface ITextLogWriter : IDisposable
    {
        /// <summary>
        /// If the log is ls, write this text into log message queu and 
        /// append the end-of-line mark
        /// </summary>
        void WriteFinished(string f_Text); // ".. End"

        /// <summary>
        /// If the log is **not** ls write this text into log message queu 
        /// without end-of-line mark. If the queu length is greater then 
        /// configured purge the queu. 
        /// </summary>
        void WriteProgress(string f_Text); // ".. Prog"

        /// <summary>
        /// Config something, but maybe nothing in this log can be configured
        /// </summary>
        bool SetConfigValue(string f_Name, string f_Value);

        /// <summary>
        /// EStreamType identification
        /// </summary>
        string Type { get; } // Name of the current log type

        /// <summary>
        /// Clear log
        /// </summary>
        void ClearLog();
    }
}
