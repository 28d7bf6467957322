/*
 * Tests Paragon, the receipt. They cover totals and tax per VAT rate with the tax included or
 * added on top, the sign each line type gives, the command text built when the receipt is closed,
 * and the choice between a plain total and total-with-payment. They also save a journal to disk
 * and load it back. Each test instance has its own FM with rates A 20, B 10, C 5, a print width of
 * 12 and a unique journal folder that Dispose removes. FourRates builds a receipt with one item
 * for each of the rates A, B, C and "0".
 */
using System;
using System.IO;
using ObneDor.FiscalModul.TelbetecTcp;
using Xunit;

namespace ObneDor.FiscalModul.TelbetecTcp.Tests
{
    // The receipt's lines and totals, its printer command text and its journal.
    public class ParagonTests : IDisposable
    {
        /// <summary>
        /// CestaHDD ends with a separator; the journal goes below it in Journal/NNNN/NNNN.csv.
        /// SirkaTlace 12 cuts "Chlieb tmavy velky" to the 12-character "Chlieb tmavy" in the
        /// command text.
        /// </summary>
        private readonly FM m_Fm = new FM
        {
            DPH_ZHora = true, DPH_A = 20, DPH_B = 10, DPH_C = 5, SirkaTlace = 12,
            CestaHDD = Path.Combine(Path.GetTempPath(), "journal-" + Guid.NewGuid().ToString("N")) + Path.DirectorySeparatorChar
        };

        public void Dispose()
        {
            // Only the journal test creates the folder, so the others have nothing to delete.
            if (Directory.Exists(m_Fm.CestaHDD))
                Directory.Delete(m_Fm.CestaHDD, true);
        }

        private Paragon FourRates()
        {
            Paragon Blocek = new Paragon("12", m_Fm);
            Blocek.PolozkaPridat("1", "Chlieb", 3, 1.333, "A", "ks", "", ePolozkaTyp.Normalna);
            Blocek.PolozkaPridat("2", "Mlieko", 2, 0.55, "B", "ks", "", ePolozkaTyp.Normalna);
            Blocek.PolozkaPridat("3", "Kava", 1, 2.10, "C", "ks", "", ePolozkaTyp.Normalna);
            Blocek.PolozkaPridat("4", "Noviny", 1, 1.00, "0", "ks", "", ePolozkaTyp.Normalna);
            return Blocek;
        }

        [Fact]
        public void TotalsPerRateWithTaxIncluded()
        {
            Paragon Blocek = FourRates();

            // The totals below are 4.00 + 2 × 0.55 + 2.10 + 1.00 = 4.00 + 1.10 + 2.10 + 1.00 =
            // 8.20.
            Assert.Equal(4, Blocek.PolozkyPocet);
            // 3 x 1.333 = 3.999 is kept as 4.00.
            Assert.Equal(new[] { 4.00, 1.10, 2.10, 1.00, 8.20 },
                         new[] { Blocek.SumaCelkom_A, Blocek.SumaCelkom_B, Blocek.SumaCelkom_C, Blocek.SumaCelkom_0, Blocek.SumaCelkom });
            // 4.00 * 20 / 120 = 0.667, 1.10 * 10 / 110 = 0.10, 2.10 * 5 / 105 = 0.10
            Assert.Equal(new[] { 0.67, 0.10, 0.10 }, new[] { Blocek.SumaDPH_A, Blocek.SumaDPH_B, Blocek.SumaDPH_C });
            // Adding items also updates FM's total of the last receipt, not only the receipt's
            // own.
            Assert.Equal(8.20, m_Fm.ParagonPosledny_SumaCelkom);
        }

        [Fact]
        public void TaxAddedOnTopRoundsHalfAwayFromZero()
        {
            m_Fm.DPH_ZHora = false;
            Paragon Blocek = FourRates();

            // 4.00 * 0.20 = 0.80, 1.10 * 0.10 = 0.11, 2.10 * 0.05 = 0.105
            Assert.Equal(new[] { 0.80, 0.11, 0.11 }, new[] { Blocek.SumaDPH_A, Blocek.SumaDPH_B, Blocek.SumaDPH_C });
            // Adding tax on top changes only the tax sums; the total stays 8.20.
            Assert.Equal(8.20, Blocek.SumaCelkom);
        }

