/*
 * Carries newline-terminated text packets over a serial port between a caller and a device. Open
 * checks a COMn name, sets 38400 baud 8N1, starts the ServiceLoop thread and then opens the port
 * and hooks DataReceived. DataReceived only signals an event. ServiceLoop wakes on that event or
 * every 10 ms, appends incoming text to the shared buffer under m_PacketLock, and notifies the
 * advised commander of DataReady or of a TimeOut deadline set by Write. Read hands a finished
 * packet to the caller and clears the buffer, while Close and Dispose stop the thread and shut the
 * port through SafePortClose.
 */
using System;
using System.IO.Ports;
using System.Text;
using System.Threading;
using System.IO;
using System.Reflection;
using Telbetec.FiStore.FiStoreProv;
using Telbetec.Utils;

namespace Telbetec.FiStore.PrinterChannel
{
    /// <summary>
    /// Commander callbacks (DataReady, TimeOut) run on the service thread, not on the thread that
    /// called Open, Read or Write.
    /// </summary>
    public sealed class PrintChannel : IPrintChannel, IDisposable
    {
        /// <summary>
        /// Set to null by Dispose, and replaced by a new unopened SerialPort when a close inside
        /// the service thread or the presence check fails; every member checks it for null first.
        /// </summary>
        public SerialPort m_SerialPort;

        /// <summary>
        /// Derives the config path from the executing assembly's path by swapping its last three
        /// characters for "cfg", so "Channel.dll" becomes "Channel.cfg".
        /// </summary>
        private static string GetConfigFileName()
        {
            string l_FileName = Assembly.GetExecutingAssembly().Location;
            l_FileName = l_FileName.Substring(0, (l_FileName.Length - 3)) + "cfg";
            return l_FileName;
        }

        #region Constants
        private const string c_PacketTrailer = "\n";
        /// <summary>
        /// Longest wait, in milliseconds, of one ServiceLoop pass, so flag changes and timeouts are
        /// seen within about 10 ms.
        /// </summary>
        private const int c_RefreshTime = 10;
        #endregion //Constants

        #region Variables
        /// <summary>
        /// Milliseconds added to every positive Write timeout; 0 unless the config file sets
        /// ExtendTimeOut.
        /// </summary>
        private readonly int r_ExtendTimeOut;
        private AutoResetEvent m_PortReceivedDataEvent;
        private Thread m_DataReceivedThread;
        private bool m_bActiveDataReceivedThread = true;
        private IPrintChannelNote m_Commander;
        /// <summary>
        /// Reply deadline in DateTime ticks, where 0 means none is pending. Write sets it, and a
        /// finished packet, a reported timeout, a failed send or a port close clear it.
        /// </summary>
        private long m_TimeOutTicks = 0;
        /// <summary>
        /// Received text gathered since the last packet handed out by Read; a packet is complete
        /// once this ends with c_PacketTrailer.
        /// </summary>
        private string m_ReadedPacket;
        /// <summary>
        /// Holds the port name only after a successful Open whose port the OS lists; while null,
        /// IsSerialPortError skips the presence check.
        /// </summary>
        private string m_PortName;
        private Encoding m_Encoding;
        /// <summary>
        /// Lock object shared by Open, Close and IsSerialPortError, so a port removal found by the
        /// service thread cannot interleave with opening or closing.
        /// </summary>
        private string m_LockState = "ComLock";
        private readonly object m_PacketLock = new object();
        private IDataCommLogMsg m_MyLog = LogFactory.CreateDataCommLog("FP_LinkLayer");
        #endregion //Variables

