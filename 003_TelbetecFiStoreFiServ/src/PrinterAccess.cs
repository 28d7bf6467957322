/*
 * Serves point-of-sale clients over TCP on a worker thread. ServiceLoop accepts sockets, reads
 * zero-terminated UTF-8 requests into a RemotePos queue, drops dead connections, and writes queued
 * printer responses back with the same terminator. The main thread reads Listening and
 * ListeningErrorMsg to learn whether startup worked. Stop ends the loop by clearing m_bActiveLoop,
 * after which the finally block closes every client socket.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

using Telbetec.FiStore.FiStoreProv;
using Telbetec.Utils;

namespace Telbetec.FiStore.FiServ
{
    internal sealed class PrinterAccess : IDisposable
    {
        /// <summary>
        /// Startup signal: "" while starting, null once the loop runs, and the exception text if
        /// the listener failed to start.
        /// </summary>
        private string      m_ListeningError;
        private readonly int   m_nTcpPort;

        /// <summary>
        /// Set only after TcpListener.Start succeeds and cleared by Stop or on loop exit; it is
        /// both the loop condition and the Listening value.
        /// </summary>
        private bool        m_bActiveLoop    = false;
        
        private RemotePos   m_DataProcess    = null;
        /// <summary>
        /// Lets NotifyDataReceiveEvent cut short the 1 ms pause at the top of each pass.
        /// </summary>
        private AutoResetEvent m_SleepEvent  = null;

        private IEventLogMsg   m_TcpEvent    = LogFactory.CreateEventLog("TCP_Server_Events");
        private IDataCommLogMsg    m_TcpDataComm = LogFactory.CreateDataCommLog("TCP_Data");

        /// <summary>
        /// Milliseconds a read in ReceivePosRequest waits for the rest of a message.
        /// </summary>
        private const int      c_ReadTimeOut = 500;
        /// <summary>
        /// Loop pause in milliseconds; multiplied by 100 it also gives the socket poll time in
        /// microseconds.
        /// </summary>
        private const int      c_WaitTime    = 1;

        #region Construction and Destruction


        public PrinterAccess(int f_nTcpPort, string f_PrinterPort)
        {
            // Prirazeni parametru provideru
            m_nTcpPort = f_nTcpPort;
            m_bActiveLoop = false;

            m_SleepEvent    = new AutoResetEvent(false);

            m_DataProcess = new RemotePos();
            m_DataProcess.Connect(f_PrinterPort);
        }

        #endregion // Construction and Destruction

        public bool Listening
        {
            get { return m_bActiveLoop; }
        }

        public string ListeningErrorMsg
        {
            get { return m_ListeningError; }
        }

        public void Dispose()
        {
            this.Stop();
            m_DataProcess.Dispose();
            m_SleepEvent.Dispose();

            m_TcpEvent.Dispose();
            m_TcpDataComm.Dispose();
        }

        internal void Stop()
        {
            m_bActiveLoop = false;
        }

        public void NotifyDataReceiveEvent()
        {
            if(m_SleepEvent != null)
            {
                m_SleepEvent.Set();
            }
        }

        #region  Send/Receive Processing

        // Periodical loop processing
        public void ServiceLoop()
        {
            // Prirazeni pouze pri startu chyby
            m_ListeningError = "";

            // Nastaveni nasloucani na vsech adresach rozhrani TCP/IP
            TcpListener TCPListener = new TcpListener(IPAddress.Any, m_nTcpPort);

            // Registrace v systemu, zde v pripade chyby zkolabuje
            try
            {
                // A failure here, such as the port already being in use, reaches the outer catch
                // and becomes ListeningErrorMsg.
                TCPListener.Start();

                // uspesny start Listeneru
                m_bActiveLoop = true;

                m_TcpEvent.WriteEvent(@"Waiting for a connection... ");

                while(m_bActiveLoop)
                {
                    // Clearing the message on each pass tells the waiting main thread that startup
                    // succeeded.
                    m_ListeningError = null;

                    try
                    {
                        if(m_SleepEvent != null)
                        {
                            m_SleepEvent.WaitOne(c_WaitTime, false);
                        }

                        // Kontrola existence socketu ve fronte zadajicich
                        if(TCPListener.Pending())
                        {
                            this.ConnectPos(TCPListener.AcceptSocket());
                        }

                        // A readable socket with nothing available means the peer closed; a socket
                        // no longer Connected is dropped; one with data is read.
                        for(int i = 0; i < m_DataProcess.ConnectionCount; i++)
                        {
                            Socket  PosSocket = m_DataProcess.GetSocket(i);

                            // Disconnect Pos if connetion was lost
                            if(PosSocket.Poll(100 * c_WaitTime, System.Net.Sockets.SelectMode.SelectRead)  &&
                               PosSocket.Available == 0)
                            {
                                this.RemovePos(PosSocket);
                            }
                            else if(!PosSocket.Connected)
                            {
                                this.RemovePos(PosSocket);
                            }
                            else if(PosSocket.Available > 0)
                            {
                                ReceivePosRequest(PosSocket);
                            }
                        }

                        // Prenos na Printer.Dll
                        if(m_DataProcess.IsResponse)
                        {
                            // Responses the printer side queued since the last pass are written
                            // here, on this thread.
                            this.SendPosResponse();
                        }
                    }
                    catch(System.Exception Ex)
                    {
                        // An error in one pass is logged and the loop continues.
                        m_TcpEvent.WriteError(Ex);
                    }
                }
            }

            catch(System.Exception Ex)
            {
                m_TcpEvent.WriteError(Ex);

                // Chyba pri startu Listeneru
                m_ListeningError = Ex.Message;
            }
            finally
            {
                m_bActiveLoop = false;

                try
                {
                    TCPListener.Stop();
                }
                catch
                {
                }

                // Ukonceni vsech socketu
                while(m_DataProcess.ConnectionCount > 0)
                {
                    try
                    {
                        // RemoveConnection shrinks the list, so taking index 0 each time works
                        // through every socket.
                        Socket PosSocket = m_DataProcess.GetSocket(0);

                        PosSocket.Close();
                        m_DataProcess.RemoveConnection(PosSocket);
                    }
                    catch
                    {
                    }
                }
            }

            m_TcpEvent.WriteEvent(@"End of ServiceLoop");
        }

        private void ConnectPos(Socket f_InSocket)
        {
            m_TcpDataComm.Connect(f_InSocket);
            
            m_DataProcess.AddConnection(f_InSocket);
        }

        // Prijeti socketu a postreceni vsechny dat
        private void ReceivePosRequest(Socket f_InSocket)
        {
            // Reads until a read ends exactly on a zero byte, passing each terminated message to
            // RemotePos. For one 10-byte read "PING\0ABCD\0", "PING" is queued with Pos 5 (Done
            // false), then "ABCD" with Pos 10 (Done true). If a read ends mid-message, the next
            // Read waits up to 500 ms; a timeout throws, is logged as a read error, and drops the
            // partial text.
            byte[]  ReceiveBuffer = new Byte[1024];
            char[]  ReceiveChars  = new char[Encoding.UTF8.GetMaxCharCount(ReceiveBuffer.Length)];
            Decoder Utf8Decoder   = Encoding.UTF8.GetDecoder();   // keeps a character split between reads

            try
            {
                m_TcpDataComm.ReadStart(f_InSocket);
                // This stream does not own the socket, so closing it leaves the connection open.
                NetworkStream PosStream = new NetworkStream(f_InSocket);
                PosStream.ReadTimeout = c_ReadTimeOut;
                
                string    Request = "";

                bool Done;
                do
                {
                    int BytesRead = PosStream.Read(ReceiveBuffer, 0, ReceiveBuffer.Length);
                    if(BytesRead == 0)
                    {
                        // The peer closed; an unterminated partial request is discarded.
                        break;
                    }
                    int  Pos = 0;
                    Done     = false;
                    while(Pos < BytesRead)
                    {
                        int i = Pos;
                        for(; (Pos < BytesRead)  &&  (ReceiveBuffer[Pos] != 0); Pos++)
                        {
                        }
                        // The decoder carries a multi-byte character split across reads, so one
                        // Request can span several segments.
                        string Data = new string(ReceiveChars, 0, Utf8Decoder.GetChars(ReceiveBuffer, i, Pos - i, ReceiveChars, 0));
                        
                        m_TcpDataComm.ReadedData(f_InSocket, Data, false);
                        
                        Request += Data;
                        if(Pos < BytesRead  &&  ReceiveBuffer[Pos] == 0)
                        {
                            Pos++;
                            m_DataProcess.AddPrinterMessage(f_InSocket, Request);
                            Done        = (BytesRead == Pos);
                            Request     = "";
                        }
                    }
                }
                while(!Done);

                PosStream.Close();
                m_TcpDataComm.ReadEnd(f_InSocket);
            }
            catch(System.Exception Ex)
            {
                m_TcpDataComm.ReadError(f_InSocket, Ex);
            }
        }

        // Uzavreni socketu a ukonceni komunikace
        private void RemovePos(Socket f_PosSocket)
        {
            try
            {
                m_TcpDataComm.Disconnect(f_PosSocket);

                m_DataProcess.RemoveConnection(f_PosSocket);

                f_PosSocket.Shutdown(SocketShutdown.Both);
                f_PosSocket.Close();
            }
            catch(System.Exception Ex)
            {
                m_TcpDataComm.ConnectionError(f_PosSocket, Ex);
            }
        }

        private void SendPosResponse()
        {
            try
            {
                Socket PosSocket;
                string Response;

                while(m_DataProcess.GetPrinterResponse(out PosSocket, out Response))
                {
                    try
                    {
                        // Entries without a socket or with empty text are dequeued and dropped
                        // unsent.
                        if(PosSocket != null && !string.IsNullOrEmpty(Response))
                        {
                            // Kontrola stavu pripojeni
                            bool Connected;
                            try
                            {
                                Connected = PosSocket.Connected;
                            }
                            catch
                            {
                                Connected = false;
                            }
                            
                            // A client that disconnected before its answer is removed, and the
                            // next response is tried.
                            if(!Connected)
                            {
                                RemovePos(PosSocket);
                                continue;
                            }

                            // Preneseni odchozich dat
                            NetworkStream PosStream = new NetworkStream(PosSocket);
                            // The trailing "\0" is the terminator ReceivePosRequest splits on.
                            Byte[] Data = Encoding.UTF8.GetBytes(Response+"\0");
                            
                            // Zahajeni odesilani streamu dat
                            PosStream.Write(Data, 0, Data.Length);
                            
                            PosStream.Close();
                            
                            m_TcpDataComm.SendData(PosSocket, Response, true);
                            
                            m_DataProcess.NotifySend(PosSocket);
                        }
                    }
                    catch(System.Exception Ex)
                    {
                        m_TcpDataComm.SendError(PosSocket, Ex);
                        // Dropping the connection makes RemotePos reject responses later addressed
                        // to it.
                        this.RemovePos(PosSocket);
                    }
                }
            }
            catch(System.Exception Ex)
            {
                m_TcpEvent.WriteError(Ex);
            }
        }

        #endregion // Send/Receive Processing

        public bool SetCustomCommand(DCustomCommand f_CmdProcess)
        {
            if(m_DataProcess == null)
            {
                return false;
            }

            return m_DataProcess.SetCustomCommand(f_CmdProcess);
        }
    }
}
