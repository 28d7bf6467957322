/*
 * Wraps a TCP connection that exchanges UTF-8 text messages, each ended by a NUL character.
 * Connect opens the client and stream that Send, Read, BufferReset and IsConnected all rely on,
 * and DisConnect drops them. Send appends the terminator and writes at once, while Read polls the
 * socket with short sleeps, gathering decoded text until it ends with the terminator or the
 * timeout passes. Traffic in both directions can be appended to a log file whose path
 * LogNastavitCestu sets.
 */
using System;
using Microsoft.VisualBasic;
using System.Net.Sockets;
using System.Text;

namespace ObneDor.FiscalModul.TelbetecTcp
{
    class TcpIO
    {
        /// <summary>
        /// Pause in milliseconds between polls inside Read.
        /// </summary>
        const int TreadSleepReadCyklus = 10;
        TcpClient TcpClient;
        NetworkStream TcpStream;
        string LogCesta;
        bool _LogZapnuty;
        Decoder Utf8Decoder = Encoding.UTF8.GetDecoder();   // keeps a character split between reads

        public TcpIO()
        {
            _LogZapnuty = false;
        }

        internal bool LogZapnuty { get => _LogZapnuty; set => _LogZapnuty = value; }

        //zapise text do logu suboru
        private void Log(string Text)
        {
            // Appends to the path last given to LogNastavitCestu; nothing else sets that path.
            Ostatne.StrToFile(Text, LogCesta, append: true);
        }

        private eTcpIOChyby SendData(string Data)
        {
            // The NUL after the text marks the message end; exceptions from the write propagate,
            // so OK means only that the write returned.
            byte[] ByteArray = Encoding.UTF8.GetBytes(string.Format("{0}{1}", Data, Strings.Chr(0)));
            string LogData = string.Format("{2}>>>SEND{2}{1}{2}{2}{0}{2}", Data, DateAndTime.Now, Environment.NewLine);

            //poslanie a zalogovanie
            TcpStream.Write(ByteArray, 0, ByteArray.Length);
            if (LogZapnuty == true)
            {
                Log(LogData);
            }

            return eTcpIOChyby.OK;
        }

        private eTcpIOChyby ReadData(ref string Data)
        {
            eTcpIOChyby vysledok;
            byte[] ByteArray = new byte[TcpClient.ReceiveBufferSize + 1];
            // Non-blocking check: with nothing in the receive buffer it returns ZiadneData at
            // once, leaving the waiting to Read.
            int PocetPrijatychZnakov = TcpClient.Available;
            if (PocetPrijatychZnakov == 0)
            {
                vysledok = eTcpIOChyby.ZiadneData;
            }
            else
            {
                //citanie a zalogovanie
                PocetPrijatychZnakov = TcpStream.Read(ByteArray, 0, ByteArray.Length);
                char[] Znaky = new char[Encoding.UTF8.GetMaxCharCount(PocetPrijatychZnakov)];
                // The shared decoder holds back an incomplete multi-byte sequence at the end of
                // this chunk and completes it on the next call, so a character split across reads
                // comes out whole.
                Data = new string(Znaky, 0, Utf8Decoder.GetChars(ByteArray, 0, PocetPrijatychZnakov, Znaky, 0));
                string LogData = string.Format("{2}<<<RECEIVE{2}{1}{2}{2}{0}{2}", Data, DateAndTime.Now, Environment.NewLine);

                if (LogZapnuty == true)
                {
                    Log(LogData);
                }

                vysledok = eTcpIOChyby.OK;
            }

            return vysledok;
        }

        //funkcia posle data 
        public eTcpIOChyby Send(string Data)
        {
            eTcpIOChyby vysledok;

            //client nie je pripojeny
            if (IsConnected() == false)
            {
                vysledok = eTcpIOChyby.Nepripojene;
            }
            else
            {
                vysledok = SendData(Data);
            }

            return vysledok;
        }