        [Fact]
        public void LineTypesAddOrSubtractAndCodeFiveAlwaysSubtracts()
        {
            Paragon Blocek = new Paragon("13", m_Fm);
            Blocek.PolozkaPridat("1", "Tovar", 1, 10.00, "A", "ks", "", ePolozkaTyp.Normalna);
            Blocek.PolozkaPridat("2", "Prirazka", 1, 1.00, "A", "", "", ePolozkaTyp.Prirazka);
            Blocek.PolozkaPridat("3", "Storno", 1, 2.00, "A", "ks", "", ePolozkaTyp.Storno);
            Blocek.PolozkaPridat("4", "Zaporna", 1, 1.00, "A", "ks", "", ePolozkaTyp.Zaporna);
            Blocek.PolozkaPridat("5", "Zlava", 1, 0.50, "A", "", "", ePolozkaTyp.Zlava);
            Blocek.PolozkaPridat("6", "Obal", 1, 0.30, "A", "ks", "", ePolozkaTyp.VratnyObal);
            Blocek.PolozkaPridat("7", "Oprava", 1, 0.20, "A", "ks", "", ePolozkaTyp.OpravaPriBlokovani);
            Blocek.PolozkaPridat("8", "Flasa", 1, 0.15, "5", "ks", "", ePolozkaTyp.Normalna);
            Blocek.PolozkaPridat("9", "Nezname", 1, 9.00, "X", "ks", "", ePolozkaTyp.Normalna);

            // Rate A gives 10 + 1 − 2 − 1 − 0.50 − 0.30 − 0.20 = 7.00, so only Prirazka adds. Code
            // "5" goes to rate 0 as −0.15 even for a Normalna line, and code "X" is left out of
            // every sum, giving 7.00 − 0.15 = 6.85.
            Assert.Equal(7.00, Blocek.SumaCelkom_A);
            Assert.Equal(-0.15, Blocek.SumaCelkom_0);
            Assert.Equal(6.85, Blocek.SumaCelkom);
        }

        [Fact]
        public void CommandTextHoldsHeaderItemsNotesPaymentSellerAndFooter()
        {
            Paragon Blocek = new Paragon("5", m_Fm);
            Blocek.PolozkaPridat("1", "Chlieb tmavy velky", 3, 1.333, "A", "kusy", "krajany", ePolozkaTyp.Normalna);
            Blocek.PolozkaPridat("2", "Zlava", 1, 0.50, "A", "", "", ePolozkaTyp.Zlava);
            Blocek.PolozkaPridat("3", "Vrateny", 2, 0.25, "0", "1ks", "", ePolozkaTyp.VratnyObal);
            Blocek.PolozkaPridat("4", "Zaporna", 1, 0.10, "A", "ks", "", ePolozkaTyp.Zaporna);

            // The header is split at line breaks and blank lines are dropped. <, >, & and quotes
            // are removed, and the footer loses its tab and is cut to 12 characters.
            string Text = Blocek.ParagonUzatvorit("Obchod <A&B>\r\n \r\nUlica \"1\"", "Dakujeme\tvelmi", "Jana", 10, "Hotovost");

            // The total is 4.00 − 0.50 − 0.50 − 0.10 = 2.90: the Zaporna line prints nothing but
            // still counts. The payment of 10 covers the total, hence PrintRecTotalPayment. Rate A
            // prints as VatInfo 1 and rate 0 as VatInfo 4.
            Assert.Equal(
                "<FiscalReceipt ID=\"5\">" +
                "<PrintRecMessage Message=\"Obchod AB\" />" +
                "<PrintRecMessage Message=\"Ulica 1\" />" +
                "<PrintRecMessage Message=\"----------------------------------------\" />" +
                "<PrintRecItem Description=\"Chlieb tmavy\" Price=\"4.00\" Quantity=\"3\" VatInfo=\"1\" UnitPrice=\"1.333\" UnitName=\"kus\" />" +
                "<PrintRecMessage Message=\"krajany\" />" +
                "<PrintRecItemAdjustment Description=\"Zlava\" Amount=\"0.50\" VatInfo=\"1\" />" +
                "<PrintRecItemRefund Description=\"Vrateny\" Price=\"0.50\" Quantity=\"2\" VatInfo=\"4\" UnitPrice=\"0.25\" UnitName=\"\" />" +
                "<PrintRecTotalPayment Total=\"2.90\" Payment=\"10.00\" Description=\"Hotovost\" />" +
                "<PrintRecMessage Message=\"Jana\" />" +
                "<PrintRecMessage Message=\"Dakujemevelm\" />" +
                "</FiscalReceipt>", Text);
            // XML keeps the text of the last ParagonUzatvorit call.
            Assert.Equal(Text, Blocek.XML);
            // The command text must stay on one line.
            Assert.DoesNotContain("\n", Text);
        }

