/*
 * Runs a tray-resident server. It reads app settings and command-line arguments into port and
 * option fields, starts a FiStoreControl listener on the TCP port tied to the printer COM port,
 * and then parks the main thread in a Windows Forms message loop behind a tray icon. Menu clicks
 * and client special commands end that loop with Application.Exit. The m_bStartListening flag then
 * decides whether Start builds a fresh listener or the program ends. Main disposes the instance,
 * which releases the tray icon and menu.
 */
using System;
using System.Threading;
using System.Configuration;
using System.Windows.Forms;
using System.Collections.Specialized;

using Telbetec.Utils;
using Telbetec.FiStore.FiStoreProv;
using Telbetec.FiStore.FiServ.Properties;

namespace Telbetec.FiStore.FiServ
{
    internal sealed class FiServProgram : IDisposable
    {
        /// <summary>
        /// Starts true so Start's outer loop runs at least once. Each pass clears it, and only
        /// Start_Click or the RESTART command set it again before ending the message loop.
        /// </summary>
        private bool       m_bStartListening  = true;
        /// <summary>
        /// COM port name such as "COM6". It is null after a config value fails the prefix or number
        /// check, and LoadConfigFile then reports failure.
        /// </summary>
        private string     m_PrinterPort;
        /// <summary>
        /// Zero means no usable port, which LoadConfigFile treats as failure.
        /// </summary>
        private int        m_nTcpPort;
        /// <summary>
        /// Upper-cased, comma-separated whitelist for ProcessCommand; null or empty disables every
        /// special command.
        /// </summary>
        private string     m_SpecialCommands;
        /// <summary>
        /// Initial tray-icon visibility: DEFAULT_TRAY_ICON above zero shows the icon, zero or below
        /// hides it, and an unparsable value keeps the current setting.
        /// </summary>
        private bool       m_bDefaultTrayIcon = true;

        #region Main Program Loop
        static void  Main(string[] f_LineArgs)
        {
            using(FiServProgram Prg = new FiServProgram())
            {
                Prg.Start(f_LineArgs);
            }
        }

        // Kontroluje parametry programu
        private bool GetProgramParameters(string[] f_LineArgs)
        {
            // Loading of Default values from ConfigurationFile
            bool Ret = this.LoadConfigFile();

            // Provedu override defaultich hodnot podle zadanych parametru
            if(f_LineArgs.Length == 0)
            {
                // Vse je uz nacteno z config. souboru
                return Ret;
            }

            // Dekodovani a nacteni parametru
            Ret = this.DecodeOldLineArg(f_LineArgs);

            // With arguments present only DecodeOldLineArg's result counts, so a config file
            // lacking the ports is still accepted when the arguments supply both.
            return Ret;
        }

        /// <summary>
        /// Copies appSettings into fields, matching keys case-insensitively, and forwards every
        /// unrecognised key to PrinterConfig.SetConfigValue. It returns true only when a nonzero
        /// TCP port and a valid COM port were both found; any exception while reading yields false.
        /// Start calls it before its loop to learn the tray setting, and GetProgramParameters calls
        /// it again on every pass.
        /// </summary>
        private bool LoadConfigFile()
        {
            string  Key = null;
            string  Val = null;

            // Nacitani konfigurace ze souboru
            try
            {
                ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);
                // Refreshing makes a restart pass reread the file instead of reusing cached
                // values; both spellings of the section are refreshed.
                ConfigurationManager.RefreshSection("appSettings");
                ConfigurationManager.RefreshSection("AppSettings");

                NameValueCollection Settings = ConfigurationManager.AppSettings;

                for(int i = 0; i < Settings.Count; i++)
                {
                    int    Num;

                    Key = Settings.GetKey(i);
                    Val = Settings[i];

                    switch(Key.ToUpper())
                    {
                        case "PRINTER_COM_PORT":
                        {
                            m_PrinterPort = null;
                            if(!Val.ToUpper().StartsWith("COM"))
                            {
                                break;
                            }
                            
                            try
                            {
                                Num = Int32.Parse(Val.Substring(3));
                                // Only COM1 to COM255 pass. "COM6" parses 6 and is stored as
                                // written, while "COM0" or "COM6x" leave null.
                                if(Num > 0  &&  Num < 256)
                                {
                                    m_PrinterPort = Val;
                                }
                            }
                            catch
                            {
                            }

                            break;
                        }
                        case "SERVER_TCP_PORT":
                        {
                            m_nTcpPort = 0;
                            try
                            {
                                m_nTcpPort = Int32.Parse(Val);
                            }
                            catch
                            {
                            }

                            break;
                        }
                        case "SPECIAL_COMMANDS":
                        {
                            // Upper-cased here because ProcessCommand compares commands exactly.
                            m_SpecialCommands = Val.ToUpper();
                            break;
                        }

                        case "DEFAULT_TRAY_ICON":
                        {
                            try
                            {
                                m_bDefaultTrayIcon = (Int32.Parse(Val) > 0);
                            }
                            catch
                            {
                            }
                            break;
                        }

                        default:
                        {
                            // Nastaveni parametru aktualni implementace provideru
                            PrinterConfig.SetConfigValue(Key, Val);
                            break;
                        }
                    }
                }

                // Kontrola uspesneho nacteni zakladnich parametru
                return (m_nTcpPort != 0  &&  m_PrinterPort != null);
            }
            catch(Exception)
            {
            }

