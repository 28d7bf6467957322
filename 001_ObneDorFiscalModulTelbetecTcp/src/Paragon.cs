/*
 * Collects receipt items, keeps per-rate totals and VAT amounts current, and turns the items into
 * a printer command string built from resource templates. Each PolozkaPridat call stores an item
 * with its line price rounded to two places and then reruns SumaPocitaj, which also pushes the
 * grand total into the shared FM object. ParagonUzatvorit reads the items and totals to build the
 * XML, framed by header, payment, seller and footer lines cut to the FM print width. UlozNaDisk
 * and ObnovZDisku write the items to a semicolon-separated journal file per receipt and read them
 * back, recomputing the totals on load.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using My;
using My.Resources;
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace ObneDor.FiscalModul.TelbetecTcp
{
    public class Paragon
    {
        /// <summary>
        /// One stored receipt line; Cena is the line total already rounded to two places, and
        /// SadzbaDPH holds a rate letter that SumaPocitaj and ParagonUzatvorit recognise only as
        /// "A", "B", "C", "0" or "5"; any other value is carried along but counted in no bucket.
        /// </summary>
        private struct Polozka
        {
            public string IDPolozky;
            public string Nazov;
            public double Mnozstvo;
            public double JednotkovaCena;
            public double Cena;
            public string SadzbaDPH;
            public string NazovMnozstva;
            public string Poznamka;
            public ePolozkaTyp Typ;
        }
        string _ID;
        /// <summary>
        /// Shared settings source for VAT rates, calculation mode, print width and journal path;
        /// SumaPocitaj also writes the latest receipt total back into it.
        /// </summary>
        FM _fisc;
        List<Polozka> _Obsah;
        /// <summary>
        /// The per-rate fields are signed bucket totals, the _SumaDPH_ fields the VAT derived from
        /// them, and _SumaCelkom their sum; SumaPocitaj rebuilds all of them from the items, never
        /// adjusting them incrementally.
        /// </summary>
        double _SumaCelkom;
        double _SumaCelkom_A;
        double _SumaCelkom_B;
        double _SumaCelkom_C;
        double _SumaCelkom_0;
        double _SumaDPH_A;
        double _SumaDPH_B;
        double _SumaDPH_C;
        /// <summary>
        /// Stays empty until ParagonUzatvorit runs; each call rebuilds it from scratch.
        /// </summary>
        string _XML;

        List<Polozka> Obsah { get => _Obsah; }
        FM Fisc { get => _fisc; }

        public string ID { get => _ID; }
        public double SumaCelkom { get => _SumaCelkom; }
        public double SumaCelkom_A { get => _SumaCelkom_A; }
        public double SumaCelkom_B { get => _SumaCelkom_B; }
        public double SumaCelkom_C { get => _SumaCelkom_C; }
        public double SumaCelkom_0 { get => _SumaCelkom_0; }
        public double SumaDPH_A { get => _SumaDPH_A; }
        public double SumaDPH_B { get => _SumaDPH_B; }
        public double SumaDPH_C { get => _SumaDPH_C; }
        public int PolozkyPocet { get => Obsah.Count; }
        public string XML { get => _XML; }

        /// <summary>
        /// Rounds the magnitude to two places and then restores the sign, so an amount and its
        /// negative give results that differ only in sign.
        /// </summary>
        private double DPHZaokruhli(double Hodnota)
        {
            double vysledok = Ostatne.Round(Math.Abs(Hodnota), 2);
            if (Hodnota < 0.0)
            {
                vysledok *= -1.0;
            }
            return vysledok;
        }

        /// <summary>
        /// VAT contained in a gross amount, Hodnota * DPH / (100 + DPH); with DPH 20 and 12.00
        /// gross this is 12 * 20 / 120 = 2.00. A zero rate short-circuits to 0.
        /// </summary>
        private double DPHZHoraPocitaj(double Hodnota, double DPH)
        {
            double vysledok;
            if (DPH == 0.0)
            {
                vysledok = 0.0;
            }
            else
            {
                vysledok = DPHZaokruhli(Hodnota * (DPH / (100.0 + DPH)));
            }

            return vysledok;
        }

        /// <summary>
        /// VAT added on top of a net amount, Hodnota * DPH / 100; with DPH 20 and 12.00 net this is
        /// 12 * 0.20 = 2.40. A zero rate returns 0.
        /// </summary>
        private double DPHZDolaPocitaj(double Hodnota, double DPH)
        {
            double vysledok;
            if (DPH == 0.0)
            {
                vysledok = 0.0;
            }
            else
            {
                vysledok = DPHZaokruhli(Hodnota * (DPH / 100.0));
            }

            return vysledok;
        }

        /// <summary>
        /// Recomputes every total from the full item list, so the totals cannot drift from the
        /// items; it runs after each added item and after a journal restore.
        /// </summary>
        private void SumaPocitaj()
        {
            _SumaCelkom = 0.0;
            _SumaCelkom_A = 0.0;
            _SumaCelkom_B = 0.0;
            _SumaCelkom_C = 0.0;
            _SumaCelkom_0 = 0.0;
            _SumaDPH_A = 0.0;
            _SumaDPH_B = 0.0;
            _SumaDPH_C = 0.0;

            // Within each rate letter, Normalna and Prirazka items add their Cena and every other
            // type subtracts it, so Cena is kept positive and the type decides the sign. Example:
            // a 10.00 Normalna and a 2.00 Zlava at rate "A" leave _SumaCelkom_A at 8.00.
            foreach (Polozka poloz in Obsah)
            {
                switch (poloz.SadzbaDPH)
                {
                    case "A":
                        {
                            switch (poloz.Typ)
                            {
                                case ePolozkaTyp.Normalna:
                                    {
                                        _SumaCelkom_A += poloz.Cena;
                                    }

                                    break;

                                case ePolozkaTyp.Prirazka:
                                    {
                                        _SumaCelkom_A += poloz.Cena;
                                    }

                                    break;

                                default:
                                    {
                                        _SumaCelkom_A -= poloz.Cena;
                                    }

                                    break;
                            }

                            break;
                        }

                    case "B":
                        {
                            switch (poloz.Typ)
                            {
                                case ePolozkaTyp.Normalna:
                                    {
                                        _SumaCelkom_B += poloz.Cena;
                                    }

                                    break;

                                case ePolozkaTyp.Prirazka:
                                    {
                                        _SumaCelkom_B += poloz.Cena;
                                    }

                                    break;

                                default:
                                    {
                                        _SumaCelkom_B -= poloz.Cena;
                                    }

                                    break;
                            }

                            break;
                        }

                    case "C":
                        {
                            switch (poloz.Typ)
                            {
                                case ePolozkaTyp.Normalna:
                                    {
                                        _SumaCelkom_C += poloz.Cena;
                                    }

                                    break;

                                case ePolozkaTyp.Prirazka:
                                    {
                                        _SumaCelkom_C += poloz.Cena;
                                    }

                                    break;

                                default:
                                    {
                                        _SumaCelkom_C -= poloz.Cena;
                                    }

                                    break;
                            }

                            break;
                        }

                    case "0":
                        {
                            switch (poloz.Typ)
                            {
                                case ePolozkaTyp.Normalna:
                                    {
                                        _SumaCelkom_0 += poloz.Cena;
                                    }

                                    break;

                                case ePolozkaTyp.Prirazka:
                                    {
                                        _SumaCelkom_0 += poloz.Cena;
                                    }

                                    break;

                                default:
                                    {
                                        _SumaCelkom_0 -= poloz.Cena;
                                    }

                                    break;
                            }

                            break;
                        }

                    // Rate "5" items always subtract from the zero-rate bucket whatever their
                    // type; rate letters not listed in this switch are skipped.
                    case "5":
                        {
                            _SumaCelkom_0 -= poloz.Cena;
                            break;
                        }
                }
            }

            // Rounding to six places trims binary floating-point residue left by the repeated
            // additions before VAT is derived from the buckets.
            _SumaCelkom_A = System.Math.Round(_SumaCelkom_A, 6, System.MidpointRounding.AwayFromZero);
            _SumaCelkom_B = System.Math.Round(_SumaCelkom_B, 6, System.MidpointRounding.AwayFromZero);
            _SumaCelkom_C = System.Math.Round(_SumaCelkom_C, 6, System.MidpointRounding.AwayFromZero);
            _SumaCelkom_0 = System.Math.Round(_SumaCelkom_0, 6, System.MidpointRounding.AwayFromZero);

            // DPH_ZHora chooses whether bucket totals are treated as VAT-inclusive (VAT extracted)
            // or VAT-exclusive (VAT added on); the zero-rate bucket gets no VAT in either mode.
            if (Fisc.DPH_ZHora == true)
            {
                _SumaDPH_A = DPHZHoraPocitaj(_SumaCelkom_A, Fisc.DPH_A);
                _SumaDPH_B = DPHZHoraPocitaj(_SumaCelkom_B, Fisc.DPH_B);
                _SumaDPH_C = DPHZHoraPocitaj(_SumaCelkom_C, Fisc.DPH_C);
            }
            else
            {
                _SumaDPH_A = DPHZDolaPocitaj(_SumaCelkom_A, Fisc.DPH_A);
                _SumaDPH_B = DPHZDolaPocitaj(_SumaCelkom_B, Fisc.DPH_B);
                _SumaDPH_C = DPHZDolaPocitaj(_SumaCelkom_C, Fisc.DPH_C);
            }

            _SumaDPH_A = System.Math.Round(_SumaDPH_A, 6, System.MidpointRounding.AwayFromZero);
            _SumaDPH_B = System.Math.Round(_SumaDPH_B, 6, System.MidpointRounding.AwayFromZero);
            _SumaDPH_C = System.Math.Round(_SumaDPH_C, 6, System.MidpointRounding.AwayFromZero);
            // The grand total adds only the bucket values, so in the VAT-exclusive mode it does
            // not include the _SumaDPH_ amounts.
            _SumaCelkom = _SumaCelkom_A + _SumaCelkom_B + _SumaCelkom_C + _SumaCelkom_0;
            _SumaCelkom = System.Math.Round(_SumaCelkom, 6, System.MidpointRounding.AwayFromZero);

            // Whichever receipt recomputed last sets this value on the shared FM object.
            Fisc._ParagonPosledny_SumaCelkom = SumaCelkom;
        }

        /// <summary>
        /// Writes each character as its three-digit character code, e.g. "AB" becomes "065066", so
        /// the journal field carries no quote or semicolon from the item ID.
        /// </summary>
        private string EncodeID(string Idecko)
        {
            string vysledok = "";
            foreach (char znak in Idecko)
            {
                vysledok += Strings.Asc(znak).ToString("D3");
            }

            return vysledok;
        }

        /// <summary>
        /// Reverses EncodeID by reading consecutive three-digit groups; an empty string gives an
        /// empty result, and a length that is not a multiple of three makes Substring throw.
        /// </summary>
        private string DecodeID(string Idecko)
        {
            string vysledok = "";
            for (int i = 0; i < Idecko.Length; i += 3)
            {
                vysledok += Strings.Chr(Conversions.ToInteger(Idecko.Substring(i, 3)));
            }

            return vysledok;
        }

        /// <summary>
        /// Returns field Poradie of a journal line without its surrounding quotes: "\"abc\"" gives
        /// "abc" and "\"\"" gives "". The split ignores quotes, so stored values must not contain
        /// semicolons, and an index past the last field throws.
        /// </summary>
        private string VratPole(string Riadok, int Poradie)
        {
            string vysledok = "";
            vysledok = Riadok.Split(new char[] { ';' })[Poradie];
            if (vysledok.Length > 2)
            {
                vysledok = vysledok.Substring(1, vysledok.Length - 2);
            }
            else
            {
                vysledok = "";
            }

            return vysledok;
        }

        /// <summary>
        /// Starts an empty receipt bound to the given FM; the totals stay zero until the first item
        /// is added.
        /// </summary>
        public Paragon(string ID, FM Fiscal)
        {
            _SumaCelkom = 0.0;
            _SumaCelkom_A = 0.0;
            _SumaCelkom_B = 0.0;
            _SumaCelkom_C = 0.0;
            _SumaCelkom_0 = 0.0;
            _SumaDPH_A = 0.0;
            _SumaDPH_B = 0.0;
            _SumaDPH_C = 0.0;
            _XML = "";
            _ID = ID;
            _fisc = Fiscal;
            _Obsah = new List<Polozka>();
        }

        /// <summary>
        /// The line price is unit price times quantity rounded to two places when the item is
        /// added, e.g. 0.99 × 3 = 2.97; the unit price and quantity are kept as given for printing
        /// and the journal.
        /// </summary>
        public void PolozkaPridat(string ID, string Nazov, double Mnozstvo, double JednotkovaCena, string DPH, string MJ, string Poznamka, ePolozkaTyp Typ)
        {
            var Polozka = default(Polozka);
            Polozka.IDPolozky = ID;
            Polozka.Nazov = Nazov;
            Polozka.Mnozstvo = Mnozstvo;
            Polozka.Cena = Ostatne.Round(JednotkovaCena * Mnozstvo, 2);
            Polozka.JednotkovaCena = JednotkovaCena;
            Polozka.SadzbaDPH = DPH;
            Polozka.NazovMnozstva = MJ;
            Polozka.Poznamka = Poznamka;
            Polozka.Typ = Typ;
            // The full recompute after each add keeps both the totals and the shared FM total
            // current.
            Obsah.Add(Polozka);
            SumaPocitaj();
        }

        /// <summary>
        /// Builds the printer XML in a fixed order: begin marker with the receipt ID, header lines,
        /// separator, each item followed by its notes, total line, seller, footer lines, end
        /// marker. The result is stored in XML and returned; the items and totals are left
        /// unchanged.
        /// </summary>
        public string ParagonUzatvorit(string Hlavicka, string Pata, string Predavac, double SumaPlatby, string SposobPlatby)
        {
            string radek;
            string nazov;
            string Sumacelk;
            string mnozs;
            string jednotkCena;
            string NazovMnozstva;
            // Not reset per item, so an item whose rate letter is unrecognised reuses the code of
            // the item before it, or "4" for the first item.
            string dph = "4";
            _XML = string.Format(Resources.FiscalReceipts_FiscalReceiptBeginID, ID);
            if (!string.IsNullOrEmpty(Hlavicka.Trim()))
            {
                // Multi-line text is split on CR with LF removed, each line filtered to allowed
                // characters, cut to the print width and dropped if blank; item notes and the
                // footer go through the same steps.
                string[] Riadky = Hlavicka.Split('\r');
                foreach (var Riadok in Riadky)
                {
                    radek = Riadok.Replace("\n", "");
                    radek = Ostatne.IbaPovoleneZnaky(radek);
                    if (radek.Length > Fisc.SirkaTlace)
                    {
                        radek = Strings.Left(radek, Fisc.SirkaTlace);
                    }

                    if (!string.IsNullOrEmpty(radek.Trim()))
                    {
                        _XML += string.Format(Resources.FiscalReceipts_PrintRecMessage, radek);
                    }
                }
            }

            _XML += Resources.FiscalReceipts_PrintRecMessageCiara;
            foreach (Polozka Polozka in Obsah)
            {
                nazov = Ostatne.IbaPovoleneZnaky(Polozka.Nazov);
                if (nazov.Length > Fisc.SirkaTlace)
                {
                    nazov = Strings.Left(nazov, Fisc.SirkaTlace);
                }

                Sumacelk = Ostatne.Num2Str(Polozka.Cena, 2, 2);
                mnozs = Ostatne.Num2Str(Polozka.Mnozstvo, 0, 3);
                jednotkCena = Ostatne.Num2Str(Polozka.JednotkovaCena, 2, 4);
                NazovMnozstva = Ostatne.IbaPovoleneZnaky(Polozka.NazovMnozstva);
                // A unit name that starts with a digit is dropped when the formatted unit price
                // contains a decimal point; whatever remains is cut to three characters.
                if (NazovMnozstva.Length > 0 && char.IsDigit(NazovMnozstva[0]) & jednotkCena.Contains("."))
                {
                    NazovMnozstva = "";
                }
                NazovMnozstva = Strings.Left(NazovMnozstva, 3);

                // Rate letters map to printer codes A→1, B→2, C→3, 0→4 and 5→5.
                switch (Polozka.SadzbaDPH)
                {
                    case "A":
                        {
                            dph = "1";
                            break;
                        }

                    case "B":
                        {
                            dph = "2";
                            break;
                        }

                    case "C":
                        {
                            dph = "3";
                            break;
                        }

                    case "0":
                        {
                            dph = "4";
                            break;
                        }

                    case "5":
                        {
                            dph = "5";
                            break;
                        }
                }

                // The item type picks the template: Normalna prints a sale, Zlava and Prirazka
                // print an adjustment with only name, amount and code, Storno and VratnyObal share
                // the refund template, and OpravaPriBlokovani prints a void. Zaporna has no case
                // here, so such items print only their notes while still counting in the totals.
                switch (Polozka.Typ)
                {
                    case ePolozkaTyp.Normalna:
                        {
                            _XML = _XML + string.Format(Resources.FiscalReceipts_PrintRecItem, nazov, Sumacelk, mnozs, dph, jednotkCena, NazovMnozstva);
                            break;
                        }

                    case ePolozkaTyp.Zlava:
                        {
                            _XML = _XML + string.Format(Resources.FiscalReceipts_PrintRecItemAdjustment, nazov, Sumacelk, dph);
                            break;
                        }

                    case ePolozkaTyp.Prirazka:
                        {
                            _XML = _XML + string.Format(Resources.FiscalReceipts_PrintRecItemAdjustmentRefund, nazov, Sumacelk, dph);
                            break;
                        }

                    case ePolozkaTyp.Storno:
                        {
                            _XML = _XML + string.Format(Resources.FiscalReceipts_PrintRecItemRefund, nazov, Sumacelk, mnozs, dph, jednotkCena, NazovMnozstva);
                            break;
                        }

                    case ePolozkaTyp.VratnyObal:
                        {
                            _XML = _XML + string.Format(Resources.FiscalReceipts_PrintRecItemRefund, nazov, Sumacelk, mnozs, dph, jednotkCena, NazovMnozstva);
                            break;
                        }

                    case ePolozkaTyp.OpravaPriBlokovani:
                        {
                            _XML = _XML + string.Format(Resources.FiscalReceipts_PrintRecItemVoid, nazov, Sumacelk, mnozs, dph, jednotkCena, NazovMnozstva);
                            break;
                        }
                }

                if (!string.IsNullOrEmpty(Polozka.Poznamka.Trim()))
                {
                    string[] Poznamky = Polozka.Poznamka.Split('\r');
                    foreach (var Pozn in Poznamky)
                    {
                        radek = Pozn.Replace("\n", "");
                        radek = Ostatne.IbaPovoleneZnaky(radek);
                        if (radek.Length > Fisc.SirkaTlace)
                        {
                            radek = Strings.Left(radek, Fisc.SirkaTlace);
                        }

                        if (!string.IsNullOrEmpty(radek.Trim()))
                        {
                            _XML += string.Format(Resources.FiscalReceipts_PrintRecMessage, radek);
                        }
                    }
                }
            }

            // The payment template is used only when a positive payment covers the total, e.g.
            // total 8.00 with 10.00 paid; a zero or short payment prints the total line alone.
            if (SumaPlatby > 0.0 & SumaPlatby >= SumaCelkom)
            {
                _XML += string.Format(Resources.FiscalReceipts_PrintRecTotalPayment, Ostatne.Num2Str(SumaCelkom, 2, 2), Ostatne.Num2Str(SumaPlatby, 2, 2), SposobPlatby);
            }
            else
            {
                _XML += string.Format(Resources.FiscalReceipts_PrintRecTotal, Ostatne.Num2Str(SumaCelkom, 2, 2), SposobPlatby);
            }

            // The seller line is filtered but, unlike the other text lines, not cut to the print
            // width.
            string Predavac2 = Ostatne.IbaPovoleneZnaky(Predavac);
            if (!string.IsNullOrEmpty(Predavac2.Trim()))
            {
                _XML += string.Format(Resources.FiscalReceipts_PrintRecMessage, Predavac2);
            }

            if (!string.IsNullOrEmpty(Pata.Trim()))
            {
                string[] Riadky = Pata.Split('\r');
                foreach (var Riadok in Riadky)
                {
                    radek = Riadok.Replace("\n", "");
                    radek = Ostatne.IbaPovoleneZnaky(radek);
                    if (radek.Length > Fisc.SirkaTlace)
                    {
                        radek = Strings.Left(radek, Fisc.SirkaTlace);
                    }

                    if (!string.IsNullOrEmpty(radek.Trim()))
                    {
                        _XML += string.Format(Resources.FiscalReceipts_PrintRecMessage, radek);
                    }
                }
            }

            _XML += Resources.FiscalReceipts_FiscalReceiptEnd;
            return XML;
        }

        /// <summary>
        /// Writes one line per item to CestaHDD + Journal\CisloDU\CisloParagon.csv with both
        /// numbers padded to four digits, e.g. 12 and 7 give Journal\0012\0007.csv. Each line holds
        /// ten quoted, semicolon-separated fields in the order ObnovZDisku reads them back.
        /// </summary>
        public void UlozNaDisk(int CisloDU, int CisloParagon)
        {
            var FI = new FileInfo($@"{Fisc.CestaHDD}Journal\{CisloDU:0000}\{CisloParagon:0000}.csv");
            string Obsah2 = "";
            foreach (var Polozka in Obsah)
            {
                // Every line repeats the receipt ID so that ObnovZDisku can restore it; numbers
                // use the invariant culture so the file parses the same under any locale.
                Obsah2 += $"\"{ID}\";";
                Obsah2 += $"\"{EncodeID(Polozka.IDPolozky)}\";";
                // The type is stored by its enum name and has to stay matchable by the name
                // comparisons in ObnovZDisku.
                Obsah2 += $"\"{Polozka.Typ}\";";
                Obsah2 += $"\"{Polozka.Nazov}\";";
                Obsah2 += $"\"{Polozka.Mnozstvo.ToString("F3", System.Globalization.CultureInfo.InvariantCulture)}\";";
                Obsah2 += $"\"{Polozka.NazovMnozstva}\";";
                Obsah2 += $"\"{Polozka.JednotkovaCena.ToString("F4", System.Globalization.CultureInfo.InvariantCulture)}\";";
                Obsah2 += $"\"{Polozka.SadzbaDPH}\";";
                Obsah2 += $"\"{Polozka.Cena.ToString("F2", System.Globalization.CultureInfo.InvariantCulture)}\";";
                Obsah2 += $"\"{Polozka.Poznamka}\"";
                Obsah2 += "\r\n";
            }

            // A directory that cannot be created throws to the caller, as a failed write does.
            if (!MyProject.Computer.FileSystem.DirectoryExists(FI.DirectoryName))
            {
                MyProject.Computer.FileSystem.CreateDirectory(FI.DirectoryName);
            }

            // Append is off, so saving again replaces the file with the current items; a receipt
            // with no items yields an empty file.
            Ostatne.StrToFile(Obsah2, FI.FullName, false);
        }

        /// <summary>
        /// Loads the items from the file UlozNaDisk writes and returns true; a missing or
        /// unreadable file returns false and leaves the receipt as it was.
        /// </summary>
        public bool ObnovZDisku(int CisloDU, int CisloParagon)
        {
            bool vysledok;
            var FI = new FileInfo($@"{Fisc.CestaHDD}Journal\{CisloDU:0000}\{CisloParagon:0000}.csv");
            string Obsah = "";
            var Chyba = false;
            var polozka = default(Polozka);
            string ID = "";
            string[] Riadky;
            if (!FI.Exists)
            {
                vysledok = false;
            }
            else
            {
                try
                {
                    Obsah = My.MyProject.Computer.FileSystem.ReadAllText(FI.FullName, Encoding.Default);
                }
                catch (Exception)
                {
                    Chyba = true;
                }

                if (Chyba)
                {
                    vysledok = false;
                }
                else
                {
                    // The item list is replaced before parsing, so a malformed number later in the
                    // file throws to the caller with the receipt holding only the lines read so
                    // far.
                    _Obsah = new List<Polozka>();
                    // Lines are split on CR with any LF removed; blank lines, including the one
                    // after the final CRLF, are skipped.
                    Riadky = Obsah.Split('\r');
                    foreach (var Riadok in Riadky)
                    {
                        var Riadok2 = Riadok.Replace("\r", "").Replace("\n", "");
                        if (!string.IsNullOrEmpty(Riadok2))
                        {
                            ID = VratPole(Riadok2, 0);
                            polozka = default(Polozka);
                            polozka.IDPolozky = DecodeID(VratPole(Riadok2, 1));
                            string sTemp = VratPole(Riadok2, 2);
                            // Type names are compared case-sensitively; an unknown name leaves the
                            // enum's default value.
                            if (string.Compare(sTemp, ePolozkaTyp.Normalna.ToString(), false) == 0)
                            {
                                polozka.Typ = ePolozkaTyp.Normalna;
                            }
                            else if (string.Compare(sTemp, ePolozkaTyp.Storno.ToString(), false) == 0)
                            {
                                polozka.Typ = ePolozkaTyp.Storno;
                            }
                            else if (string.Compare(sTemp, ePolozkaTyp.Zaporna.ToString(), false) == 0)
                            {
                                polozka.Typ = ePolozkaTyp.Zaporna;
                            }
                            else if (string.Compare(sTemp, ePolozkaTyp.Zlava.ToString(), false) == 0)
                            {
                                polozka.Typ = ePolozkaTyp.Zlava;
                            }
                            else if (string.Compare(sTemp, ePolozkaTyp.Prirazka.ToString(), false) == 0)
                            {
                                polozka.Typ = ePolozkaTyp.Prirazka;
                            }
                            else if (string.Compare(sTemp, ePolozkaTyp.VratnyObal.ToString(), false) == 0)
                            {
                                polozka.Typ = ePolozkaTyp.VratnyObal;
                            }
                            else if (string.Compare(sTemp, ePolozkaTyp.OpravaPriBlokovani.ToString(), false) == 0)
                            {
                                polozka.Typ = ePolozkaTyp.OpravaPriBlokovani;
                            }

                            polozka.Nazov = VratPole(Riadok2, 3);
                            polozka.Mnozstvo = System.Convert.ToDouble(VratPole(Riadok2, 4), System.Globalization.CultureInfo.InvariantCulture);
                            polozka.NazovMnozstva = VratPole(Riadok2, 5);
                            polozka.JednotkovaCena = System.Convert.ToDouble(VratPole(Riadok2, 6), System.Globalization.CultureInfo.InvariantCulture);
                            polozka.SadzbaDPH = VratPole(Riadok2, 7);
                            // Cena is taken as stored rather than recomputed from quantity and
                            // unit price.
                            polozka.Cena = System.Convert.ToDouble(VratPole(Riadok2, 8), System.Globalization.CultureInfo.InvariantCulture);
                            polozka.Poznamka = VratPole(Riadok2, 9);
                            _Obsah.Add(polozka);
                        }
                    }

                    // The receipt ID comes from the last parsed line; a file with no item lines
                    // sets it to an empty string.
                    _ID = ID;
                    // Totals are rebuilt from the restored items, which also updates the shared FM
                    // total.
                    SumaPocitaj();
                    vysledok = true;
                }
            }

            return vysledok;
        }
    }
}
