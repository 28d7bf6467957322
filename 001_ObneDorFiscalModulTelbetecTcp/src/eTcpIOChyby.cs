namespace ObneDor.FiscalModul.TelbetecTcp
{
    /// <summary>
    /// Results of the TCP link to FiServ.
    /// </summary>
    public enum eTcpIOChyby
    {
        OK,
        Nepripojene,
        ZiadneData,
        TimeOut,
        NenajdenyServer,
        NeznamaChyba
    }
}
