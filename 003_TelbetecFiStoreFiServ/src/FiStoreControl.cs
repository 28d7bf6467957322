/*
 * Owns one PrinterAccess and the thread running its ServiceLoop, and exposes start, stop, status
 * and the custom-command hook through IFiServ2. SetCustomCommand works only after StartListening.
 * StopListening discards both objects, so Listening and ErrorMsg then read false and null.
 */
using System;
using System.Threading;

namespace Telbetec.FiStore.FiServ
{
    /// <summary>
    /// FiStore provider control for Customer software.
    /// </summary>
    public class FiStoreControl : IFiServ2
    {
        #region Construction, Destruction, IDisposable

        public FiStoreControl()
        {
        }

        #endregion  // Construction, Destruction, IDisposable
        #region Public Methods

        /// <summary>
        /// Starts Provider in Listening mode.
        /// </summary>
        /// <param name="f_TcpPort">TCP/IP socket port to listen requests.</param>
        /// <param name="f_PrinterPort">Port name for connected printer.</param>
        public void StartListening(int f_TcpPort, string f_PrinterPort)
        {
            // A second start first tears down the running listener, so at most one PrinterAccess
            // exists.
            if (m_PrnAccess != null || m_AccessThread != null)
            {
                this.StopListening();
            }

            // The constructor opens the printer port on the calling thread; only the TCP loop runs
            // on the new thread.
            m_PrnAccess = new PrinterAccess(f_TcpPort, f_PrinterPort);
            m_AccessThread = new Thread(new ThreadStart(m_PrnAccess.ServiceLoop));
            m_AccessThread.Start();
        }

        /// <summary>
        /// Stops "Listening" Thread.
        /// </summary>
        public void StopListening()
        {
            if(m_PrnAccess != null)
            {
                m_PrnAccess.Stop();
            }

            if(m_AccessThread != null)
            {
                if(m_AccessThread.IsAlive)
                {
                    // Stop only clears a flag, so the loop gets up to 1500 ms to finish its pass
                    // and close its sockets before the thread is aborted.
                    m_AccessThread.Join(1500);
                }
                if(m_AccessThread.IsAlive)
                {
                    m_AccessThread.Abort();
                }
            }

            if(m_PrnAccess != null)
            {
                m_PrnAccess.Dispose();
            }

            m_PrnAccess = null;
            m_AccessThread = null;
        }

        #endregion  // Public Methods
        #region IDisposable Interface

        /// <summary>
        /// Cleans up any resources being used.
        /// </summary>
        public void Dispose()
        {
            this.StopListening();
        }

        #endregion  // IDisposable Interface
        #region Public Properties

        /// <summary>
        /// Returns if the provider is in "Listening" mode.
        /// </summary>
        public bool Listening
        {
            get
            {
                if(m_PrnAccess == null)
                {
                    return false;
                }
                return m_PrnAccess.Listening;
            }
        }

        /// <summary>
        /// Error message from previous operation.
        /// </summary>
        public string ErrorMsg
        {
            get
            {
                if(m_PrnAccess == null)
                {
                    // Null here, whereas a starting PrinterAccess reports "", so callers can tell
                    // "not created" from "starting".
                    return null;
                }
                return m_PrnAccess.ListeningErrorMsg;
            }
        }

        #endregion  // Public Properties
        #region Public Methods

        /// <summary>
        /// Returns false before StartListening has created a PrinterAccess; the hook does not carry
        /// over to the next StartListening.
        /// </summary>
        public bool SetCustomCommand(DCustomCommand f_CmdProcess)
        {
            if(m_PrnAccess == null)
            {
                return false;
            }

            return m_PrnAccess.SetCustomCommand(f_CmdProcess);
        }

        #endregion  // Public Methods

        private Thread            m_AccessThread  = null;
        private PrinterAccess     m_PrnAccess     = null;
    }
}
