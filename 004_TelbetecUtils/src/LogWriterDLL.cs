/*
 * Reads logging settings from a section of a .cfg file and sends log text to a list of writers,
 * each of them a console or a file. The CRootLogCfg constructor calls LoadConfig. It passes each
 * name=value line of the section named after the log to ProcessConfigValue. Each derived class
 * handles its own keys there and hands the rest to its base. Keys that no level recognises go to
 * one writer through ConfigureOutputWriter, so OUT lines must come before the keys aimed at their
 * writers. CEventLog, CStatusLog and CDataCommLog add event, status and connection/read/send
 * messages on top of the shared write methods. SConsoleWriter is static state shared by all logs
 * and tracks which log currently holds the console. CDataFile wraps the StreamReader that
 * LoadConfig reads from.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace Telbetec.Utils
{

    // // // // // //
    // Only main class header - adds global variables - read from config class

    partial class CRootLogCfg : ILogIdentification
    {
        /// <summary>
        /// Serves both as the config section name and as the log identification. When it is null or
        /// empty, LoadConfig returns at once and no settings or outputs are loaded.
        /// </summary>
        protected string m_LogIdentName;
        /// <summary>
        /// Template whose %MSG% is replaced by the error text. When null or empty, the text is
        /// written unchanged.
        /// </summary>
        protected string m_MsgErrorFormat;
        /// <summary>
        /// Template for exceptions, taking %MSG%, %STACK% and %TYPE%. When null or empty,
        /// GetErrorMsg falls back to the plain message format.
        /// </summary>
        protected string m_ExceptErrorFormat;
        /// <summary>
        /// Stays null until the first OUT line adds a writer. Every write method returns early
        /// while it is null, so a log whose section has no valid OUT entry writes nothing.
        /// </summary>
        private List<ITextLogWriter> m_OutList;

        /// <summary>
        /// LoadConfig is virtual, so derived ProcessConfigValue overrides run from here, before any
        /// derived constructor body. Field initializers of derived classes have already run by
        /// then.
        /// </summary>
        protected CRootLogCfg(string f_LogIdentName)
        {
            m_LogIdentName = f_LogIdentName;
            // Must be null before LoadConfig, so the first OUT line creates the list in AddOutput.
            m_OutList = null;
            LoadConfig();
        }
    }

    /////////////////////////////////////////////////////////////
    // // // // // //
    // CRootLogCfg abstract class for logs with configuration loading and couple of stadard
    //  methods for message displays 

    partial class CRootLogCfg : ILogIdentification
    {
        // // // // // //
        // Internal methods for process one congiguration value

        protected virtual bool ProcessConfigValue(string f_CfgName, string f_CfgVal)
        {
            if (f_CfgName == null)
                return false;

            // Keys are matched case-insensitively, so "out", "Out" and "OUTPUT" all add a writer.
            switch (f_CfgName.ToUpper())
            {
                case "MSGERRORFORMAT":
                    m_MsgErrorFormat = f_CfgVal;
                    return true;
                case "EXCEPTERRORFORMAT":
                    m_ExceptErrorFormat = f_CfgVal;
                    return true;
                case "OUT":
                case "OUTPUT":
                    // Each OUT line appends one writer. The order of OUT lines therefore fixes the
                    // counting used by "type.N:" prefixes in ConfigureOutputWriter.
                    return AddOutput(f_CfgVal);
                // The result only says whether a writer accepted the key. LoadConfig ignores it.
                default:
                    return ConfigureOutputWriter(f_CfgName, f_CfgVal);  // f_CfgName has omitted identification prefix
            }
        }
        /// <summary>
        /// Routes one key to a single writer. A key written as "type.N:name" goes to the N-th
        /// writer of that type. A plain "name" with no colon leaves strType null and nPos at -1, so
        /// the first writer in the list takes it. Example: with writers [con, file, file],
        /// "FILE.2:Path" becomes strType "file", name "Path" and index 2. The loop counts file
        /// writers at i=1 and i=2, so the third list entry receives Path.
        /// </summary>
        private bool ConfigureOutputWriter(string f_CfgName, string f_CfgVal)
        {
            try
            {
                // Without writers there is nothing to configure. This is why OUT lines have to
                // come first in the section.
                if (m_OutList == null || f_CfgName == null || f_CfgVal == null)
                    return false;

                string strType = null;
                int nPos = f_CfgName.IndexOf(':');
                if (nPos > 0)
                {
                    strType = f_CfgName.Substring(0, nPos).ToLower();
                    // A key that ends right after the colon, such as "file:", is rejected.
                    if (f_CfgName.Length <= nPos + 1)
                        return false;
                    f_CfgName = f_CfgName.Substring(nPos + 1);
                    nPos = strType.IndexOf('.');
                    if (nPos > 0)
                    {
                        string strIndex = strType.Substring(nPos + 1);
                        strType = strType.Substring(0, nPos);
                        // From here nPos holds the wanted output index counted from 1; when there
                        // is no dot it still holds the colon position, which is always above 0, so
                        // only a match at that count is taken.
                        nPos = int.Parse(strIndex);
                    }
                    // An empty prefix, as in ".2:Name", acts like no type and counts writers of
                    // every type.
                    if (strType == "") strType = null; // Null is same type as ""
                }

                int nOutCnt = 0;
                for (int i = 0; i < m_OutList.Count; i++)
                {
                    // The prefix was lowercased, so it matches only writers whose Type string is
                    // lowercase. The comparison is exact.
                    if (strType == null || strType == m_OutList[i].Type)
                    {
                        nOutCnt++;
                        // Only one writer is configured. The loop returns on the first one that
                        // meets the index rule.
                        if (nPos <= 0 || nPos == nOutCnt)
                            return m_OutList[i].SetConfigValue(f_CfgName, f_CfgVal);
                    }
                }

                return false;
            }
            catch { }

            // Also reached when int.Parse fails on a non-numeric index, or when the writer's
            // SetConfigValue throws.
            return false;
        }

        /// <summary>
        /// Creates a writer from an OUT value such as "CON" or "FILE:path". Only the first colon
        /// splits the value. Example: "file:C:\log.txt" gives type "file" and passes "C:\log.txt"
        /// to CFileLog, because ToUpper makes the type match "FILE".
        /// </summary>
        private bool AddOutput(string f_OutputDefinition)
        {
            try
            {
                if (string.IsNullOrEmpty(f_OutputDefinition))
                    return false;

                string strType = f_OutputDefinition;
                int nPos = f_OutputDefinition.IndexOf(':');
                if (nPos > 0)
                {
                    strType = f_OutputDefinition.Substring(0, nPos);
                    if (f_OutputDefinition.Length > nPos)
                        f_OutputDefinition = f_OutputDefinition.Substring(nPos + 1);
                    else f_OutputDefinition = null;
                }

                // The list is created before the type is checked, so an unknown type still leaves
                // an empty list behind.
                if (m_OutList == null)
                    m_OutList = new List<ITextLogWriter>(5);

                switch (strType.ToUpper())
                {
                    case "CON":
                        // The console writer receives this log object. It keeps track of which log
                        // it writes for.
                        m_OutList.Add(new CConsoleLog(this));
                        break;
                    case "FILE":
                        m_OutList.Add(new CFileLog(f_OutputDefinition));
                        break;
                    default:
                        // Unknown types add nothing and report false.
                        return false;
                }
                return true;
            }
            catch { }

            return false;
        }

        // // // // // //

        protected virtual string GetConfigName()
        {
            // Uses the path of the assembly that contains this code. The last three characters are
            // swapped for "cfg", for example "C:\bin\Tool.exe" becomes "C:\bin\Tool.cfg". This
            // assumes a three-letter extension.
            string strExeName = System.Reflection.Assembly.GetExecutingAssembly().Location;
            strExeName = strExeName.Substring(0, strExeName.Length - 3) + "cfg";
            return strExeName;
        }

        protected virtual string ConfigIdent
        {
            get { return m_LogIdentName; }
        }

        /// <summary>
        /// Reads an INI-like file. A line equal to "[ident]" (case ignored, no trimming) opens the
        /// section, and the next line starting with "[" closes it. A later matching header opens it
        /// again, so repeated sections are all read. Inside the section, lines starting with ";"
        /// are skipped. The method returns true only if at least one name=value line was found.
        /// </summary>
        protected virtual bool LoadConfig()
        {
            if (string.IsNullOrEmpty(ConfigIdent))
                return false;


            using (CDataFile dfCfgFile = new CDataFile())
            {
                // If opening fails, the using block still disposes the reader.
                if (dfCfgFile.OpenFile(GetConfigName()) != eFileRetVal.AllOk)
                    return false;

                string strLine;
                bool bValidCfg = false, bFoundCfgSection = false;
                string strCfgSectionIdent = "[" + ConfigIdent + "]";
                while (dfCfgFile.ReadLine(out strLine))
                {
                    if (!string.IsNullOrEmpty(strLine))
                    {
                        if (bFoundCfgSection)
                        {
                            if (strLine.StartsWith("["))
                                bFoundCfgSection = false;
                            else if (!strLine.StartsWith(";"))
                            {
                                int nPos = strLine.IndexOf('=');
                                // The name must be at least two characters long. "A=1" is skipped
                                // because '=' sits at index 1.
                                if (nPos > 1)
                                {
                                    string strCfgName = strLine.Substring(0, nPos);
                                    // The escapes \n and \r written in the file become real line
                                    // breaks. A value of "Err\nRetry" is passed on with a newline
                                    // between the two words. The name itself is not trimmed, so
                                    // spaces around '=' stay part of the name and the value.
                                    string strCfgVal = strLine.Substring(nPos + 1).Replace("\\n", "\n");
                                    ProcessConfigValue(strCfgName, strCfgVal.Replace("\\r", "\r"));
                                    bValidCfg = true;
                                }
                            }
                        }
                        else
                        {
                            // Compared against the whole line, so leading or trailing spaces keep
                            // a header from matching.
                            if (strCfgSectionIdent.Equals(strLine, StringComparison.InvariantCultureIgnoreCase))
                                bFoundCfgSection = true;
                        }
                    }
                }

                return bValidCfg;
            }
        }

        // // // // // //

        public virtual string LogIdentification
        {
            // SConsoleWriter compares this value to reject duplicate logs.
            get { return m_LogIdentName; }
        }

        // // // // // //

        protected virtual string FormatErrorMessage(string f_ErrorFormat, string f_InnerMessage)
        {
            // Example: format "ERR: %MSG%" with "timeout" gives "ERR: timeout". A format without
            // %MSG% is written as it is, and the message text is dropped.
            if (string.IsNullOrEmpty(f_ErrorFormat))
                return f_InnerMessage;

            return f_ErrorFormat.Replace("%MSG%", f_InnerMessage);
        }

        // // // // // 

        protected virtual string FormatErrorMessage(string f_ErrorFormat, Exception f_Exception)
        {
            if (string.IsNullOrEmpty(f_ErrorFormat))
                return f_Exception.Message;

            // Each placeholder is replaced in turn. Any that are missing from the format are
            // simply left out of the result.
            string strOut = f_ErrorFormat.Replace("%MSG%", f_Exception.Message);
            strOut = strOut.Replace("%STACK%", f_Exception.StackTrace);
            return strOut.Replace("%TYPE%", f_Exception.GetType().FullName);
        }

        // // // // // //

        protected virtual string GetErrorMsg(string f_ErrorText)
        {
            return FormatErrorMessage(m_MsgErrorFormat, f_ErrorText);
        }

        // // // // // //


        protected virtual string GetErrorMsg(Exception f_Exception)
        {
            // With no exception format, the exception's Message text goes through the plain
            // message format instead.
            if (string.IsNullOrEmpty(m_ExceptErrorFormat))
                return GetErrorMsg(f_Exception.Message);

            return FormatErrorMessage(m_ExceptErrorFormat, f_Exception);
        }

        // // // // // // 

        protected virtual string GetConnectIdent(object f_ConnectPoint)
        {
            // A SerialPort yields its port name and a Socket its remote end point text. Any other
            // object yields null.
            if (f_ConnectPoint == null)
                return null;

            System.IO.Ports.SerialPort sp = f_ConnectPoint as System.IO.Ports.SerialPort;
            if (sp != null) return sp.PortName;

            System.Net.Sockets.Socket s = f_ConnectPoint as System.Net.Sockets.Socket;
            if (s != null) return s.RemoteEndPoint.ToString();

            return null;
        }

        protected virtual string InsertConnectIdent(string f_FormatText, object f_ConnectPoint)
        {
            // Example: "Connected %CP%" with a SerialPort on COM3 gives "Connected COM3". When
            // GetConnectIdent returns null, String.Replace removes the placeholder.
            if (string.IsNullOrEmpty(f_FormatText) || !f_FormatText.Contains("%CP%"))
                return f_FormatText;

            return f_FormatText.Replace("%CP%", GetConnectIdent(f_ConnectPoint));
        }

        ///////////////////////////////////////////////////////////////
        // // // // // //
        // Define virtual log output methods

        protected void WriteFinishedText(string f_Text)
        {
            // Every writer gets the same text, null included. CDataCommLog sends null to mark the
            // end of a data block.
            if (m_OutList == null)
                return;

            foreach (ITextLogWriter writer in m_OutList)
                if (writer != null)
                    writer.WriteFinished(f_Text);
        }

        protected void WriteProgressText(string f_Text)
        {
            if (m_OutList == null)
                return;

            foreach (ITextLogWriter writer in m_OutList)
                if (writer != null)
                    writer.WriteProgress(f_Text);
        }

        /// <summary>
        /// Sends the setting to every writer, unlike ConfigureOutputWriter, which picks one. The
        /// writers' results are ignored.
        /// </summary>
        protected void SetLogCfVal(string f_Name, string f_Value)
        {
            if (m_OutList == null)
                return;

            foreach (ITextLogWriter writer in m_OutList)
                if (writer != null)
                    writer.SetConfigValue(f_Name, f_Value);
        }


        public void ClearLog()
        {
            if (m_OutList == null)
                return;

            foreach (ITextLogWriter writer in m_OutList)
                if (writer != null)
                    writer.ClearLog();
        }

        /// <summary>
        /// Disposes and removes writers from the front until the list is empty. The empty list
        /// remains, so later writes do nothing.
        /// </summary>
        public virtual void Dispose()
        {
            if (m_OutList == null)
                return;

            while (m_OutList.Count > 0)
            {
                if (m_OutList[0] != null) m_OutList[0].Dispose();
                m_OutList.RemoveAt(0);
            }
        }

        /// <summary>
        /// Errors take the same path as finished text. Only their formatting differs.
        /// </summary>
        public void WriteErrorText(string f_ErrorText) { WriteFinishedText(f_ErrorText); }

    }

    /////////////////////////////////////////////////////////////
    // // // // // //
    // CLogCfg derived abstract class for enlarge with methods for write to file and status display option

    partial class CStatusLog : CRootLogCfg, ILogStatusDisplay
    {
        /// <summary>
        /// Template in which %CS% is replaced by m_CurrentStatus.
        /// </summary>
        protected string m_StatusLine;
        /// <summary>
        /// Current status value. CDataCommLog sets it to a connection count or a description.
        /// </summary>
        protected string m_CurrentStatus;

        // // // // // // // // 

        protected CStatusLog(string f_LogIdentName) : base(f_LogIdentName) { SStatusLogMemory.AddLog(this); }

        // // // // // //
        // Internal methods for process one congiguration value

        protected override bool ProcessConfigValue(string f_CfgName, string f_CfgVal)
        {
            if (f_CfgName == null)
                return false;


            // Only STATUSLINE is handled here. All other keys go on to the base class.
            switch (f_CfgName.ToUpper())
            {
                case "STATUSLINE":
                    m_StatusLine = f_CfgVal;
                    return true;
                default:
                    return base.ProcessConfigValue(f_CfgName, f_CfgVal);
            }
        }

        // // // // // //

        public override void Dispose()
        {
            // The log is unregistered before its writers are disposed.
            SStatusLogMemory.RemoveLog(this);
            base.Dispose();
        }

        // // // // // //
        // Methods from ILogStatusDisplay

        public virtual string StatusLineText
        {
            // Example: "Conn: %CS%" with status "2" gives "Conn: 2". A null status removes the
            // placeholder.
            get { if (m_StatusLine == null) return null; return m_StatusLine.Replace("%CS%", m_CurrentStatus); }
        }

    }

}

// ******************************************************************************************
namespace Telbetec.Utils
{

    // // // // // //
    // Implements interface IEventLog with errors support

    partial class CEventLog : CRootLogCfg, IEventLogMsg, IDisposable
    {
        /// <summary>
        /// All setup, including loading the config, happens in the base constructor.
        /// </summary>
        public CEventLog(string f_LogIdentName)
            : base(f_LogIdentName)
        {
        }

        // // // // // // // //

        #region IEventLogMsg Members

        public virtual void WriteEvent(string f_Msg)
        {
            WriteFinishedText(f_Msg);
        }

        public virtual void WriteEvent(string f_Msg, params string[] f_rgParams)
        {
            // Uses string.Format, so literal braces in f_Msg must be doubled. Example:
            // WriteEvent("Port {0} open", "COM1") writes "Port COM1 open".
            WriteEvent(string.Format(f_Msg, f_rgParams));
        }

        #endregion

        #region IErrorLogMsg Members

        // // // // // //
        // GetErrorMsg virtual method can be overloaded to replace error status text

        public void WriteError(string f_ErrorText)
        {
            // The text goes through the MsgErrorFormat template before it is written.
            WriteErrorText(GetErrorMsg(f_ErrorText));
        }


        public void WriteError(string f_ErrorText, params string[] f_rgParams)
        {
            // Formats first, then applies the error template to the result.
            WriteError(string.Format(f_ErrorText, f_rgParams));
        }

        public void WriteError(Exception f_Exception)
        {
            WriteErrorText(GetErrorMsg(f_Exception));
        }

        #endregion

    }

    /////////////////////////////////////////////////////////////
    // // // // // //
    // Object for console output support

    static class SConsoleWriter
    {
        /// <summary>
        /// False when the console cannot be queried. Every output method then returns without
        /// writing.
        /// </summary>
        static private bool s_bConsoleActive;
        /// <summary>
        /// Registered logs, kept only to reject duplicate identifications.
        /// </summary>
        static List<IObjConsoleDisplayData> s_LogList;
        /// <summary>
        /// The log whose block is open on the console. Text from another log first closes this
        /// block with its footer.
        /// </summary>
        static IObjConsoleDisplayData s_CurrentLog;

        static SConsoleWriter()
        {
            s_LogList = new List<IObjConsoleDisplayData>(31);
            s_CurrentLog = null;

            try
            {
                // Only whether reading CursorLeft succeeds matters here. If it throws, console
                // output is turned off.
                s_bConsoleActive = System.Console.CursorLeft >= -1;
            }
            catch
            {
                s_bConsoleActive = false;
            }
        }


        /// <summary>
        /// The identification must not be null because Equals is called on it. The comparison is
        /// case-sensitive.
        /// </summary>
        static internal void AddLog(IObjConsoleDisplayData f_LogDD)
        {
            string strIdent = f_LogDD.LogIdentification;
            for (int i = 0; i < s_LogList.Count; i++)
                if (strIdent.Equals(s_LogList[i].LogIdentification))
                    throw new ApplicationException("Duplicate log identification");
            s_LogList.Add(f_LogDD);
        }

        static internal void RemoveLog(IObjConsoleDisplayData f_LogDD)
        {
            // If the removed log holds the console, its footer is printed before it is dropped.
            if (s_CurrentLog == f_LogDD)
            {
                EndLogDisplay();
                s_CurrentLog = null;
            }
            s_LogList.Remove(f_LogDD);
        }


        static internal void WriteFinished(IObjConsoleDisplayData f_LogDD, string f_Text)
        {
            if (!s_bConsoleActive)
                return;

            // Switching logs prints the previous log's footer and then the new log's header.
            if (s_CurrentLog != f_LogDD)
                StartLogDisplay(f_LogDD);

            System.Console.WriteLine(f_Text);
        }


        /// <summary>
        /// Writes exactly as WriteFinished does. Progress text also ends with a line break.
        /// </summary>
        static internal void WriteProgress(IObjConsoleDisplayData f_LogDD, string f_Text)
        {
            if (!s_bConsoleActive)
                return;

            if (s_CurrentLog != f_LogDD)
                StartLogDisplay(f_LogDD);

            System.Console.WriteLine(f_Text);
        }

        static internal void NewLine()
        {
            if (!s_bConsoleActive)
                return;

            // Starts a new line only when the cursor is not at the start of a line, so a footer never
            // joins a half-written line.
            if (System.Console.CursorLeft > 0)
                System.Console.WriteLine();
        }

        /// <summary>
        /// Closes the previous log's block, then prints the new log's PrintBefore header, if it has
        /// one.
        /// </summary>
        static private void StartLogDisplay(IObjConsoleDisplayData f_LogDD)
        {
            if (!s_bConsoleActive)
                return;

            if (s_CurrentLog != null)
                EndLogDisplay();

            s_CurrentLog = f_LogDD;

            string strBeforeIdent = s_CurrentLog.PrintBefore;
            if (strBeforeIdent != null)
                System.Console.WriteLine(strBeforeIdent);
        }

        static private void EndLogDisplay()
        {
            if (!s_bConsoleActive)
                return;

            NewLine();

            // s_CurrentLog must be non-null here. Both callers check this or set it first.
            string strAfterIdent = s_CurrentLog.PrintAfter;
            if (strAfterIdent != null)
                System.Console.WriteLine(strAfterIdent);
        }

        static internal bool ConsoleActive { get { return s_bConsoleActive; } }
        
        /// <summary>
        /// Makes control characters visible. Example: "A\tB\r\nC" gives "A→B←↓C", so CRLF text
        /// stays on one line. A lone CR, as in "X\rY", gives "X←↓\nY", which keeps a real break. A
        /// CR at the very end becomes just "←".
        /// </summary>
        static internal string FixConsoleOutput(string f_In)
        {
            System.Text.StringBuilder sb = new System.Text.StringBuilder(f_In.Length + 25);
            for (int i = 0; i < f_In.Length; i++)
            {
                char c = f_In[i];
                switch (c)
                {
                    case '\t':
                        c = '→';
                        break;
                    case '\r':
                        if (i + 1 < f_In.Length && f_In[i + 1] != '\n')
                        {
                            sb.Append("←↓\n");
                            c = '\0';
                        }
                        else
                            c = '←';
                        break;
                    case '\n':
                        c = '↓';
                        break;
                    default:
                        // Other control characters are shown in hex, so BEL (7) becomes "\x7". NUL
                        // fails this test and is dropped.
                        if (c < ' ' && c > '\0')
                        {
                            int cnv = (int)c;
                            sb.Append("\\x");                        // Else replace by format \x*
                            sb.Append(cnv.ToString("x"));
                            c = '\0';
                        }
                        break;
                }

                // '\0' serves as "nothing to append", so NUL characters in the input vanish from
                // the output.
                if (c != '\0')                          // Not zerro add character
                    sb.Append(c);
            }

            return sb.ToString();
        }

    }

}


// ******************************************************************************************
namespace Telbetec.Utils
{

    // // // // // //
    // Implements interface IDataCommLog with status line informations option

    partial class CDataCommLog : CStatusLog, IDataCommLogMsg, IDisposable
    {
        // // // // //
        // Texts for string inserts
        protected string m_PrintOnConnect;
        protected string m_PrintOnDisconnect;
        protected string m_PrintOnRead;
        protected string m_PrintOnSend;
        protected string m_PrintAfterRead;
        protected string m_PrintAfterSend;
        /// <summary>
        /// These two shared formats are used for read and send errors whenever the specific formats
        /// below are null.
        /// </summary>
        protected string m_PrintOnExeptError;
        protected string m_PrintOnMsgError;

        /// <summary>
        /// Read and send specific error formats. Each one falls back to the shared format when
        /// null.
        /// </summary>
        protected string m_ReadErrorMsg;
        protected string m_ReadErrorExept;
        protected string m_SendErrorMsg;
        protected string m_SendErrorExept;

        /// <summary>
        /// Status text after the first connection. It may contain %CP%.
        /// </summary>
        protected string m_ConnectedPointDescText;
        /// <summary>
        /// Status text once no connection is left.
        /// </summary>
        protected string m_NoConnectionDescText;

        // // // // // //
        // Control variables
        protected bool m_bReadStarted, m_bSendStarted;
        /// <summary>
        /// Raised by Connect and lowered by Disconnect. It drives the status text.
        /// </summary>
        protected int m_nConnectionCount;
        /// <summary>
        /// The initializer runs before the base constructor loads the config, so CONNECTEDPOINTDESC
        /// and NOCONNECTION can still clear it.
        /// </summary>
        protected bool m_bDisplayConnectionCount = true;


        /// <summary>
        /// The read message-error format falls back to m_PrintOnMsgError when null. The three
        /// properties below pair their read/send specific exception or message format with
        /// m_PrintOnExeptError or m_PrintOnMsgError in the same way.
        /// </summary>
        protected string ReadErrorMsg { get { return m_ReadErrorMsg == null ? m_PrintOnMsgError : m_ReadErrorMsg; } }
        protected string ReadErrorExept { get { return m_ReadErrorExept == null ? m_PrintOnExeptError : m_ReadErrorExept; } }
        protected string SendErrorMsg { get { return m_SendErrorMsg == null ? m_PrintOnMsgError : m_SendErrorMsg; } }
        protected string SendErrorExept { get { return m_SendErrorExept == null ? m_PrintOnExeptError : m_SendErrorExept; } }
    }

}

// ******************************************************************************************
namespace Telbetec.Utils
{
    partial class CDataCommLog : CStatusLog, IDataCommLogMsg
    {
        // // // // // //
        // Constructors

        public CDataCommLog(string f_LogIdentName)
            : base(f_LogIdentName)
        {
            // Runs after LoadConfig. Example: with both description texts set, the status starts
            // as the NOCONNECTION text, otherwise as "0".
            if (m_bDisplayConnectionCount)
                m_CurrentStatus = "0";
            else
                m_CurrentStatus = m_NoConnectionDescText;
        }

        // // // // // // // //

        protected override bool ProcessConfigValue(string f_CfgName, string f_CfgVal)
        {
            if (f_CfgName == null)
                return false;

            switch (f_CfgName.ToUpper())
            {
                case "ONCONNECT":
                    m_PrintOnConnect = f_CfgVal;
                    return true;
                case "ONDISCONNECT":
                    m_PrintOnDisconnect = f_CfgVal;
                    return true;
                case "ONREAD":
                    m_PrintOnRead = f_CfgVal;
                    return true;
                case "ONSEND":
                    m_PrintOnSend = f_CfgVal;
                    return true;
                case "AFTERREAD":
                    m_PrintAfterRead = f_CfgVal;
                    return true;
                case "AFTERSEND":
                    m_PrintAfterSend = f_CfgVal;
                    return true;
                case "ONEXERROR":
                    m_PrintOnExeptError = f_CfgVal;
                    return true;
                case "ONMSGERROR":
                    m_PrintOnMsgError = f_CfgVal;
                    return true;
                case "READMSGERROR":
                    m_ReadErrorMsg = f_CfgVal;
                    return true;
                case "READEXERROR":
                    m_ReadErrorExept = f_CfgVal;
                    return true;
                case "SENDMSGERROR":
                    m_SendErrorMsg = f_CfgVal;
                    return true;
                case "SENDEXERROR":
                    m_SendErrorExept = f_CfgVal;
                    return true;
                case "CONNECTEDPOINTDESC":
                    m_ConnectedPointDescText = f_CfgVal;
                    // Counting is turned off only when both description texts are non-null. Each
                    // key checks the other, so their order in the file does not matter.
                    m_bDisplayConnectionCount = m_NoConnectionDescText == null || f_CfgVal == null;
                    return true;
                case "NOCONNECTION":
                    m_NoConnectionDescText = f_CfgVal;
                    m_bDisplayConnectionCount = m_ConnectedPointDescText == null || f_CfgVal == null;
                    return true;
                default:
                    return base.ProcessConfigValue(f_CfgName, f_CfgVal);
            }
        }

        // // // // // //

        #region IDataCommLogMsg Members - conection

        public virtual void Connect(object f_ConnectPoint)
        {
            // The connect message is written first, then the count goes up.
            WriteFinishedText(InsertConnectIdent(m_PrintOnConnect, f_ConnectPoint));
            m_nConnectionCount++;

            // With descriptions in use, the status changes only when the count reaches 1. It keeps
            // the first point's text while further points connect.
            if (m_bDisplayConnectionCount)
                m_CurrentStatus = m_nConnectionCount.ToString();
            else if (m_nConnectionCount == 1)
                m_CurrentStatus = InsertConnectIdent(m_ConnectedPointDescText, f_ConnectPoint);
        }

        public virtual void Disconnect(object f_ConnectPoint)
        {
            WriteFinishedText(InsertConnectIdent(m_PrintOnDisconnect, f_ConnectPoint));
            // In description mode, the status returns to the no-connection text only when the
            // count reaches 0.
            m_nConnectionCount--;

            if (m_bDisplayConnectionCount)
                m_CurrentStatus = m_nConnectionCount.ToString();
            else if (m_nConnectionCount == 0)
                m_CurrentStatus = m_NoConnectionDescText;
        }

        public virtual void ConnectionError(object f_ConnectPoint, string f_ErrorText)
        {
            // The error template is applied first and %CP% is filled in afterwards. The %CP%
            // placeholder can therefore sit in either the template or the error text.
            WriteErrorText(InsertConnectIdent(GetErrorMsg(f_ErrorText), f_ConnectPoint));
        }

        public virtual void ConnectionError(object f_ConnectPoint, string f_ErrorText, params string[] f_rgParams)
        {
            ConnectionError(f_ConnectPoint, string.Format(f_ErrorText, f_rgParams));
        }

        public virtual void ConnectionError(object f_ConnectPoint, Exception f_Exception)
        {
            WriteErrorText(InsertConnectIdent(GetErrorMsg(f_Exception), f_ConnectPoint));
        }

        #endregion

        #region IDataCommLogMsg Members - read/receive

        /// <summary>
        /// Opens a read block once. Calls while a block is open return at once. Writers first get
        /// PrintBeforeAdv cleared, then set to the header text while the block lasts.
        /// </summary>
        public virtual void ReadStart(object f_ConnectPoint)
        {
            if (m_bReadStarted)
                return;

            SetLogCfVal("PrintBeforeAdv", null);

            if (m_PrintOnRead != null)
            {
                string strPrint = InsertConnectIdent(m_PrintOnRead, f_ConnectPoint);
                WriteFinishedText(strPrint);
                SetLogCfVal("PrintBeforeAdv", strPrint);
            }
            m_bReadStarted = true;
        }


        /// <summary>
        /// Data arriving without ReadStart opens the block itself. Passing f_ReadFinished=true
        /// closes the block in the same call.
        /// </summary>
        public virtual void ReadedData(object f_ConnectPoint, string f_ReadedData, bool f_ReadFinished)
        {
            if (!m_bReadStarted)
                ReadStart(f_ConnectPoint);

            if (!string.IsNullOrEmpty(f_ReadedData))
                WriteFinishedText(SConsoleWriter.FixConsoleOutput(f_ReadedData));

            if (f_ReadFinished)
                ReadEnd(f_ConnectPoint);
        }

        public virtual void ReadEnd(object f_ConnectPoint)
        {
            // The null write marks the end of the block for the writers before the footer is
            // written.
            WriteFinishedText(null);
            if (m_PrintAfterRead != null)
                WriteFinishedText(InsertConnectIdent(m_PrintAfterRead, f_ConnectPoint));
            SetLogCfVal("PrintBeforeAdv", null);
            // Resetting the flag lets the next ReadStart print its header again.
            m_bReadStarted = false;
        }


        /// <summary>
        /// The read block flag is left as it is, so this does not close an open read block.
        /// </summary>
        public virtual void ReadError(object f_ConnectPoint, string f_ErrorText)
        {
            SetLogCfVal("PrintBeforeAdv", null);
            WriteFinishedText(null);
            // Uses ReadErrorMsg, which falls back to the shared ONMSGERROR format.
            f_ErrorText = FormatErrorMessage(ReadErrorMsg, f_ErrorText);
            WriteFinishedText(InsertConnectIdent(f_ErrorText, f_ConnectPoint));
        }


        public virtual void ReadError(object f_ConnectPoint, string f_ErrorText, params string[] f_rgParams)
        {
            ReadError(f_ConnectPoint, string.Format(f_ErrorText, f_rgParams));
        }


        public virtual void ReadError(object f_ConnectPoint, Exception f_Exception)
        {
            SetLogCfVal("PrintBeforeAdv", null);
            WriteFinishedText(null);
            // Uses ReadErrorExept, which falls back to the shared ONEXERROR format.
            string strError = FormatErrorMessage(ReadErrorExept, f_Exception);
            WriteFinishedText(InsertConnectIdent(strError, f_ConnectPoint));
        }

        #endregion

        #region IDataCommLogMsg Members - send/transmit

        /// <summary>
        /// Same pattern as ReadStart, with its own flag, so a send block and a read block can be
        /// open at the same time.
        /// </summary>
        public virtual void SendStart(object f_ConnectPoint)
        {
            if (m_bSendStarted)
                return;

            SetLogCfVal("PrintBeforeAdv", null);

            if (m_PrintOnSend != null)
            {
                string strPrint = InsertConnectIdent(m_PrintOnSend, f_ConnectPoint);
                WriteFinishedText(strPrint);
                SetLogCfVal("PrintBeforeAdv", strPrint);
            }
            m_bSendStarted = true;
        }

        /// <summary>
        /// Opens the send block when needed, writes the visible form of the data, and closes the
        /// block when f_SendFinished is true.
        /// </summary>
        public virtual void SendData(object f_ConnectPoint, string f_SentData, bool f_SendFinished)
        {
            if (!m_bSendStarted)
                SendStart(f_ConnectPoint);

            if (!string.IsNullOrEmpty(f_SentData))
                WriteFinishedText(SConsoleWriter.FixConsoleOutput(f_SentData));

            if (f_SendFinished)
                SendEnd(f_ConnectPoint);
        }


        public virtual void SendEnd(object f_ConnectPoint)
        {
            WriteFinishedText(null);
            if (m_PrintAfterSend != null)
                WriteFinishedText(InsertConnectIdent(m_PrintAfterSend, f_ConnectPoint));
            SetLogCfVal("PrintBeforeAdv", null);
            // Resetting the flag lets the next SendStart print its header again.
            m_bSendStarted = false;
        }

        public virtual void SendError(object f_ConnectPoint, string f_ErrorText)
        {
            WriteFinishedText(null);
            SetLogCfVal("PrintBeforeAdv", null);
            // Uses SendErrorMsg, which falls back to the shared ONMSGERROR format.
            f_ErrorText = FormatErrorMessage(SendErrorMsg, f_ErrorText);
            WriteFinishedText(InsertConnectIdent(f_ErrorText, f_ConnectPoint));
        }


        public virtual void SendError(object f_ConnectPoint, string f_ErrorText, params string[] f_rgParams)
        {
            SendError(f_ConnectPoint, string.Format(f_ErrorText, f_rgParams));
        }


        public virtual void SendError(object f_ConnectPoint, Exception f_Exception)
        {
            WriteFinishedText(null);
            SetLogCfVal("PrintBeforeAdv", null);
            // Uses SendErrorExept, which falls back to the shared ONEXERROR format.
            string strError = FormatErrorMessage(SendErrorExept, f_Exception);
            WriteFinishedText(InsertConnectIdent(strError, f_ConnectPoint));
        }

        #endregion

    }
}
// ******************************************************************************************
namespace Telbetec.Utils
{

    // // // // // //
    // Basic class for input files

    abstract class CAbstractDataFile : IDisposable
    {
        protected const int s_CUR_CONFIG_VERSION = 3;
        protected const int s_MIN_CONFIG_VERSION = 2;

        // // // // // //
        // Basic methods

        public abstract eFileRetVal OpenFile(string f_FileName);

        public abstract bool ReadWholeStr(out string f_Data);

        public abstract eFileRetVal Close();

        // // // // // //

        public virtual bool ReadWholeArray(out string[] f_DataLines)
        {
            f_DataLines = null;

            string strFileData;
            if (!ReadWholeStr(out strFileData))
                return false;

            try
            {
                f_DataLines = SplitStringToLines(strFileData);
                return true;
            }
            catch { return false; }
        }

        // // // // // //

        public static string[] SplitStringToLines(string f_InputString)
        {
            // Example: "a\r\n\r\nb\rc\n" becomes "a\nb\nc" and then ["a","b","c"]. A leading break
            // still gives an empty first element, for example "\na" gives ["","a"]. An empty
            // string gives [""].
            f_InputString = f_InputString.Replace("\r\n", "\n"); // Windows version with both (in wrong order) replace each ender once se inserts empty lines:
            f_InputString = f_InputString.Replace('\r', '\n'); // Apple replace 
            while (f_InputString.IndexOf("\n\n") >= 0) // Remove all empty lines
                f_InputString = f_InputString.Replace("\n\n", "\n");

            while (f_InputString.EndsWith("\n")) // Remove line ends on the end
                f_InputString = f_InputString.Substring(0, f_InputString.Length - 1);

            return f_InputString.Split('\n');
        }

        // // // // // //

        // // // // // // // //
        // Dispose methods
        public virtual void Dispose()
        {
            // Disposing closes the underlying reader.
            Close();
        }
    }
}

// ******************************************************************************************
namespace Telbetec.Utils
{

    // // // // // //
    // Basic class for input files

    partial class CDataFile : CAbstractDataFile
    {
        /// <summary>
        /// Null until an OpenFile call succeeds. The read methods turn the resulting exception into
        /// false.
        /// </summary>
        protected System.IO.StreamReader m_DataFile;

    }

}
namespace Telbetec.Utils
{
    partial class CDataFile : CAbstractDataFile
    {
        // // // // // //
        // Basic methods

        public override eFileRetVal OpenFile(string f_FileName)
        {
            try
            {
                // The StreamReader overload used here detects the encoding from a byte order mark.
                m_DataFile = new System.IO.StreamReader(f_FileName);
                return eFileRetVal.AllOk;
            }
            catch { return eFileRetVal.ErrorOpeningFile; }
        }


        public virtual eFileRetVal OpenFile(string f_FileName, System.Text.Encoding f_Encoding)
        {
            try
            {
                // Byte order mark detection is off, so the given encoding is used.
                m_DataFile = new System.IO.StreamReader(f_FileName, f_Encoding, false);
                return eFileRetVal.AllOk;
            }
            catch { return eFileRetVal.ErrorOpeningFile; }
        }

        public virtual eFileRetVal OpenFile(string f_FileName, string f_Encoding)
        {
            // A null encoding name uses the default-detecting overload. An unknown name makes
            // GetEncoding throw here, before the try in the overload being called.
            if (f_Encoding == null) return OpenFile(f_FileName);

            return OpenFile(f_FileName, System.Text.Encoding.GetEncoding(f_Encoding));
        }

        public virtual bool ReadLine(out string f_Line)
        {
            f_Line = null;

            try
            {
                // Returns false both at end of file and on error, including when no file is open.
                // Callers cannot tell the two apart.
                f_Line = m_DataFile.ReadLine();
                return f_Line != null;
            }
            catch { return false; }
        }

        public override bool ReadWholeStr(out string f_Data)
        {
            f_Data = null;

            try
            {
                // Reads everything from the current position, so lines already read by ReadLine
                // are not included.
                f_Data = m_DataFile.ReadToEnd();
                return f_Data != null;
            }
            catch { return false; }
        }


        public override eFileRetVal Close()
        {
            try
            {
                // Any failure, including a file that was never opened, is reported as
                // ErrorOpeningFile.
                m_DataFile.Close();
            }
            catch { return eFileRetVal.ErrorOpeningFile; }

            return eFileRetVal.AllOk;
        }


    }
}
