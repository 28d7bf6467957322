/*
 * Tests the FM client against FiServ and a Python printer script, against servers that are
 * missing, unknown or silent, and against a very long reply that arrives in pieces. They also
 * cover UspornyRezim calls and rounding and number formatting under a culture that writes a comma.
 * Each test instance gets its own temporary m_Folder and an FM preset for the loopback address,
 * and each test sets the Port, Adresa or TimeOut it needs. The printing test changes the current
 * directory, so Dispose restores it before deleting the folder.
 */
using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using Telbetec.FiStore.FiServ;
using Xunit;

namespace ObneDor.FiscalModul.TelbetecTcp.Tests
{
    // Printing a closed receipt through FiServ, kept awake by UspornyRezim.
    public class FmTests : IDisposable
    {
        /// <summary>
        /// Kept so Dispose can go back here after PrintsThroughFiServAndThePrinterStandIn has moved
        /// into m_Folder.
        /// </summary>
        private readonly string m_WorkFolder = Environment.CurrentDirectory;
        private readonly string m_Folder = Path.Combine(Path.GetTempPath(), "fm-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// The TimeOut of 300 stays in force for ReportsNoServerUnknownHostAndSilentServer, which
        /// keeps its silent-server wait short; the other tests set a longer one.
        /// </summary>
        private readonly FM m_Fm = new FM { Adresa = "127.0.0.1", TimeOut = 300, SirkaTlace = 40, DPH_ZHora = true, DPH_A = 20, DPH_B = 10 };

        public FmTests()
        {
            Directory.CreateDirectory(m_Folder);
        }

        public void Dispose()
        {
            Environment.CurrentDirectory = m_WorkFolder;
            Directory.Delete(m_Folder, true);
        }

        /// <summary>
        /// Port 0 lets the system choose; the listener is stopped so that FM or FiServ can bind the
        /// port afterwards.
        /// </summary>
        private static int FreeTcpPort()
        {
            TcpListener Listener = new TcpListener(IPAddress.Loopback, 0);
            Listener.Start();
            int Port = ((IPEndPoint)Listener.LocalEndpoint).Port;
            Listener.Stop();
            return Port;
        }

        // The printer stand-in of stubs/, making the link COM5 in m_Folder.
        private Process StartPrinterStandIn()
        {
            string Stubs = AppDomain.CurrentDomain.BaseDirectory;
            // Walks up from the test binaries until a folder holds stubs/fiscal_printer.py; if
            // none does, GetDirectoryName ends at null and Path.Combine throws.
            while (!File.Exists(Path.Combine(Stubs, "stubs", "fiscal_printer.py")))
                Stubs = Path.GetDirectoryName(Stubs.TrimEnd(Path.DirectorySeparatorChar));
            ProcessStartInfo Info = new ProcessStartInfo("python3",
                string.Format("\"{0}\" COM5 \"{1}\"", Path.Combine(Stubs, "stubs", "fiscal_printer.py"), m_Folder));
            Info.UseShellExecute = false;
            Info.RedirectStandardOutput = true;
            Process Printer = Process.Start(Info);
            BlockingCollection<string> Lines = new BlockingCollection<string>();
            // A null Data marks the end of the script's output and is not queued.
            Printer.OutputDataReceived += (f_Sender, f_Line) => { if (f_Line.Data != null) Lines.Add(f_Line.Data); };
            Printer.BeginOutputReadLine();
            string Ready;
            // The script's first output line must arrive within 10 s and start with "printer
            // ready", so COM5 exists before FiServ opens it.
            Assert.True(Lines.TryTake(out Ready, 10000));
            Assert.StartsWith("printer ready", Ready);
            return Printer;
        }

        [Fact]
        public void PrintsThroughFiServAndThePrinterStandIn()
        {
            Process Printer = StartPrinterStandIn();
            // Mono opens the COM port as a file in the current folder.
            Environment.CurrentDirectory = m_Folder;
            m_Fm.Port = FreeTcpPort();
            m_Fm.TimeOut = 10000;
            m_Fm.LogCesta = Path.Combine(m_Folder, "tcp.log");
            try
            {
                using (FiStoreControl FiServ = new FiStoreControl())
                {
                    FiServ.StartListening(m_Fm.Port, "COM5");
                    // Polls up to 500 × 10 ms = 5 s until FiServ is listening, so ParagonTlacit
                    // below does not hit a closed port.
                    for (int i = 0; i < 500 && !FiServ.Listening; i++)
                        Thread.Sleep(10);

                    Paragon Blocek = new Paragon("77", m_Fm);
                    Blocek.PolozkaPridat("1", "Rožok", 10, 0.12, "A", "ks", "", ePolozkaTyp.Normalna);
                    Blocek.PolozkaPridat("2", "Mlieko", 2, 0.89, "B", "ks", "", ePolozkaTyp.Normalna);
                    Blocek.PolozkaPridat("3", "Zľava", 1, 0.20, "B", "", "", ePolozkaTyp.Zlava);
                    // Items give 10 × 0.12 + 2 × 0.89 − 0.20 = 1.20 + 1.78 − 0.20 = 2.78, the
                    // TOTAL in the reply; the payment of 5 covers it.
                    Blocek.ParagonUzatvorit("Obchod", "Ďakujeme", "Jana", 5, "Hotovosť");

                    string Odpoved;
                    Assert.Equal(eTcpIOChyby.OK, m_Fm.ParagonTlacit(Blocek, out Odpoved));
                    // Obchod, separator, 2 lines for each of two items, the discount, total, paid,
                    // change, seller and footer.
                    Assert.Equal("OK ID=77 LINES=12 TOTAL=2.78", Odpoved);
                }
            }
            finally
            {
                // SIGTERM lets the stand-in end its socat too.
                Process.Start("kill", Printer.Id.ToString()).WaitForExit();
                // Waiting here makes sure the script and its socat are gone before Dispose deletes
                // m_Folder.
                Printer.WaitForExit();
            }

            // The log is read after FiServ is disposed and must hold both the sent request and the
            // received reply.
            string Log = File.ReadAllText(m_Fm.LogCesta);
            Assert.Contains(">>>SEND", Log);
            Assert.Contains("<<<RECEIVE", Log);
        }

        [Fact]
        public void ReportsNoServerUnknownHostAndSilentServer()
        {
            Paragon Blocek = new Paragon("1", m_Fm);
            string Odpoved;

            m_Fm.Port = FreeTcpPort();
            // Nothing listens on a fresh free port, so the connection is refused, and FM reports
            // that as NeznamaChyba.
            Assert.Equal(eTcpIOChyby.NeznamaChyba, m_Fm.ParagonTlacit(Blocek, out Odpoved));

            // Names under .invalid are reserved and never resolve, which FM reports as
            // NenajdenyServer.
            m_Fm.Adresa = "fiserv.invalid";
            Assert.Equal(eTcpIOChyby.NenajdenyServer, m_Fm.ParagonTlacit(Blocek, out Odpoved));

            // This listener never accepts or answers, so the connection can still be made, but no
            // reply comes within the 300 TimeOut.
            TcpListener Silent = new TcpListener(IPAddress.Loopback, 0);
            Silent.Start();
            try
            {
                m_Fm.Adresa = "127.0.0.1";
                m_Fm.Port = ((IPEndPoint)Silent.LocalEndpoint).Port;
                Assert.Equal(eTcpIOChyby.TimeOut, m_Fm.ParagonTlacit(Blocek, out Odpoved));
            }
            finally
            {
                Silent.Stop();
            }
        }

        [Fact]
        public void ReadsAReplyThatKeepsArrivingWhileItIsRead()
        {
            TcpListener Server = new TcpListener(IPAddress.Loopback, 0);
            Server.Start();
            m_Fm.Port = ((IPEndPoint)Server.LocalEndpoint).Port;
            m_Fm.TimeOut = 5000;
            // 160000 × "xľ" is 320000 characters; in UTF-8 'x' takes 1 byte and 'ľ' 2, so 480000
            // bytes plus the terminating NUL.
            string Reply = new System.Text.StringBuilder().Insert(0, "xľ", 160000).ToString();
            // The trailing NUL ends the reply; Odpoved must equal Reply without it.
            byte[] Data = System.Text.Encoding.UTF8.GetBytes(Reply + "\0");
            // The reply comes in 100-byte pieces every 0.1 ms, so pieces also arrive between the
            // reader's look at what is waiting and its read, and reads end inside a "ľ". That
            // happens seldom while both threads share a processor, hence three rounds.
            try
            {
                for (int Round = 0; Round < 3; Round++)
                {
                    Thread Sender = new Thread(() =>
                    {
                        // Blocks until ParagonTlacit connects, once per round.
                        using (Socket Pos = Server.AcceptSocket())
                        {
                            Pos.NoDelay = true;
                            for (int i = 0; i < Data.Length; i += 100)
                            {
                                Pos.Send(Data, i, Math.Min(100, Data.Length - i), SocketFlags.None);
                                // Busy-waits Frequency / 10000 ticks, that is 0.1 ms, a pause too
                                // short for Thread.Sleep.
                                for (Stopwatch Pause = Stopwatch.StartNew(); Pause.ElapsedTicks < Stopwatch.Frequency / 10000;)
                                {
                                }
                            }
                            // Blocks until the client sends something or closes, so the socket
                            // stays open until then.
                            Pos.Receive(new byte[100]);
                        }
                    });
                    Sender.Start();
                    string Odpoved;
                    Assert.Equal(eTcpIOChyby.OK, m_Fm.ParagonTlacit(new Paragon("1", m_Fm), out Odpoved));
                    Assert.Equal(Reply, Odpoved);
                    // Join is limited to 5 s, so a sender stuck in Receive cannot hang the test.
                    Sender.Join(5000);
                }
            }
            finally
            {
                Server.Stop();
            }
        }

        [Fact]
        public void UspornyRezimKeepsAwakeAndRestores()
        {
            UspornyRezim Rezim = new UspornyRezim();
            // Turns the power saving off and then restores the earlier setting; the test only
            // checks that neither call throws.
            Rezim.Vypnut();
            Rezim.ObnovitPovodne();
        }

        [Fact]
        public void RoundsHalfAwayFromZeroAndWritesAPointInAnyCulture()
        {
            CultureInfo Culture = Thread.CurrentThread.CurrentCulture;
            // sk-SK writes a decimal comma, so any culture-dependent formatting would show up as
            // "2,00" instead of "2.00".
            Thread.CurrentThread.CurrentCulture = new CultureInfo("sk-SK");
            try
            {
                // As a double, 1.005 lies just below 1.005, yet Round must give 1.01 and −1.01; 3
                // × 1.333 = 3.999 rounds to 4.00.
                Assert.Equal(new[] { 1.01, -1.01, 4.00 }, new[] { Ostatne.Round(1.005, 2), Ostatne.Round(-1.005, 2), Ostatne.Round(3 * 1.333, 2) });
                // The results fit a minimum and maximum count of decimals: 2 gets two zeros, 1.5
                // stays 1.5, and 1.23456 is cut to four places as 1.2346.
                Assert.Equal(new[] { "2.00", "1.5", "1.2346" }, new[] { Ostatne.Num2Str(2, 2, 4), Ostatne.Num2Str(1.5, 0, 3), Ostatne.Num2Str(1.23456, 2, 4) });
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = Culture;
            }
        }
    }
}
