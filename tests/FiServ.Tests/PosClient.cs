using System;
using System.IO;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace FiServ.Tests
{
    /// <summary>
    /// A point-of-sale client on 127.0.0.1: requests and replies end with a NUL character.
    /// </summary>
    internal sealed class PosClient : IDisposable
    {
        private readonly TcpClient m_Client;

        public PosClient(int f_Port)
        {
            m_Client = new TcpClient("127.0.0.1", f_Port);
        }

        public void Send(string f_Request)
        {
            byte[] Data = Encoding.UTF8.GetBytes(f_Request + "\0");
            m_Client.GetStream().Write(Data, 0, Data.Length);
        }

        /// <summary>Sends the request in two writes 200 ms apart, the first one f_Split bytes long.</summary>
        public void SendInTwo(string f_Request, int f_Split)
        {
            byte[] Data = Encoding.UTF8.GetBytes(f_Request + "\0");
            m_Client.GetStream().Write(Data, 0, f_Split);
            Thread.Sleep(200);
            m_Client.GetStream().Write(Data, f_Split, Data.Length - f_Split);
        }

        /// <summary>The reply without its NUL; an IOException when none comes in time.</summary>
        public string Receive(int f_TimeOut = 10000)
        {
            m_Client.ReceiveTimeout = f_TimeOut;
            MemoryStream Reply = new MemoryStream();
            int Byte;
            while ((Byte = m_Client.GetStream().ReadByte()) > 0)
                Reply.WriteByte((byte)Byte);
            if (Byte < 0)
                throw new IOException("Connection closed");
            return Encoding.UTF8.GetString(Reply.ToArray());
        }

        /// <summary>Asks on a new connection, trying again until the server answers.</summary>
        public static string Ask(int f_Port, string f_Request, int f_TimeOut = 20000)
        {
            DateTime Deadline = DateTime.Now.AddMilliseconds(f_TimeOut);
            while (true)
            {
                try
                {
                    using (PosClient Client = new PosClient(f_Port))
                    {
                        Client.Send(f_Request);
                        return Client.Receive();
                    }
                }
                catch (Exception) when (DateTime.Now < Deadline)
                {
                    Thread.Sleep(200);
                }
            }
        }

        public void Dispose()
        {
            m_Client.Close();
        }
    }
}
