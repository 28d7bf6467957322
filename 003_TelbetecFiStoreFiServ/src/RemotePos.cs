/*
 * Links TCP clients to the printer side through two FIFO lists. Requests from PrinterAccess are
 * taken out through IRemPos.ReceiveRequest. Responses handed in through IRemPos.SendResponse are
 * drained by PrinterAccess via GetPrinterResponse. m_Connections holds the sockets a response may
 * still target. PING and accepted custom commands are answered here without reaching the printer
 * queue, and the provider from AdviseProvider hears of connections, received data and sends.
 */
using System;
using System.Collections.Generic;
using System.Net.Sockets;

using Telbetec.FiStore.FiStoreProv;

namespace Telbetec.FiStore.FiServ
{
    internal sealed class RemotePos : IRemPos, IDisposable
    {
        /// <summary>
        /// Pairs a message with the client socket it came from or goes to.
        /// </summary>
        struct SReqRspData
        {
            public Socket   m_Socket;   // Source or destination address
            public string   m_Data;     // Request or Response message
        }

        private IRemPosNote         m_pIRemPosNote  = null;
        private ReqRspController    m_Printer       = null;
        private List<SReqRspData>   m_Requests      = null;
        private List<SReqRspData>   m_Responses     = null;
        private List<Socket>        m_Connections   = null;
        /// <summary>
        /// Set through SetCustomCommand; while null, every non-PING request goes to the printer
        /// queue.
        /// </summary>
        private DCustomCommand      m_CmdProcess    = null;

        #region Construction, Dispose

        public RemotePos()
        {
            m_Requests    = new List<SReqRspData>(31);
            m_Responses   = new List<SReqRspData>(31);
            m_Connections = new List<Socket>(31);
        }

        public void Connect(string f_PrinterPort)
        {
            // Passes this instance as the controller's IRemPos; Dispose assumes Connect ran.
            m_Printer = new ReqRspController(this, f_PrinterPort);
        }

        public void Dispose()
        {
            m_Printer.Dispose();
        }

        #endregion  // Construction, Dispose

        public bool  IsNewConnection(Socket f_Socket)
        {
            return !m_Connections.Contains(f_Socket);
        }

        public int  ConnectionCount
        {
            get
            {
                return m_Connections.Count;
            }
        }

        public Socket  GetSocket(int f_nConnectionPos)
        {
            return m_Connections[f_nConnectionPos];
        }

        public void  AddConnection(Socket f_Socket)
        {
            if(m_pIRemPosNote != null)
            {
                m_pIRemPosNote.NotifyEvent(ChanEventType.cevNewConnection, f_Socket);
            }
            
            m_Connections.Add(f_Socket);
        }

        public void  RemoveConnection(Socket f_Socket)
        {
            if(m_pIRemPosNote != null)
            {
                // Raised even for a socket that was never listed.
                m_pIRemPosNote.NotifyEvent(ChanEventType.cevBreakConnection, f_Socket);
            }

            try
            {
                m_Connections.Remove(f_Socket);
            }
            catch
            {
            }
        }

        public void  NotifySend(Socket f_Socket)
        {
            if(m_pIRemPosNote != null)
            {
                m_pIRemPosNote.NotifyEvent(ChanEventType.cevSendData, f_Socket);
            }
        }

        /// <summary>
        /// PING in any case is answered with PONG. Other text not starting with "&lt;" is offered
        /// to the custom-command hook, whose non-empty reply is queued to the client. Everything
        /// else is trimmed, queued and announced to the provider. The PING and hook checks see the
        /// untrimmed text.
        /// </summary>
        public void  AddPrinterMessage(Socket f_Socket, string f_Request)
        {
            string ResultMsg;

            // Priradenie socketu do frontu odchozich zprav
            if(this.IsNewConnection(f_Socket))
            {
                // Listing the socket lets responses to it pass MySendResponse's check.
                this.AddConnection(f_Socket);
            }

            // PING - TCP/IP - response is needed
            if(!string.IsNullOrEmpty(f_Request))
            {
                if(f_Request.ToUpper().Equals("PING"))
                {
                    this.SendPongResponse(f_Socket);
                    return;
                }
                
                if(m_CmdProcess != null &&
                   !f_Request.StartsWith("<") && 
                   m_CmdProcess(f_Request, out ResultMsg))
                {
                    if(!string.IsNullOrEmpty(ResultMsg))
                    {
                        this.MySendResponse(ResultMsg, f_Socket);
                    }

                    return;
                }
            }

            // An empty request skips the checks above and is queued as "".
            f_Request = f_Request.Trim();
            
            SReqRspData MsgData;

            MsgData        = new SReqRspData();
            MsgData.m_Socket = f_Socket;
            MsgData.m_Data   = f_Request;
            m_Requests.Add(MsgData);

            if(m_pIRemPosNote == null)
            {
                return;
            }

            m_pIRemPosNote.NotifyEvent(ChanEventType.cevReceiveData, f_Socket);
        }

