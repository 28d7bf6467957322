using System;
using System.Collections.Generic;
using System.Text;

using Telbetec.FiStore.PrinterChannel;

namespace Telbetec.FiStore.FiStoreProv
{
    /// <summary>
    /// Provider that joins the POS requests of a remote POS channel to the fiscal printer. The
    /// requests go to the printer one at a time and in order; the printer's reply, or an error line
    /// that names the cause, goes back to the socket of that request.
    /// </summary>
    internal sealed class ReqRspController : IRemPosNote, IPrintChannelNote, IDisposable
    {
        private const string c_PacketTrailer = "\n";
        private const int    c_ReplyTimeOut  = 5000;

        private readonly object      m_Lock    = new object();
        private readonly Queue<KeyValuePair<string, object>> m_Waiting = new Queue<KeyValuePair<string, object>>();
        private readonly IRemPos     m_RemPos;
        private readonly string      m_PrinterPort;
        private PrintChannel         m_Channel;
        private object               m_PendingPoint = null;   // socket whose request is at the printer

        public ReqRspController(IRemPos f_RemPos, string f_PrinterPort)
        {
            m_RemPos      = f_RemPos;
            m_PrinterPort = f_PrinterPort;

            m_Channel = new PrintChannel(Encoding.UTF8);
            m_Channel.AdviseCommander(this);
            m_Channel.Open(f_PrinterPort);

            m_RemPos.AdviseProvider(this);
        }

        public void Dispose()
        {
            lock (m_Lock)
            {
                if (m_Channel == null)
                    return;

                m_RemPos.UnadviseProvider();
                m_Channel.UnadviseCommander();
                m_Channel.Dispose();   // closes the port too
                m_Channel = null;
            }
        }

        // Called on the TCP service thread: the new requests are taken over in order.
        void IRemPosNote.NotifyEvent(ChanEventType f_EventType, object f_ServicePoint)
        {
            if (f_EventType != ChanEventType.cevReceiveData)
                return;

            lock (m_Lock)
            {
                string Request;
                object ServicePoint;
                while (m_RemPos.ReceiveRequest(out Request, out ServicePoint) == ServChannelExcept.SCE_SUCCESS_3PAR)
                    m_Waiting.Enqueue(new KeyValuePair<string, object>(Request, ServicePoint));

                SendNext();
            }
        }

        // Called on the print channel's service thread.
        void IPrintChannelNote.NotifyComPortEvent(ComPortEventType f_EventType)
        {
            lock (m_Lock)
            {
                if (m_Channel == null)
                    return;

                string Reply = null;
                PrintChannelExcept Result = PrintChannelExcept.NoExcept;
                if (f_EventType == ComPortEventType.DataReady)
                    Result = m_Channel.Read(out Reply);

                // A reply that comes when no request waits for one is dropped.
                if (m_PendingPoint == null)
                    return;

                if (f_EventType == ComPortEventType.TimeOut)
                    Reply = "ERROR: TimeOut, the printer on " + m_PrinterPort + " did not answer";
                else if (Result == PrintChannelExcept.NoExcept)
                    Reply = Reply.Substring(0, Reply.Length - c_PacketTrailer.Length);
                else
                    Reply = ErrorLine(Result);

                m_RemPos.SendResponse(Reply, m_PendingPoint);
                m_PendingPoint = null;
                SendNext();
            }
        }

        private void SendNext()
        {
            while (m_PendingPoint == null && m_Waiting.Count > 0 && m_Channel != null)
            {
                KeyValuePair<string, object> Request = m_Waiting.Dequeue();

                PrintChannelExcept Result = PrintChannelExcept.NoExcept;
                if (!m_Channel.IsOpened)
                    Result = m_Channel.Open(m_PrinterPort);
                if (Result == PrintChannelExcept.NoExcept)
                    Result = m_Channel.Write(Request.Key + c_PacketTrailer, c_ReplyTimeOut);

                if (Result == PrintChannelExcept.NoExcept)
                    m_PendingPoint = Request.Value;
                else
                    m_RemPos.SendResponse(ErrorLine(Result), Request.Value);
            }
        }

        private string ErrorLine(PrintChannelExcept f_Result)
        {
            string Line = "ERROR: " + f_Result + ", printer port " + m_PrinterPort;
            if (m_Channel.LastException != null)
                Line += ": " + m_Channel.LastException.Message;
            return Line;
        }
    }
}
