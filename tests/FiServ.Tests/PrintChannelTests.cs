/*
 * Drives a PrintChannel on COM7 against a TestPrinter in its own folder. The test class is the
 * channel's commander: NotifyComPortEvent records the event type and sets m_Event, so a test waits
 * on m_Event and then reads m_LastEvent. The constructor moves the current folder, and Dispose
 * disposes the channel before restoring it.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.IO.Ports;
using System.Text;
using System.Threading;
using Telbetec.FiStore.FiStoreProv;
using Telbetec.FiStore.PrinterChannel;
using Xunit;

namespace FiServ.Tests
{
    // The packet channel to the printer's serial port.
    public class PrintChannelTests : IPrintChannelNote, IDisposable
    {
        private readonly string m_WorkFolder = Environment.CurrentDirectory;
        private readonly TestPrinter m_Printer = new TestPrinter("COM7");
        private PrintChannel m_Channel;
        /// <summary>
        /// Auto-reset: each WaitOne consumes one notification, so a second wait needs a new event.
        /// </summary>
        private readonly AutoResetEvent m_Event = new AutoResetEvent(false);
        private ComPortEventType m_LastEvent;

        public PrintChannelTests()
        {
            // Mono opens the port name as a file in the current folder.
            Environment.CurrentDirectory = m_Printer.Folder;
        }

        // One channel at a time, as each one logs under the same name.
        private PrintChannel NewChannel()
        {
            m_Channel = new PrintChannel(Encoding.UTF8);
            m_Channel.AdviseCommander(this);
            return m_Channel;
        }

        void IPrintChannelNote.NotifyComPortEvent(ComPortEventType f_EventType)
        {
            m_LastEvent = f_EventType;
            m_Event.Set();
        }

        public void Dispose()
        {
            if (m_Channel != null)
                m_Channel.Dispose();
            Environment.CurrentDirectory = m_WorkFolder;
            m_Printer.Dispose();
        }

        [Fact]
        public void OpensWritesReadsTheReplyAndCloses()
        {
            NewChannel();
            // Lower case "com7" is accepted, and the port comes up as "COM7" at 38400 baud, 8 data
            // bits, no parity and one stop bit.
            Assert.Equal(PrintChannelExcept.NoExcept, m_Channel.Open("com7"));
            Assert.True(m_Channel.IsOpened);
            SerialPort Port = m_Channel.m_SerialPort;
            Assert.Equal(new object[] { "COM7", 38400, 8, Parity.None, StopBits.One },
                         new object[] { Port.PortName, Port.BaudRate, Port.DataBits, Port.Parity, Port.StopBits });

            Assert.Equal(PrintChannelExcept.NoExcept, m_Channel.Write("STATUS\n", 5000));
            Assert.Equal("STATUS", m_Printer.ReadCommand());
            m_Printer.Send("READY\n");

            Assert.True(m_Event.WaitOne(5000));
            Assert.Equal(ComPortEventType.DataReady, m_LastEvent);
            string Reply;
            Assert.Equal(PrintChannelExcept.NoExcept, m_Channel.Read(out Reply));
            // Read hands back the reply with its "\n" trailer.
            Assert.Equal("READY\n", Reply);

            Assert.Equal(PrintChannelExcept.NoExcept, m_Channel.Close());
            Assert.False(m_Channel.IsOpened);
        }

        [Fact]
        public void ReadPolledWhileTheReplyArrivesGetsItWhole()
        {
            NewChannel();
            Assert.Equal(PrintChannelExcept.NoExcept, m_Channel.Open("COM7"));
            StringBuilder Sent = new StringBuilder();
            // 3000 numbers with spaces plus the trailer make 13891 characters. They are sent in
            // 20-character pieces 1 ms apart, so Read is polled many times mid-packet, and its
            // first non-null reply must be the whole packet.
            for (int i = 0; i < 3000; i++)
                Sent.Append(i).Append(' ');
            Sent.Append('\n');
            Thread Sender = new Thread(() =>
            {
                for (int i = 0; i < Sent.Length; i += 20)
                {
                    m_Printer.Send(Sent.ToString(i, Math.Min(20, Sent.Length - i)));
                    Thread.Sleep(1);
                }
            });
            Sender.Start();

            string Reply = null;
            // Read's result is ignored; a non-null Reply ends the loop, with 30 s as the limit.
            for (Stopwatch Watch = Stopwatch.StartNew(); Reply == null && Watch.ElapsedMilliseconds < 30000;)
                m_Channel.Read(out Reply);
            Sender.Join();
            Assert.Equal(Sent.ToString(), Reply);
        }

        [Fact]
        public void ReportsTimeOutLengthenedByExtendTimeOut()
        {
            // The .cfg next to the PrintChannel assembly is read when the channel is made, so it
            // can be deleted right after NewChannel.
            string Cfg = Path.ChangeExtension(typeof(PrintChannel).Assembly.Location, "cfg");
            File.WriteAllText(Cfg, "ExtendTimeOut=600\n");
            try
            {
                NewChannel();
            }
            finally
            {
                File.Delete(Cfg);
            }
            Assert.Equal(PrintChannelExcept.NoExcept, m_Channel.Open("COM7"));

            Stopwatch Watch = Stopwatch.StartNew();
            Assert.Equal(PrintChannelExcept.NoExcept, m_Channel.Write("STATUS\n", 100));
            Assert.True(m_Event.WaitOne(5000));
            Assert.Equal(ComPortEventType.TimeOut, m_LastEvent);
            // Write asked for 100 ms, but the TimeOut may not come before 650 ms, so the 600 from
            // the file must lengthen it; 3000 is the upper limit.
            Assert.InRange(Watch.ElapsedMilliseconds, 650, 3000);
        }

        [Fact]
        public void RefusesBadPortNamesPacketsWithoutTrailerAndIncompleteReplies()
        {
            NewChannel();
            // Only COM port names are valid; Write before a successful Open gives NoOpened.
            Assert.Equal(PrintChannelExcept.InvalidParam, m_Channel.Open("LPT1"));
            Assert.Equal(PrintChannelExcept.InvalidParam, m_Channel.Open("COMX"));
            Assert.Equal(PrintChannelExcept.NoOpened, m_Channel.Write("STATUS\n", 100));
            // A port that does not open leaves no service thread behind.
            int Threads = Process.GetCurrentProcess().Threads.Count;
            // Ten failed opens of COM9 are measured against the count taken before, with four
            // extra threads allowed for the runtime's own.
            for (int i = 0; i < 10; i++)
                Assert.Equal(PrintChannelExcept.DeviceConnection, m_Channel.Open("COM9"));
            Assert.InRange(Process.GetCurrentProcess().Threads.Count, 0, Threads + 4);

            Assert.Equal(PrintChannelExcept.NoExcept, m_Channel.Open("COM7"));
            // A packet without the "\n" trailer is refused.
            Assert.Equal(PrintChannelExcept.InvalidParam, m_Channel.Write("STATUS", 100));

            // Three bytes with no trailer: the polling, every 20 ms for up to 2 s, must end on
            // Incomplete, and no DataReady comes.
            m_Printer.Send("REA");
            string Reply;
            PrintChannelExcept Result = PrintChannelExcept.NoPacket;
            for (int i = 0; i < 100 && Result == PrintChannelExcept.NoPacket; i++)
            {
                Thread.Sleep(20);
                Result = m_Channel.Read(out Reply);
            }
            Assert.Equal(PrintChannelExcept.Incomplete, Result);
            Assert.False(m_Event.WaitOne(200));
        }
    }
}