        [Fact]
        public void PlainTotalUnlessThePaymentCoversIt()
        {
            Paragon Blocek = FourRates();

            // ParagonUzatvorit can be called again on the same receipt. A payment of 0 or 8.19 is
            // below the total of 8.20 and gives PrintRecTotal; exactly 8.20 gives
            // PrintRecTotalPayment.
            Assert.Contains("<PrintRecTotal Total=\"8.20\" Description=\"Karta\" />", Blocek.ParagonUzatvorit("", "", "", 0, "Karta"));
            Assert.Contains("<PrintRecTotal Total=\"8.20\" Description=\"Hotovost\" />", Blocek.ParagonUzatvorit("", "", "", 8.19, "Hotovost"));
            Assert.Contains("<PrintRecTotalPayment Total=\"8.20\" Payment=\"8.20\" Description=\"Hotovost\" />", Blocek.ParagonUzatvorit("", "", "", 8.20, "Hotovost"));
        }

        [Fact]
        public void JournalGivesBackTheSameLinesAndTotals()
        {
            Paragon Blocek = FourRates();
            // The ID holds ';' and '"', which the journal stores as three-digit codes: 065 059 034
            // 049.
            Blocek.PolozkaPridat("A;\"1", "Zlava", 1, 0.40, "B", "", "na \"mlieko\"", ePolozkaTyp.Zlava);
            string Text = Blocek.ParagonUzatvorit("Hlavicka", "Pata", "Jana", 0, "Hotovost");
            // Numbers 3 and 41 become the path Journal/0003/0041.csv, four digits each.
            Blocek.UlozNaDisk(3, 41);

            // The item ID is kept as character codes, so ';' and '"' do not break the fields.
            string Journal = File.ReadAllText(Path.Combine(m_Fm.CestaHDD, "Journal", "0003", "0041.csv"));
            Assert.Contains("\"065059034049\"", Journal);

            // Starts with an empty ID; ObnovZDisku must bring back "12" from the file.
            Paragon Obnoveny = new Paragon("", m_Fm);
            Assert.True(Obnoveny.ObnovZDisku(3, 41));
            Assert.Equal("12", Obnoveny.ID);
            // The loaded receipt must build the same command text as the original.
            Assert.Equal(Text, Obnoveny.ParagonUzatvorit("Hlavicka", "Pata", "Jana", 0, "Hotovost"));
            Assert.Equal(new[] { Blocek.SumaCelkom, Blocek.SumaCelkom_B, Blocek.SumaDPH_B },
                         new[] { Obnoveny.SumaCelkom, Obnoveny.SumaCelkom_B, Obnoveny.SumaDPH_B });

            // No journal was saved for number 42, so loading it returns false.
            Assert.False(Obnoveny.ObnovZDisku(3, 42));
        }
    }
}