        public PrintChannel(Encoding f_Encoding)
        {
            m_Commander = null; m_Encoding = f_Encoding;
            m_SerialPort = new SerialPort(); m_SerialPort.PortName = "*";
            m_SerialPort.Encoding = f_Encoding;
            m_PortReceivedDataEvent = new AutoResetEvent(false);
            r_ExtendTimeOut = 0;
            try
            {
                // Each pass reads one line. Any exception ends reading and keeps the value found
                // so far, including the one raised at end of file when ReadLine returns null and
                // Split is called on it. A missing file or a bad number leaves r_ExtendTimeOut at
                // 0.
                using (StreamReader l_Reader = new StreamReader(GetConfigFileName()))
                while (true)
                {
                    string[] arrSplit = l_Reader.ReadLine().Split('=');
                    // Only lines holding exactly one '=' count, with the key compared
                    // case-insensitively; "ExtendTimeOut=500" sets 500 ms.
                    if (arrSplit.Length == 2)
                    {
                        if (arrSplit[0].Equals("ExtendTimeOut", StringComparison.InvariantCultureIgnoreCase))
                        {
                            r_ExtendTimeOut = Int32.Parse(arrSplit[1]);
                        }
                    }
                }
            }
            catch
            {

            }
        }

        #region IDisposable Members

        /// <summary>
        /// To Dispose Print Channel unmanaged resources.
        /// </summary>
        public void Dispose()
        {
            try
            {
                Close();
            }
            catch { }
            // Clears the flag even if Close threw, then waits 30 ms on an event nothing sets,
            // which is a plain pause that lets the service thread see the flag.
            m_bActiveDataReceivedThread = false;
            AutoResetEvent l_DeactivateThread = new AutoResetEvent(false);
            l_DeactivateThread.WaitOne(30, false);
            // With the port null, a running ServiceLoop breaks out and later calls return
            // WrongObject.
            m_SerialPort = null;
            m_PortReceivedDataEvent = null;
            UnadviseCommander();
            m_MyLog.Dispose();
        }

        #endregion

        #region IPrintChannel Members

        public void AdviseCommander(IPrintChannelNote Commander)
        {
            m_Commander = Commander;
        }

        public void UnadviseCommander()
        {
            m_Commander = null;
        }

        #region Open/Close
        public PrintChannelExcept Open(string PortName)
        {
            lock (m_LockState)
            {
                LastException = null;

                if (m_SerialPort == null)
                    return PrintChannelExcept.WrongObject;

                if (m_SerialPort.IsOpen == true)
                    return PrintChannelExcept.Opened;

                // The name must be "COM" followed by text Byte.Parse accepts (0 to 255): "com3"
                // becomes "COM3" and passes, while "COM" or "COM256" return InvalidParam.
                PortName = PortName.ToUpper();
                if (PortName.StartsWith("COM") == false)
                    return PrintChannelExcept.InvalidParam;

                if (PortName.Length < 4)
                    return PrintChannelExcept.InvalidParam;
                {
                    string TempStr = PortName.Substring(3);
                    try
                    {
                        Byte.Parse(TempStr);
                    }
                    catch (Exception Err)
                    {
                        LastException = Err;
                        m_MyLog.ConnectionError(m_SerialPort, Err);
                        return PrintChannelExcept.InvalidParam;
                    }
                }

                m_SerialPort.PortName = PortName;
                m_SerialPort.BaudRate = 38400;
                m_SerialPort.StopBits = StopBits.One;
                m_SerialPort.DataBits = 8;
                m_SerialPort.Parity = Parity.None;

                // Drops any handler left from an earlier Open, so reopening does not subscribe
                // DataReceived twice.
                try { m_SerialPort.DataReceived -= new SerialDataReceivedEventHandler(DataReceived); }
                catch { }

                try
                {
                    m_ReadedPacket = "";
                    // The service thread starts before the port opens; until the port is open it
                    // only idles in the loop, and it is stopped again when the port does not open.
                    m_DataReceivedThread = new Thread(new ThreadStart(ServiceLoop));
                    // The flag is set before Start so the new loop does not exit on its first
                    // check.
                    m_bActiveDataReceivedThread = true;
                    m_DataReceivedThread.Start();
                }
                catch (Exception Err)
                {
                    LastException = Err;
                    m_MyLog.ConnectionError(m_SerialPort, Err);
                    return PrintChannelExcept.ThreadCreation;
                }
                try
                {
                    m_SerialPort.Open();
                    if (m_SerialPort.IsOpen == false)
                        return PrintChannelExcept.DeviceConnection;

                    m_MyLog.Connect(m_SerialPort);
                }
                catch (Exception Err)
                {
                    LastException = Err;
                    m_MyLog.ConnectionError(m_SerialPort, Err);
                    m_bActiveDataReceivedThread = false;
                    // Join returns within about one 10 ms pass, because the loop checks the flag
                    // after each wait.
                    m_DataReceivedThread.Join();
                    return PrintChannelExcept.DeviceConnection;
                }

                try
                {
                    m_SerialPort.DataReceived += new SerialDataReceivedEventHandler(DataReceived);
                    // If the OS does not list the port, m_PortName stays null and removal
                    // detection is off for this session.
                    if (string.IsNullOrEmpty(PortName) == false && ComPortExists(PortName))
                        m_PortName = PortName;
                    else
                        m_PortName = null;
                    return PrintChannelExcept.NoExcept;
                }
                catch (Exception Err)
                {
                    LastException = Err;
                    m_MyLog.ConnectionError(m_SerialPort, Err);
                    return PrintChannelExcept.DeviceConnection;
                }
            }
        }