        //prijme data do casoveho okna
        public eTcpIOChyby Read(ref string Data, int TimeOut)
        {
            eTcpIOChyby vysledok;
            string ReadBuffer = "";

            //nepripojene
            if (IsConnected() == false)
            {
                vysledok = eTcpIOChyby.Nepripojene;
            }
            else
            {
                Data = "";
                // A zero or negative TimeOut skips the loop and reports TimeOut.
                DateTime TimeoutTime = DateAndTime.Now.AddMilliseconds(TimeOut);
                while (DateTime.Compare(TimeoutTime, DateAndTime.Now) > 0)
                {
                    string tmp = "";
                    if (ReadData(ref tmp) == eTcpIOChyby.OK)
                    {
                        ReadBuffer += tmp;
                        // A message ends only when the accumulated text ends with NUL; that NUL is
                        // cut off before returning.
                        if (ReadBuffer.EndsWith(Strings.Chr(0).ToString()) == true)
                        {
                            Data = Strings.Left(ReadBuffer, ReadBuffer.Length - 1);
                            break;
                        }
                    }

                    System.Threading.Thread.Sleep(TreadSleepReadCyklus);
                }

                // An empty result counts as a timeout, including a message made of the terminator
                // alone.
                if (string.IsNullOrEmpty(Data))
                {
                    vysledok = eTcpIOChyby.TimeOut;
                }
                else
                {
                    vysledok = eTcpIOChyby.OK;
                }
            }

            return vysledok;
        }

        //funkcia pripoji handler na zadanu adresu a port
        public eTcpIOChyby Connect(string Adresa, int Port)
        {
            eTcpIOChyby vysledok;
            // Any existing connection is dropped first, so calling Connect again reconnects.
            DisConnect();
            TcpClient = new TcpClient();

            //nastavenie a pripojenie
            try
            {
                TcpClient.Connect(Adresa, Port);
            }
            catch (SocketException ex)
            {
                // Only this socket error code maps to NenajdenyServer; other socket errors fall
                // through to the Connected check and end as NeznamaChyba, while non-socket
                // exceptions propagate.
                switch (ex.ErrorCode)
                {
                    case 11001:
                        {
                            vysledok = eTcpIOChyby.NenajdenyServer;
                            TcpClient.Close();
                            TcpClient = null;
                            return vysledok;
                        }
                }
            }

            if (TcpClient.Connected == true)
            {
                TcpStream = TcpClient.GetStream();
                vysledok = eTcpIOChyby.OK;
            }
            else
            {
                TcpClient.Close();
                TcpClient = null;
                vysledok = eTcpIOChyby.NeznamaChyba;
            }

            return vysledok;
        }

        //funkcia odpoji handler
        public eTcpIOChyby DisConnect()
        {
            eTcpIOChyby vysledok;
            if (!(TcpClient == null))
            {
                try
                {
                    // A socket error during shutdown closes the client and reports NeznamaChyba;
                    // either way both fields end up null, so IsConnected turns false.
                    TcpClient.Client.Shutdown(SocketShutdown.Both);
                    TcpStream.Close();
                    TcpStream.Dispose();
                }
                catch (SocketException)
                {
                    TcpClient.Close();
                    TcpClient = null;
                    TcpStream = null;
                    vysledok = eTcpIOChyby.NeznamaChyba;
                    return vysledok;
                }
            }

            TcpClient = null;
            TcpStream = null;
            vysledok = eTcpIOChyby.OK;
            return vysledok;
        }

        //funkcia overi ci je vsetko ok s pripojenim na ine zariadenie
        public bool IsConnected()
        {
            bool vysledok;
            // Connected reflects the socket state as of its last operation, so a peer that has
            // gone away can still show as connected until a read or write fails.
            if (TcpClient != null & TcpStream != null && TcpClient.Connected == true)
            {
                vysledok = true;
            }
            else
            {
                vysledok = false;
            }

            return vysledok;
        }

        //vyprazdni buffer
        public void BufferReset()
        {
            string data = "";
            // Reads and discards until no bytes remain, pausing 1 ms before each read; discarded
            // data is still logged when logging is on.
            if (IsConnected() == true)
            {
                do
                    System.Threading.Thread.Sleep(1);
                while (ReadData(ref data) != eTcpIOChyby.ZiadneData);
            }
        }

        //nastavi cestu logu
        public void LogNastavitCestu(string Cesta)
        {
            LogCesta = Cesta;
        }
    }
}