        #region IRemPos Interface
        // Called by Control for SET Providers notifing events
        void  IRemPos.AdviseProvider(IRemPosNote f_Provider)
        {
            m_pIRemPosNote = f_Provider;
        }

        // Called by Control for REMOVE Providers from notifing events
        void  IRemPos.UnadviseProvider()
        {
            m_pIRemPosNote = null;
        }

        ServChannelExcept  IRemPos.ReceiveRequest(out string  f_Request,
                                                  out object  f_ServicePoint)
        {
            f_Request      = null;
            f_ServicePoint = null;

            // bez dat neni chyba
            if(m_Requests == null)
            {
                // An empty queue is reported as "no response", not as an error, and both outputs
                // stay null.
                return ServChannelExcept.SCE_NORESPONSE_3PAR;
            }
            if(m_Requests.Count < 1)
            {
                return ServChannelExcept.SCE_NORESPONSE_3PAR;
            }

            // precteni prijate zpravy dle principu FIFO
            f_Request      = m_Requests[0].m_Data;
            // The socket is handed out as the service point that SendResponse later needs.
            f_ServicePoint = m_Requests[0].m_Socket;
            m_Requests.RemoveAt(0);

            return ServChannelExcept.SCE_SUCCESS_3PAR;
        }

        private ServChannelExcept  MySendResponse(string f_Response, object f_ServicePoint)
        {
            try
            {
                // Verifikace vhodnosti socketu
                SReqRspData MsgData;

                MsgData        = new SReqRspData();
                MsgData.m_Socket = (f_ServicePoint as Socket);

                if(MsgData.m_Socket != null)
                {
                    // A socket already removed or never added is refused, so no answer is queued
                    // for a closed client.
                    if(this.IsNewConnection(MsgData.m_Socket))
                    {
                        MsgData.m_Socket = null;
                    }
                }

                if(MsgData.m_Socket == null)
                {
                    // Also reached when the service point is not a Socket.
                    return ServChannelExcept.SCE_ERROR_2PAR;
                }
                
                MsgData.m_Data = f_Response;

                m_Responses.Add(MsgData);
            }
            catch
            {
                return ServChannelExcept.SCE_ERROR_2PAR;
            }

            return ServChannelExcept.SCE_SUCCESS_3PAR;
        }

        internal void SendPongResponse(object f_ServicePoint)
        {
            // The result is ignored; a PONG for an unlisted socket is silently not queued.
            this.MySendResponse("PONG", f_ServicePoint);
        }

        ServChannelExcept IRemPos.SendResponse(string f_Response,
                                               object f_ServicePoint)
        {
            return MySendResponse(f_Response, f_ServicePoint);
        }
        #endregion  // IRemPos Interface

        public bool  IsResponse
        {
            get
            {
                if(m_Responses == null)
                {
                    return false;
                }

                return m_Responses.Count > 0;
            }
        }

        public bool  GetPrinterResponse(out Socket  f_Socket, out string  f_Response)
        {
            f_Socket   = null;
            f_Response = null;

            if(!this.IsResponse)
            {
                return false;
            }

            SReqRspData RspData;

            // Oldest first, in the order the printer side supplied them.
            RspData = m_Responses[0];
            m_Responses.RemoveAt(0);

            f_Socket   = RspData.m_Socket;
            f_Response = RspData.m_Data;

            return true;
        }

        public bool SetCustomCommand(DCustomCommand f_CmdProcess)
        {
            // Passing null disables the hook; the call always reports success.
            m_CmdProcess = f_CmdProcess;

            return true;
        }

    }
}