        public PrintChannelExcept Close()
        {
            try
            {
                // Stops the service thread before taking m_LockState, because IsSerialPortError on
                // that thread takes the same lock; a thread still running after 50 ms is aborted.
                m_bActiveDataReceivedThread = false;
                if (m_DataReceivedThread != null && !m_DataReceivedThread.Join(50))
                    m_DataReceivedThread.Abort();
            }
            catch (Exception Err)
            {
                LastException = Err;
                m_MyLog.ConnectionError(m_SerialPort, Err);
            }
            
            m_MyLog.Disconnect(m_SerialPort);
            lock (m_LockState)
            {
                LastException = null;
                m_PortName = null;

                // Even when the port was not open, the thread has already been stopped and
                // m_PortName cleared.
                if (IsOpened == false)
                    return PrintChannelExcept.NoOpened;

                m_ReadedPacket = "";
                if (!SafePortClose("Close()"))
                    return PrintChannelExcept.DeviceConnection;

                return PrintChannelExcept.NoExcept;
            }
        }

        public bool IsOpened
        {
            get
            {
                if (m_SerialPort == null)
                    return false;
                return m_SerialPort.IsOpen;
            }
        }
        #endregion //Open/Close

        #region Read/Write

        public PrintChannelExcept Read(out string Data)
        {
            Data = null;
            if (m_SerialPort == null)
                return PrintChannelExcept.WrongObject;
            if (m_SerialPort.IsOpen == false)
                return PrintChannelExcept.NoOpened;

            // An empty buffer means nothing has arrived since the last complete packet.
            if (string.IsNullOrEmpty(m_ReadedPacket))
                return PrintChannelExcept.NoPacket;

            // ServiceLoop takes the same lock to read the port and append, so the two threads never
            // read the port or change the buffer at the same time.
            lock (m_PacketLock)
            {
                // Reads anything ServiceLoop has not drained yet, so a packet that just arrived
                // can be returned without waiting for the next pass.
                if (m_SerialPort.BytesToRead > 0)
                {
                    string Buffer = m_SerialPort.ReadExisting();
                    m_ReadedPacket = m_ReadedPacket + Buffer;
                }
                // Only the buffer's end is checked, so two packets that arrive back to back come
                // back together in one string, trailer included.
                if (m_ReadedPacket.EndsWith(c_PacketTrailer) == true)
                {
                    m_MyLog.ReadedData(m_SerialPort, m_ReadedPacket, true);
                    Data = m_ReadedPacket;
                    m_ReadedPacket = "";
                    return PrintChannelExcept.NoExcept;
                }
            }
            // Reached when the buffer holds text with no trailer yet; that text stays for the next
            // call.
            m_MyLog.ReadError(m_SerialPort, "NotFinished");
            return PrintChannelExcept.Incomplete;
        }