            return false;
        }

        // Zpracovani stareho stylu parametru z prikazove radky
        private bool DecodeOldLineArg(string[] f_LineArgs)
        {
            // Accepts "<tcp port> <COM port> [printer type]". For example, "2055 COM6" sets port
            // 2055 and "COM6", and a third argument is forwarded as PRINTER_TYPE.
            if(f_LineArgs.Length != 2  &&  f_LineArgs.Length != 3)
            {
                return false;
            }

            try
            {
                int     TcpPort   = Int32.Parse(f_LineArgs[0]);
                string  COMPort   = f_LineArgs[1].ToUpper();
                
                if(!COMPort.StartsWith("COM"))
                {
                    return false;
                }

                int  Num = Int32.Parse(COMPort.Substring(3));
                // Here COM0 through COM255 pass, and the TCP port only has to parse.
                if(Num < 0  ||  Num > 255)
                {
                    return false;
                }

                m_PrinterPort = COMPort;
                m_nTcpPort  = TcpPort;

                if(f_LineArgs.Length == 3)
                {
                    PrinterConfig.SetConfigValue("PRINTER_TYPE", f_LineArgs[2]);
                }
            }
            catch
            {
                return false;
            }
            
            return true;
        }

        // Control loop
        private NotifyIcon  m_TrayIcon = null;
        /// <summary>
        /// Item positions 0 to 4 are set in Start and read by index in MenuPopUp, so both must
        /// change together.
        /// </summary>
        private ContextMenu m_TrayMenu = null;
        /// <summary>
        /// Replaced by a new FiStoreControl on each pass of Start's loop. It is null before the
        /// first pass, which MenuPopUp and the click handlers check.
        /// </summary>
        private IFiServ2    m_fsCntrl  = null;

