/*
 * Tests the Telbetec.Utils logs: event lines written to a file, status lines counting connections
 * or naming the connected port, settings that reach only one output, and how console output shows
 * control characters. Each test writes a .cfg beside the LogFactory assembly with a section per
 * log name, creates logs through LogFactory, and checks what they wrote. Dispose deletes the .cfg
 * and the temporary log file, so no test sees another's settings.
 */
using System;
using System.IO;
using System.IO.Ports;
using Xunit;

namespace Telbetec.Utils.Tests
{
    // The logs of Telbetec.Utils, set up by a .cfg beside the assembly as its callers have it.
    public class LogTests : IDisposable
    {
        /// <summary>
        /// The config path is the assembly's own path with the extension changed to .cfg.
        /// </summary>
        private readonly string m_CfgPath = Path.ChangeExtension(typeof(LogFactory).Assembly.Location, "cfg");
        private readonly string m_LogFile = Path.GetTempFileName();

        private void WriteConfig(params string[] f_Lines)
        {
            File.WriteAllLines(m_CfgPath, f_Lines);
        }

        public void Dispose()
        {
            File.Delete(m_CfgPath);
            File.Delete(m_LogFile);
        }

        [Fact]
        public void EventLogWritesEventsAndFormattedErrorsToItsFile()
        {
            // %MSG% takes the formatted message, and for exceptions %TYPE% takes the full type
            // name.
            WriteConfig("[Test_Events]", "OUT=file:" + m_LogFile, "MSGERRORFORMAT=Error: %MSG%", "EXCEPTERRORFORMAT=%TYPE%: %MSG%");

            using (IEventLogMsg log = LogFactory.CreateEventLog("Test_Events"))
            {
                log.WriteEvent("Printed {0}", "12");
                log.WriteError("Port {0} busy", "COM6");
                log.WriteError(new InvalidOperationException("boom"));
            }

            // Every written line ends with " # " followed by the formatted text.
            string[] lines = File.ReadAllLines(m_LogFile);
            Assert.Equal(3, lines.Length);
            Assert.EndsWith(" # Printed 12", lines[0]);
            Assert.EndsWith(" # Error: Port COM6 busy", lines[1]);
            Assert.EndsWith(" # System.InvalidOperationException: boom", lines[2]);
        }

        [Fact]
        public void StatusLinesShowConnectionCountOrConnectedPoint()
        {
            WriteConfig("[Test_Count]", "STATUSLINE=Clients: %CS%",
                        "[Test_Point]", "STATUSLINE=Printer: %CS%", "CONNECTEDPOINTDESC=%CP% open", "NOCONNECTION=closed");
            SerialPort port = new SerialPort("COM3");

            using (IDataCommLogMsg count = LogFactory.CreateDataCommLog("Test_Count"))
            using (IDataCommLogMsg point = LogFactory.CreateDataCommLog("Test_Point"))
            {
                // The status list joins one line per open log with "\n", in creation order, before
                // any connection.
                Assert.Equal("Clients: 0\nPrinter: closed", SStatusLogMemory.GetStatusList());

                // Two Connect calls without a point count 2 clients. The port's name "COM3" fills
                // %CP%, and after Disconnect NOCONNECTION is shown.
                count.Connect(null);
                count.Connect(null);
                point.Connect(port);
                Assert.Equal("Clients: 2\nPrinter: COM3 open", SStatusLogMemory.GetStatusList());

                count.Disconnect(null);
                point.Disconnect(port);
                Assert.Equal("Clients: 1\nPrinter: closed", SStatusLogMemory.GetStatusList());

                // A second log under a name that is still in use is refused.
                Assert.Throws<ApplicationException>(() => LogFactory.CreateDataCommLog("Test_Count"));
            }
            // Once both logs are disposed their status lines are gone, leaving an empty list.
            Assert.Equal("", SStatusLogMemory.GetStatusList());
        }

        [Fact]
        public void SettingWithTypeAndIndexGoesToThatOutputOnly()
        {
            // The file is output 1 and the console output 2, so "con.1:" addresses the console.
            WriteConfig("[Test_Route]", "OUT=file:" + m_LogFile, "OUT=con",
                        "con.1:PRINTBEFORE=[first]", "con.2:PRINTBEFORE=[second]", "PRINTAFTER=[bare]");
            TextWriter console = Console.Out;
            StringWriter shown = new StringWriter();
            // Console output is captured in a StringWriter and restored in finally, even if
            // writing fails.
            Console.SetOut(shown);
            try
            {
                using (IEventLogMsg log = LogFactory.CreateEventLog("Test_Route"))
                    log.WriteEvent("hello");
            }
            finally
            {
                Console.SetOut(console);
            }

            // con.1 reaches the console output; con.2 names an output that does not exist, and a
            // bare name goes to the first output, the file.
            Assert.Equal("[first]\nhello\n\n", shown.ToString().Replace(Environment.NewLine, "\n"));
            Assert.EndsWith(" # hello", File.ReadAllText(m_LogFile).TrimEnd());
        }

        [Fact]
        public void FixConsoleOutputShowsControlCharacters()
        {
            // '\r' shows as "←↓" and is followed by a line break unless '\n' already follows; a
            // tab shows as "→", ESC as "\x1b", and NUL is dropped.
            Assert.Equal("A←↓\nB", SConsoleWriter.FixConsoleOutput("A\rB"));
            Assert.Equal("A←↓", SConsoleWriter.FixConsoleOutput("A\r\n"));
            Assert.Equal("→X\\x1bY", SConsoleWriter.FixConsoleOutput("\tX\u001b\0Y"));
        }
    }
}