        public PrintChannelExcept Write(string Data, int TimeOut)
        {
            LastException = null;
            try
            {
                // SendStart is logged before the checks, and the finally block logs SendEnd on
                // every return path.
                m_MyLog.SendStart(m_SerialPort);
                if (m_SerialPort == null)
                    return PrintChannelExcept.WrongObject;
                if (m_SerialPort.IsOpen == false)
                    return PrintChannelExcept.NoOpened;
                if (Data == null)
                    return PrintChannelExcept.InvalidParam;
                // The caller supplies the trailer; Write adds none.
                if (Data.EndsWith(c_PacketTrailer) == false)
                    return PrintChannelExcept.InvalidParam;

                // Sending needs a live service thread, because DataReady and TimeOut notices come
                // only from ServiceLoop.
                if (m_bActiveDataReceivedThread == false)
                    return PrintChannelExcept.ThreadCreation;
                if (m_DataReceivedThread.IsAlive == false)
                    return PrintChannelExcept.ThreadCreation;

                try
                {
                    m_MyLog.SendData(m_SerialPort, Data, false);
                    // The deadline is set before writing, so a fast reply clears it rather than
                    // being overwritten. With TimeOut 1000 and ExtendTimeOut 500 it falls 1.5 s
                    // from now, and a TimeOut of 0 or less leaves any earlier deadline as it was.
                    if (TimeOut > 0)
                        m_TimeOutTicks = DateTime.Now.AddMilliseconds(TimeOut + r_ExtendTimeOut).Ticks;
                    m_SerialPort.Write(Data);
                    return PrintChannelExcept.NoExcept;
                }
                catch (Exception Err)
                {
                    // Clears the deadline so a failed send does not later produce a TimeOut
                    // notice.
                    m_TimeOutTicks = 0;
                    LastException = Err;
                    m_MyLog.SendError(m_SerialPort, Err);
                    return PrintChannelExcept.TransmissionFailed;
                }
            }
            finally
            {
                m_MyLog.SendEnd(m_SerialPort);
            }
        }
        #endregion
        #endregion //IPrintChannel Members

        #region Inner methods
        /// <summary>
        /// Runs on the port's event thread and only wakes ServiceLoop, so all reading happens on
        /// the service thread under m_PacketLock.
        /// </summary>
        private void DataReceived(object Sender, SerialDataReceivedEventArgs ReceivedData)
        {
            m_PortReceivedDataEvent.Set();
        }

        private void ServiceLoop()
        {
            try
            {
                while (m_bActiveDataReceivedThread)
                {
                    if (m_PortReceivedDataEvent != null)
                        m_PortReceivedDataEvent.WaitOne(c_RefreshTime, false);
                    else
                        Thread.Sleep(c_RefreshTime);

                    // A null port (set by Dispose or a failed close) ends the loop.
                    if (m_SerialPort == null)
                        break;
                    if (m_SerialPort.IsOpen == true)
                    {
                        // A port the OS no longer lists is closed there, and the loop ends.
                        if (IsSerialPortError())
                            break;

                        lock (m_PacketLock)
                        {
                            if (m_SerialPort.BytesToRead > 0)
                            {
                                string Buffer = m_SerialPort.ReadExisting();
                                m_ReadedPacket = m_ReadedPacket + Buffer;
                                // DataReady is raised when the appended text completes a packet;
                                // the text stays in the buffer until Read takes it.
                                if (m_ReadedPacket.EndsWith(c_PacketTrailer) == true)
                                {
                                    m_TimeOutTicks = 0;
                                    if (m_Commander != null)
                                        m_Commander.NotifyComPortEvent(ComPortEventType.DataReady);
                                }
                            }
                        }
                        // Resetting the ticks before notifying makes each deadline produce a
                        // single TimeOut.
                        if (m_TimeOutTicks > 0 && DateTime.Now.Ticks > m_TimeOutTicks)
                        {
                            m_TimeOutTicks = 0;
                            if (m_Commander != null)
                                m_Commander.NotifyComPortEvent(ComPortEventType.TimeOut);
                        }
                    }
                }
            }
            catch (Exception Err)
            {
                // Any exception ends the thread. A pending deadline is reported as TimeOut, the
                // port is closed, and if closing fails a new unopened SerialPort with the same
                // encoding takes its place.
                if (m_TimeOutTicks > 0 && m_Commander != null)
                    m_Commander.NotifyComPortEvent(ComPortEventType.TimeOut);
                m_TimeOutTicks = 0;
                m_MyLog.ConnectionError(m_SerialPort, "{1}: {0}", Err.ToString(), "ServiceLoop().catch.1");
                try
                {
                    if (!SafePortClose("ServiceLoop(): catch (" + Err.Message + ")"))
                    {
                        m_SerialPort = new SerialPort();
                        m_SerialPort.Encoding = m_Encoding;
                    }
                }
                catch (Exception Err2)
                {
                    m_MyLog.ConnectionError(m_SerialPort, "{1}: {0}", Err2.ToString(), "ServiceLoop().catch.2");
                }
            }
            // Cleared on every exit, so Write returns ThreadCreation until Open starts a new
            // thread.
            m_bActiveDataReceivedThread = false;
        }