        /// <summary>
        /// Builds the tray UI once, then loops. Each pass reloads parameters, starts the listener,
        /// waits for a start error or a running listener, and runs the message loop until
        /// Application.Exit. The usage text appears only if parameter loading fails before any
        /// listener was created, because Error is cleared at that point.
        /// </summary>
        private void Start(string[] f_LineArgs)
        {
            bool Error = true;

            try
            {
                // Read early only so m_bDefaultTrayIcon is known before the icon is built; the
                // result is ignored.
                this.LoadConfigFile();

                // Nastaveni TrayIcon a menu
                m_TrayMenu = new ContextMenu();

                m_TrayMenu.MenuItems.Add(0, new MenuItem("Show info", new EventHandler(Show_Click)));
                m_TrayMenu.MenuItems.Add(1, new MenuItem("Hide icon", new EventHandler(Hide_Click)));
                m_TrayMenu.MenuItems.Add(2, new MenuItem("Stop server", new EventHandler(Stop_Click)));
                m_TrayMenu.MenuItems.Add(3, new MenuItem("Start server", new EventHandler(Start_Click)));
                m_TrayMenu.MenuItems.Add(4, new MenuItem("Exit server", new EventHandler(Exit_Click)));
                m_TrayMenu.Popup += new EventHandler(MenuPopUp);

                m_TrayIcon         = new NotifyIcon();
                m_TrayIcon.Text    = @"FiStore";
                m_TrayIcon.Visible = m_bDefaultTrayIcon;

                m_TrayIcon.Icon = Resources.FiServIcon;
                m_TrayIcon.ContextMenu = m_TrayMenu;
                m_TrayIcon.DoubleClick += new EventHandler(Show_Click);

                while(m_bStartListening)
                {
                    m_bStartListening = false;

                    // Nacitani parametru spustiteho programu
                    if(!this.GetProgramParameters(f_LineArgs))
                    {
                        break;
                    }

                    m_fsCntrl = new FiStoreControl();

                    // Nastaveni nasluchovani pro komunikaci s POS vstupni poziadavky
                    m_fsCntrl.StartListening(m_nTcpPort, m_PrinterPort);
                    // Must follow StartListening, since SetCustomCommand returns false while no
                    // PrinterAccess exists.
                    m_fsCntrl.SetCustomCommand(this.ProcessCommand);

                    // Kontrola vyskytnuti chyby na vstupu
                    Error = false;
                    string ErrMsg = m_fsCntrl.ErrorMsg;

                    // && binds tighter than ||. The loop spins while ErrorMsg is "" (the listener
                    // thread has begun but not reached its loop) or is null while not Listening
                    // (the thread has not begun). It ends once the listener runs with a null
                    // message or the start-failure text appears.
                    while(ErrMsg == null &&  !m_fsCntrl.Listening  ||  ErrMsg == "")
                    {
                        Thread.Sleep(1);
                        ErrMsg = m_fsCntrl.ErrorMsg;
                    }

                    // Kontrola chyby pri startu
                    if(!string.IsNullOrEmpty(ErrMsg))
                    {
                        m_fsCntrl.StopListening();

                        this.DisplayError("{0}", ErrMsg);
                        break;
                    }
                    
                    do
                    {
                        // Show_Click displays the balloon only when this title is non-empty.
                        m_TrayIcon.BalloonTipTitle = "FiServ";

                        Application.Run();
                        // StopListening drops the controller's PrinterAccess, so Listening is
                        // false and this do-while ends after one pass; m_bStartListening then
                        // decides whether the outer loop restarts.
                        m_fsCntrl.StopListening();
                    }
                    while(m_fsCntrl.Listening);
                }
            }
            catch(Exception Ex)
            {
                this.DisplayError("Error: [{0}] {1}", Ex.GetType().FullName, Ex.Message);
                // Cleared so the usage text does not follow the exception message.
                Error = false;
            }
            finally
            {
                if(Error)
                {
                    // Pro chybovy stav
                    this.DisplayError(c_UsageParam);
                }
            }
        }

        #endregion // Main Program Loop
        #region Tray Icon actions

        private void DisplayError(string f_Message, params string[] f_Params)
        {
            // f_Message is a format string, so text containing braces must go through "{0}", as
            // Start does for listener errors.
            f_Message = string.Format(f_Message, f_Params);

            MessageBox.Show(f_Message, "Error");
        }

        /// <summary>
        /// Recomputed each time the menu opens. Show is always enabled, Hide never, Stop only while
        /// listening, and Start and Exit only when a controller exists but is idle, so exiting from
        /// the menu requires stopping first.
        /// </summary>
        private void MenuPopUp(object f_Sender, EventArgs f_EventArg)
        {
            m_TrayMenu.MenuItems[0].Enabled = true;
            m_TrayMenu.MenuItems[1].Enabled = false;

            m_TrayMenu.MenuItems[2].Enabled = m_fsCntrl != null  &&  m_fsCntrl.Listening;
            m_TrayMenu.MenuItems[3].Enabled = m_fsCntrl != null  && !m_fsCntrl.Listening;

            m_TrayMenu.MenuItems[4].Enabled = m_fsCntrl != null  && !m_fsCntrl.Listening;
        }

