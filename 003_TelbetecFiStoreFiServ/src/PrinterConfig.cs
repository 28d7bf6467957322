using System.Collections.Generic;

namespace Telbetec.FiStore.FiStoreProv
{
    /// <summary>
    /// Settings of the printer provider, given by FiServ from its config file and command line.
    /// </summary>
    internal static class PrinterConfig
    {
        private static readonly Dictionary<string, string> s_Values = new Dictionary<string, string>();

        public static void SetConfigValue(string f_Key, string f_Value)
        {
            lock (s_Values)
            {
                s_Values[f_Key.ToUpper()] = f_Value;
            }
        }
    }
}
