namespace ObneDor.FiscalModul.TelbetecTcp
{
    /// <summary>
    /// The fiscal module: the printer's settings that Paragon reads, and printing a closed Paragon
    /// through FiServ.
    /// </summary>
    public class FM
    {
        /// <summary>True when prices include the VAT, false when it is added on top.</summary>
        public bool DPH_ZHora { get; set; }
        /// <summary>VAT rates in percent of the codes "A", "B" and "C".</summary>
        public double DPH_A { get; set; }
        public double DPH_B { get; set; }
        public double DPH_C { get; set; }
        /// <summary>Characters in one printed line.</summary>
        public int SirkaTlace { get; set; }
        /// <summary>Folder that holds the Journal folder, ending with a separator.</summary>
        public string CestaHDD { get; set; }

        /// <summary>FiServ's address and TCP port.</summary>
        public string Adresa { get; set; }
        public int Port { get; set; }
        /// <summary>Milliseconds to wait for FiServ's reply.</summary>
        public int TimeOut { get; set; }
        /// <summary>File for the log of what is sent and received; no log when empty.</summary>
        public string LogCesta { get; set; }

        internal double _ParagonPosledny_SumaCelkom;

        /// <summary>Total of the last receipt that was computed.</summary>
        public double ParagonPosledny_SumaCelkom { get => _ParagonPosledny_SumaCelkom; }

        /// <summary>
        /// Sends the command text of a closed Paragon to FiServ and reads the printer's reply,
        /// keeping the system awake meanwhile.
        /// </summary>
        public eTcpIOChyby ParagonTlacit(Paragon Paragon, out string Odpoved)
        {
            Odpoved = "";
            UspornyRezim Rezim = new UspornyRezim();
            Rezim.Vypnut();
            try
            {
                TcpIO Tcp = new TcpIO();
                if (!string.IsNullOrEmpty(LogCesta))
                {
                    Tcp.LogNastavitCestu(LogCesta);
                    Tcp.LogZapnuty = true;
                }

                eTcpIOChyby vysledok = Tcp.Connect(Adresa, Port);
                if (vysledok != eTcpIOChyby.OK)
                    return vysledok;

                vysledok = Tcp.Send(Paragon.XML);
                if (vysledok == eTcpIOChyby.OK)
                    vysledok = Tcp.Read(ref Odpoved, TimeOut);
                Tcp.DisConnect();
                return vysledok;
            }
            finally
            {
                Rezim.ObnovitPovodne();
            }
        }
    }
}
