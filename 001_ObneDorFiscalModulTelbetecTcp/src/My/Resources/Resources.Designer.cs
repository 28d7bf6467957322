namespace My.Resources
{
    /// <summary>
    /// The receipt templates of Resources.resx: the printer command text that
    /// Paragon.ParagonUzatvorit formats, each on one line.
    /// </summary>
    internal static class Resources
    {
        private static global::System.Resources.ResourceManager resourceMan;

        internal static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (object.ReferenceEquals(resourceMan, null))
                    resourceMan = new global::System.Resources.ResourceManager("ObneDor.FiscalModul.TelbetecTcp.My.Resources.Resources", typeof(Resources).Assembly);
                return resourceMan;
            }
        }

        internal static string FiscalReceipts_FiscalReceiptBeginID
        {
            get { return ResourceManager.GetString("FiscalReceipts_FiscalReceiptBeginID"); }
        }

        internal static string FiscalReceipts_PrintRecMessage
        {
            get { return ResourceManager.GetString("FiscalReceipts_PrintRecMessage"); }
        }

        internal static string FiscalReceipts_PrintRecMessageCiara
        {
            get { return ResourceManager.GetString("FiscalReceipts_PrintRecMessageCiara"); }
        }

        internal static string FiscalReceipts_PrintRecItem
        {
            get { return ResourceManager.GetString("FiscalReceipts_PrintRecItem"); }
        }

        internal static string FiscalReceipts_PrintRecItemRefund
        {
            get { return ResourceManager.GetString("FiscalReceipts_PrintRecItemRefund"); }
        }

        internal static string FiscalReceipts_PrintRecItemVoid
        {
            get { return ResourceManager.GetString("FiscalReceipts_PrintRecItemVoid"); }
        }

        internal static string FiscalReceipts_PrintRecItemAdjustment
        {
            get { return ResourceManager.GetString("FiscalReceipts_PrintRecItemAdjustment"); }
        }

        internal static string FiscalReceipts_PrintRecItemAdjustmentRefund
        {
            get { return ResourceManager.GetString("FiscalReceipts_PrintRecItemAdjustmentRefund"); }
        }

        internal static string FiscalReceipts_PrintRecTotal
        {
            get { return ResourceManager.GetString("FiscalReceipts_PrintRecTotal"); }
        }

        internal static string FiscalReceipts_PrintRecTotalPayment
        {
            get { return ResourceManager.GetString("FiscalReceipts_PrintRecTotalPayment"); }
        }

        internal static string FiscalReceipts_FiscalReceiptEnd
        {
            get { return ResourceManager.GetString("FiscalReceipts_FiscalReceiptEnd"); }
        }
    }
}