        /// <summary>
        /// The most recent caught exception; Open, Close and Write reset it to null before working.
        /// </summary>
        public Exception LastException
        {
            get;
            private set;
        }

        /// <summary>
        /// Returns true only when the OS port list holds exactly this name, case-sensitively, which
        /// is why Open uppercases the name first.
        /// </summary>
        private static bool ComPortExists(string f_PortName)
        {
            string[] ports = SerialPort.GetPortNames();
            foreach (string port in ports)
            {
                // Whole-name match, so "COM1" does not match "COM10".
                if (!string.IsNullOrEmpty(port) && port == f_PortName)
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Returns true when the remembered port has disappeared from the OS list; before returning
        /// it reports any pending TimeOut and closes the port, or swaps in a new SerialPort if the
        /// close fails.
        /// </summary>
        private bool IsSerialPortError()
        {
            lock (m_LockState)
            {
                if (m_PortName == null)
                    return false;

                if (ComPortExists(m_PortName))
                    return false;

                if (m_TimeOutTicks > 0 && m_Commander != null)
                    m_Commander.NotifyComPortEvent(ComPortEventType.TimeOut);
                m_TimeOutTicks = 0;
                if (m_SerialPort == null)
                    return true;

                if (!SafePortClose("IsSerialPortError(COM_PORT_LIST_TEST)"))
                {
                    m_SerialPort = new SerialPort();
                    m_SerialPort.Encoding = m_Encoding;
                }
                return true;
            }            
        }

        /// <summary>
        /// Unhooks DataReceived, closes the base stream and then the port, and logs each failure
        /// without stopping. Returns true only if no step threw, and false at once for a null port.
        /// </summary>
        private bool SafePortClose(string f_CloseFunctionName)
        {
            if (m_SerialPort == null)
                return false;

            try
            {
                m_SerialPort.DataReceived -= new SerialDataReceivedEventHandler(DataReceived);
            }
            catch (Exception Err2)
            {
                LastException = Err2;
                m_MyLog.ConnectionError(m_SerialPort, Err2);
            }
            
            bool l_bCloseFailed = false;

            Stream l_BaseStream = m_SerialPort.BaseStream;
            if (m_SerialPort.IsOpen && l_BaseStream != null)
            {
                try
                {
                    // Keeps the base stream's finalizer from running after the stream is closed
                    // here; a throw counts as a failed close.
                    GC.SuppressFinalize(l_BaseStream);
                }
                catch (Exception Err)
                {
                    l_bCloseFailed = true;
                    LastException = Err;
                    m_MyLog.ConnectionError(m_SerialPort, Err);
                }
                try
                {
                    l_BaseStream.Close();
                }
                catch (Exception Err)
                {
                    l_bCloseFailed = true;
                    LastException = Err;
                    m_MyLog.ConnectionError(m_SerialPort, Err);
                }
            }
            try
            {
                m_SerialPort.Close();
            }
            catch (Exception Err2)
            {
                l_bCloseFailed = true;
                LastException = Err2;
                m_MyLog.ConnectionError(m_SerialPort, Err2);
            }

            // Any deadline still pending when the port closes is reported as TimeOut, so a waiting
            // commander is not left without a reply.
            if (m_TimeOutTicks > 0 && m_Commander != null)
                m_Commander.NotifyComPortEvent(ComPortEventType.TimeOut);
            m_TimeOutTicks = 0;
            return !l_bCloseFailed;
        }
        #endregion //Inner methods
    }
}
