using System;
using System.Globalization;
using System.Text;
using My;

namespace ObneDor.FiscalModul.TelbetecTcp
{
    /// <summary>
    /// Helpers for files, rounding and the printer's command text.
    /// </summary>
    internal static class Ostatne
    {
        /// <summary>
        /// Writes the text with Encoding.Default, the encoding Paragon.ObnovZDisku reads back.
        /// </summary>
        internal static void StrToFile(string Text, string Cesta, bool append)
        {
            MyProject.Computer.FileSystem.WriteAllText(Cesta, Text, append, Encoding.Default);
        }

        /// <summary>
        /// Rounds half away from zero in decimal, so 1.005 gives 1.01 although the double lies just
        /// below it.
        /// </summary>
        internal static double Round(double Hodnota, int Miesta)
        {
            return (double)Math.Round((decimal)Hodnota, Miesta, MidpointRounding.AwayFromZero);
        }

        /// <summary>
        /// Number with "." as the decimal point and between MinMiest and MaxMiest decimals, so
        /// Num2Str(2, 2, 4) is "2.00" and Num2Str(1.5, 0, 3) is "1.5".
        /// </summary>
        internal static string Num2Str(double Hodnota, int MinMiest, int MaxMiest)
        {
            string Format = "0." + new string('0', MinMiest) + new string('#', MaxMiest - MinMiest);
            return Hodnota.ToString(Format, CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Keeps only the characters that may stand in the printer's command text: control
        /// characters and the characters that would break its markup (&lt; &gt; &amp; ") are dropped.
        /// </summary>
        internal static string IbaPovoleneZnaky(string Text)
        {
            StringBuilder vysledok = new StringBuilder(Text.Length);
            foreach (char znak in Text)
            {
                if (!char.IsControl(znak) && "<>&\"".IndexOf(znak) < 0)
                    vysledok.Append(znak);
            }
            return vysledok.ToString();
        }
    }
}
