/*
 * Plays a fiscal printer for tests by starting socat to join two pseudo-terminals: one is linked
 * under the port name inside a temporary folder made for each instance, and this class opens the
 * other. A background thread reads that terminal, splits what arrives into lines, and queues them
 * for ReadCommand, which waits with a timeout. Send writes replies back the same way. Dispose
 * stops socat, closes the stream and deletes the folder. FreeTcpPort asks the system for a
 * loopback port nobody is using.
 */
using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace FiServ.Tests
{
    /// <summary>
    /// The fiscal printer played by a test: socat links Folder/COMn, the port that the program
    /// opens, to a pseudo-terminal that this class reads and writes.
    /// </summary>
    internal sealed class TestPrinter : IDisposable
    {
        private readonly Process m_Socat;
        private readonly FileStream m_Tty;
        /// <summary>
        /// Unbounded queue filled by ReadLoop and emptied by ReadCommand, so commands that arrive
        /// before a test asks for them are kept in order.
        /// </summary>
        private readonly BlockingCollection<string> m_Commands = new BlockingCollection<string>();
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "printer-" + Guid.NewGuid().ToString("N"));

        public TestPrinter(string f_Port)
        {
            Directory.CreateDirectory(Folder);
            string Tty = Path.Combine(Folder, "printer.tty");
            ProcessStartInfo Info = new ProcessStartInfo("socat", string.Format(
                "pty,raw,echo=0,link={0} pty,raw,echo=0,link={1}", Path.Combine(Folder, f_Port), Tty));
            Info.UseShellExecute = false;
            m_Socat = Process.Start(Info);
            // Waits up to 100 × 50 ms = 5 s for socat to create the link; if it never appears,
            // opening the FileStream below throws.
            for (int i = 0; i < 100 && !File.Exists(Tty); i++)
                Thread.Sleep(50);

            // A buffer size of 1 turns off FileStream buffering, so reads return what the terminal
            // holds and Send's Flush writes straight through.
            m_Tty = new FileStream(Tty, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1);
            Thread Reader = new Thread(ReadLoop);
            // As a background thread, a reader still blocked in Read does not keep the test
            // process alive.
            Reader.IsBackground = true;
            Reader.Start();
        }

        private void ReadLoop()
        {
            byte[] Buffer = new byte[4096];
            // Holds the unfinished tail of a line between reads until its '\n' arrives.
            string Pending = "";
            // Any exception, such as the stream being closed by Dispose, ends the loop quietly; a
            // Read returning 0 ends it too.
            try
            {
                int Count;
                while ((Count = m_Tty.Read(Buffer, 0, Buffer.Length)) > 0)
                {
                    Pending += Encoding.UTF8.GetString(Buffer, 0, Count);
                    int End;
                    // For example, Pending "A\nB" queues "A" and keeps "B" for the next read.
                    while ((End = Pending.IndexOf('\n')) >= 0)
                    {
                        m_Commands.Add(Pending.Substring(0, End));
                        Pending = Pending.Substring(End + 1);
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>The next command without its "\n", or null when none comes in time.</summary>
        public string ReadCommand(int f_TimeOut = 10000)
        {
            string Command;
            // TryTake waits at most f_TimeOut milliseconds and returns false if nothing came,
            // which becomes null.
            return m_Commands.TryTake(out Command, f_TimeOut) ? Command : null;
        }

        public void Send(string f_Text)
        {
            byte[] Data = Encoding.UTF8.GetBytes(f_Text);
            m_Tty.Write(Data, 0, Data.Length);
            m_Tty.Flush();
        }

        public void Dispose()
        {
            // Kill is skipped when socat has already exited, and WaitForExit makes sure it is gone
            // before its links are deleted.
            if (!m_Socat.HasExited)
                m_Socat.Kill();
            m_Socat.WaitForExit();
            // Closing the terminal after socat has gone may fail with IOException, which is
            // ignored.
            try { m_Tty.Dispose(); } catch (IOException) { }
            Directory.Delete(Folder, true);
        }

        public static int FreeTcpPort()
        {
            // Port 0 lets the system pick a free port; the listener is stopped again, so the port
            // is only free, not reserved.
            TcpListener Listener = new TcpListener(IPAddress.Loopback, 0);
            Listener.Start();
            int Port = ((IPEndPoint)Listener.LocalEndpoint).Port;
            Listener.Stop();
            return Port;
        }
    }
}
