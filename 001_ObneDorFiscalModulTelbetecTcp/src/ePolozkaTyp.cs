namespace ObneDor.FiscalModul.TelbetecTcp
{
    /// <summary>
    /// Type of a receipt line: Normalna and Prirazka add to the totals, the others subtract.
    /// </summary>
    public enum ePolozkaTyp
    {
        Normalna,
        Storno,
        Zaporna,
        Zlava,
        Prirazka,
        VratnyObal,
        OpravaPriBlokovani
    }
}
