/*
 * Runs one sale from the command line. It configures an FM for FiServ on the local machine, fills
 * a Paragon with five lines of three line types, then closes and saves it, prints its totals and
 * sends it to FiServ. The process exit code tells whether that send succeeded.
 */
using System;
using ObneDor.FiscalModul.TelbetecTcp;

// The point-of-sale program's part: set up the fiscal module, build and close a receipt, keep it
// in the journal and print it through FiServ.
// Usage: FiscalModulExample.exe <FiServ TCP port>
class Program
{
    static int Main(string[] args)
    {
        // args[0] must be the port number; without it the index or int.Parse throws before
        // anything is sent. TimeOut is how many milliseconds ParagonTlacit waits for the reply.
        FM Fm = new FM
        {
            Adresa = "127.0.0.1",
            Port = int.Parse(args[0]),
            TimeOut = 10000,
            DPH_ZHora = true,
            DPH_A = 20,
            DPH_B = 10,
            DPH_C = 5,
            SirkaTlace = 40,
            CestaHDD = AppDomain.CurrentDomain.BaseDirectory
        };

        Paragon Blocek = new Paragon("0001", Fm);
        Blocek.PolozkaPridat("100", "Rožok", 10, 0.12, "A", "ks", "", ePolozkaTyp.Normalna);
        Blocek.PolozkaPridat("200", "Mlieko 1 l", 2, 0.89, "B", "ks", "čerstvé", ePolozkaTyp.Normalna);
        Blocek.PolozkaPridat("201", "Zľava na mlieko", 1, 0.20, "B", "", "", ePolozkaTyp.Zlava);
        Blocek.PolozkaPridat("300", "Noviny", 1, 1.20, "0", "ks", "", ePolozkaTyp.Normalna);
        Blocek.PolozkaPridat("400", "Vratná fľaša", 1, 0.15, "A", "ks", "", ePolozkaTyp.VratnyObal);
        Blocek.ParagonUzatvorit("Potraviny u Dora\rHlavná 1, Bratislava", "Ďakujeme za nákup", "Pokladník: Jana", 10.00, "Hotovosť");
        Blocek.UlozNaDisk(1, 1);

        Console.WriteLine("Total {0:0.00} (A {1:0.00} VAT {2:0.00}, B {3:0.00} VAT {4:0.00}, 0 {5:0.00})",
            Blocek.SumaCelkom, Blocek.SumaCelkom_A, Blocek.SumaDPH_A, Blocek.SumaCelkom_B, Blocek.SumaDPH_B, Blocek.SumaCelkom_0);

        string Odpoved;
        eTcpIOChyby Vysledok = Fm.ParagonTlacit(Blocek, out Odpoved);
        Console.WriteLine("FiServ: {0} {1}", Vysledok, Odpoved);
        // 0 only when connect, send and read all returned OK; any other result, a refused
        // connection included, gives 1.
        return Vysledok == eTcpIOChyby.OK ? 0 : 1;
    }
}