        /// <summary>
        /// Setting the flag before Application.Exit makes Start's outer loop create a new listener
        /// once the message loop returns.
        /// </summary>
        private void Start_Click(object f_Sender, EventArgs f_EventArg)
        {
            if(m_fsCntrl == null || m_fsCntrl.Listening)
            {
                return;
            }

            m_bStartListening = true;
            Application.Exit();
        }

        /// <summary>
        /// Stops only the listener. The message loop keeps running, so the tray stays and Start
        /// becomes enabled.
        /// </summary>
        private void Stop_Click(object f_Sender, EventArgs f_EventArg)
        {
            if(m_fsCntrl == null || !m_fsCntrl.Listening)
            {
                return;
            }

            m_fsCntrl.StopListening();
        }

        private void Exit_Click(object f_Sender, EventArgs f_EventArg)
        {
            Application.Exit();
        }

        private void Hide_Click(object f_Sender, EventArgs f_EventArg)
        {
        }

        private void Show_Click(object f_Sender, EventArgs f_EventArg)
        {
            // Shows the status list for 1500 ms, but only if both text and title are non-empty.
            m_TrayIcon.BalloonTipText = SStatusLogMemory.GetStatusList();
            
            if(m_TrayIcon.BalloonTipText == null)
            {
                return;
            }

            if(m_TrayIcon.BalloonTipTitle == null)
            {
                return;
            }

            if(m_TrayIcon.BalloonTipText  == "")
            {
                return;
            }

            if(m_TrayIcon.BalloonTipTitle == "")
            {
                return;
            }

            m_TrayIcon.ShowBalloonTip(1500);
        }

        /// <summary>
        /// Called by RemotePos on the listener thread for requests not starting with "&lt;". A
        /// command runs only if it matches a SPECIAL_COMMANDS entry exactly: with "restart,exit"
        /// stored as "RESTART,EXIT", "EXIT" matches but "exit" and " EXIT" do not. Returning false
        /// sends the request on to the printer queue; true with a null response sends the client
        /// nothing.
        /// </summary>
        private bool ProcessCommand(string f_Command, out string f_Response)
        {
            if(string.IsNullOrEmpty(f_Command)  ||  string.IsNullOrEmpty(m_SpecialCommands))
            {
                f_Response = null;
                return false;
            }

            // Je moznost zpracovat prikaz?
            string[]   Cmds = m_SpecialCommands.Split(',');
            bool       Found = false;

            foreach(string Cmd in Cmds)
            {
                Found = (Cmd == f_Command);
                if(Found)
                {
                    break;
                }
            }

            if(!Found)
            {
                f_Response = null;
                return false;
            }

            switch(f_Command)
            {
                // Same effect as Start_Click, but without the Listening check.
                case "RESTART":
                {
                    m_bStartListening = true;
                    f_Response = null;
                    Application.Exit();
                    return true;
                }
                case "HIDEICON":
                {
                    m_TrayIcon.Visible = false;
                    f_Response = "OK";
                    return true;
                }
                case "SHOWICON":
                {
                    m_TrayIcon.Visible = true;
                    f_Response = "OK";
                    return true;
                }
                case "EXIT":
                {
                    m_bStartListening = false;
                    f_Response = null;
                    Application.Exit();
                    return true;
                }

                // A whitelisted name with no case here goes to the printer like any other request.
                default:
                {
                    f_Response = null;
                    return false;
                }
            }
        }

        void  IDisposable.Dispose()
        {
            m_TrayIcon.ContextMenu = null;
            m_TrayMenu.Dispose();
            m_TrayIcon.Dispose();
        }

        #endregion // Tray Icon actions

        private const string  c_UsageParam =
                "Usage:   FiServ.exe <server TCP port number> <printer COM port> [Printer_Type]\r\n" +
                "\r\n" +
                "\r\n" +
                "Example: FiServ.exe 2055 COM6";
    }
}
