/*
 * Checks FiServ's relay in two ways. FiServRelayTests runs a FiStoreControl inside the test
 * process on a fresh TCP port with a TestPrinter on the printer port, and talks to it through
 * PosClient. FiServProgramTests starts the FiServ assembly as its own mono process and drives it
 * over TCP and through its tray menu. xUnit makes a new instance for each test, so each test gets
 * its own port and printer folder.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Telbetec.FiStore.FiServ;
using Xunit;

namespace FiServ.Tests
{
    // FiServ's relay as the program joins it (FiStoreControl -> PrinterAccess ->
    // RemotePos -> ReqRspController -> PrintChannel), with the test playing the printer.
    public class FiServRelayTests : IDisposable
    {
        /// <summary>
        /// The only "7" in it is the ID, so Replace("7", "8") gives a second receipt whose reply,
        /// "OK ID=8", can be told apart.
        /// </summary>
        private const string c_Receipt = "<FiscalReceipt ID=\"7\"><PrintRecMessage Message=\"Hello\" /></FiscalReceipt>";

        /// <summary>
        /// Saved because the constructor changes the process-wide current folder; Dispose puts it
        /// back.
        /// </summary>
        private readonly string m_WorkFolder = Environment.CurrentDirectory;
        private readonly TestPrinter m_Printer = new TestPrinter("COM8");
        private readonly int m_Port = TestPrinter.FreeTcpPort();
        private FiStoreControl m_Control;

        public FiServRelayTests()
        {
            // Mono opens the port name as a file in the current folder.
            Environment.CurrentDirectory = m_Printer.Folder;
        }

        /// <summary>
        /// Polls Listening every 10 ms, at most 500 times, so the server has about 5 s to bind.
        /// </summary>
        private void Start(string f_PrinterPort)
        {
            m_Control = new FiStoreControl();
            m_Control.StartListening(m_Port, f_PrinterPort);
            for (int i = 0; i < 500 && !m_Control.Listening; i++)
                Thread.Sleep(10);
            Assert.True(m_Control.Listening);
        }

        public void Dispose()
        {
            if (m_Control != null)
                m_Control.Dispose();
            Environment.CurrentDirectory = m_WorkFolder;
            m_Printer.Dispose();
        }

        [Fact]
        public void RelaysReceiptsOfTwoClientsOneAtATime()
        {
            Start("COM8");
            using (PosClient First = new PosClient(m_Port))
            using (PosClient Second = new PosClient(m_Port))
            {
                First.Send(c_Receipt);
                Assert.Equal(c_Receipt, m_Printer.ReadCommand());
                Second.Send(c_Receipt.Replace("7", "8"));
                // While the first request waits for the printer's reply, the second stays queued,
                // so nothing reaches the printer within 500 ms; the "OK ID=7" reply is what
                // releases it.
                Assert.Null(m_Printer.ReadCommand(500));

                m_Printer.Send("OK ID=7\n");
                Assert.Equal(c_Receipt.Replace("7", "8"), m_Printer.ReadCommand());
                m_Printer.Send("OK ID=8\n");

                // Each reply goes back on the socket of its own request, so reading Second first
                // still works.
                Assert.Equal("OK ID=8", Second.Receive());
                Assert.Equal("OK ID=7", First.Receive());
            }
        }

        [Fact]
        public void AnswersPingItselfAndTimeOutWhenThePrinterIsSilent()
        {
            Start("COM8");
            Assert.Equal("PONG", PosClient.Ask(m_Port, "PING"));
            // PING is answered by the server itself; nothing reaches the printer.
            Assert.Null(m_Printer.ReadCommand(200));

            using (PosClient Client = new PosClient(m_Port))
            {
                Client.Send(c_Receipt);
                Assert.Equal(c_Receipt, m_Printer.ReadCommand());
                // The printer never answers, so the relay's 5000 ms write time-out ends in an
                // "ERROR: TimeOut" line; 15 s leaves room.
                Assert.StartsWith("ERROR: TimeOut", Client.Receive(15000));
            }
        }

        [Fact]
        public void JoinsARequestThatComesInTwoPieces()
        {
            Start("COM8");
            // The first piece ends inside the two bytes of "ľ", at the end of the 1024-byte read.
            string Receipt = c_Receipt.Replace("Hello", new string('x', 975) + "ľudia");
            using (PosClient Client = new PosClient(m_Port))
            {
                Client.SendInTwo(Receipt, 1024);
                Assert.Equal(Receipt, m_Printer.ReadCommand());
                // Only the NUL ends a request: "PI" alone is held until "NG" and the NUL arrive.
                Client.SendInTwo("PING", 2);
                Assert.Equal("PONG", Client.Receive());
            }
        }

        [Fact]
        public void AnswersAnErrorWhenThePrinterPortCannotBeOpened()
        {
            // COM9 has no TestPrinter, so opening it fails and the reply names the failed step and
            // the port.
            Start("COM9");
            Assert.StartsWith("ERROR: DeviceConnection, printer port COM9", PosClient.Ask(m_Port, c_Receipt));
        }

        [Fact]
        public void CustomCommandsGoToTheirProcessorAndMarkupToThePrinter()
        {
            Start("COM8");
            // The processor's bool says whether it took the command: "OTHER" returns false and
            // goes to the printer as it is.
            Assert.True(m_Control.SetCustomCommand((string f_Command, out string f_Response) =>
            {
                f_Response = "DONE " + f_Command;
                return f_Command != "OTHER";
            }));

            Assert.Equal("DONE HELLO", PosClient.Ask(m_Port, "HELLO"));

            using (PosClient Client = new PosClient(m_Port))
            {
                // The receipt reaches the printer, and the client gets the printer's reply rather
                // than a DONE line, with the printer's "\n" stripped.
                Client.Send(c_Receipt);
                Assert.Equal(c_Receipt, m_Printer.ReadCommand());
                m_Printer.Send("OK\n");
                Assert.Equal("OK", Client.Receive());

                Client.Send("OTHER");
                Assert.Equal("OTHER", m_Printer.ReadCommand());
                m_Printer.Send("ERROR unknown\n");
                Assert.Equal("ERROR unknown", Client.Receive());
            }
        }
    }

    // FiServ.exe started with its arguments under Mono, on the test's X display.
    public class FiServProgramTests : IDisposable
    {
        private readonly TestPrinter m_Printer = new TestPrinter("COM6");
        private readonly int m_Port = TestPrinter.FreeTcpPort();
        private readonly Process m_FiServ;

        public FiServProgramTests()
        {
            m_FiServ = Start("mono", string.Format("\"{0}\" {1} COM6", typeof(FiStoreControl).Assembly.Location, m_Port));
        }

        private Process Start(string f_Program, string f_Arguments)
        {
            ProcessStartInfo Info = new ProcessStartInfo(f_Program, f_Arguments);
            Info.UseShellExecute = false;
            Info.WorkingDirectory = m_Printer.Folder;
            return Process.Start(Info);
        }

        public void Dispose()
        {
            if (!m_FiServ.HasExited)
                m_FiServ.Kill();
            m_FiServ.WaitForExit();
            m_Printer.Dispose();
        }

        // Started from its arguments, it answers the special commands until EXIT.
        [Fact]
        public void StartsFromArgumentsAndAnswersSpecialCommandsUntilExit()
        {
            Assert.Equal("PONG", PosClient.Ask(m_Port, "PING"));
            Assert.Equal("OK", PosClient.Ask(m_Port, "HIDEICON"));
            Assert.Equal("OK", PosClient.Ask(m_Port, "SHOWICON"));

            // RESTART listens again on the same ports.
            using (PosClient Client = new PosClient(m_Port))
                Client.Send("RESTART");
            // RESTART's reply is not read; the pause lets the server stop, and Ask keeps retrying
            // for up to 20 s if it is not back yet.
            Thread.Sleep(500);
            Assert.Equal("PONG", PosClient.Ask(m_Port, "PING"));

            using (PosClient Client = new PosClient(m_Port))
                Client.Send("EXIT");
            Assert.True(m_FiServ.WaitForExit(15000));
            Assert.Equal(0, m_FiServ.ExitCode);
        }

        /// <summary>
        /// A connection that opens means FiServ listens, and a SocketException means it refused;
        /// other exceptions propagate.
        /// </summary>
        private bool IsListening()
        {
            try
            {
                using (new PosClient(m_Port))
                    return true;
            }
            catch (System.Net.Sockets.SocketException)
            {
                return false;
            }
        }

        // Right-clicks the tray icon at the right end of trayer's panel and clicks the n-th menu
        // item, until FiServ shows the wanted listening state.
        private bool ChooseFromTrayMenu(int f_Item, bool f_Listening)
        {
            // Three attempts, each polling 30 times 100 ms apart. Item n lies 25 + 19·n pixels
            // down, so item 2 is at 63 and item 4 at 101.
            for (int Attempt = 0; Attempt < 3; Attempt++)
            {
                Process Click = Start("bash", "-c 'eval $(xdotool getdisplaygeometry --shell); " +
                    "xdotool mousemove $((WIDTH-12)) 12 click 3 sleep 1 mousemove $((WIDTH-50)) " + (25 + 19 * f_Item) + " click 1'");
                Click.WaitForExit();
                for (int i = 0; i < 30; i++, Thread.Sleep(100))
                    if (IsListening() == f_Listening)
                        return true;
            }
            return false;
        }

        // The tray menu, shown in trayer's tray: Stop server, Start server, Exit server.
        [Fact]
        public void TrayMenuStopsStartsAndExits()
        {
            // A 100 by 24 pixel tray at the top right, which the click coordinates in
            // ChooseFromTrayMenu assume.
            Process Tray = Start("trayer", "--edge top --align right --widthtype pixel --width 100 --heighttype pixel --height 24");
            try
            {
                Assert.Equal("PONG", PosClient.Ask(m_Port, "PING"));

                Assert.True(ChooseFromTrayMenu(2, false));
                Assert.True(ChooseFromTrayMenu(3, true));
                Assert.Equal("PONG", PosClient.Ask(m_Port, "PING"));

                Assert.True(ChooseFromTrayMenu(2, false));
                // Its result is not asserted; the exit itself is checked by WaitForExit and the
                // exit code.
                ChooseFromTrayMenu(4, false);
                Assert.True(m_FiServ.WaitForExit(15000));
                Assert.Equal(0, m_FiServ.ExitCode);
            }
            finally
            {
                Tray.Kill();
                Tray.WaitForExit();
            }
        }
    }
}
