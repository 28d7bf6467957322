/*
 * Keeps Windows from sleeping through the thread execution state and later restores the previous
 * state; Vypnut must run before ObnovitPovodne, otherwise zero is passed back.
 */
using System;

namespace ObneDor.FiscalModul.TelbetecTcp
{
    public class UspornyRezim
    {
        private int PovodnyStav;
        private const int ES_CONTINUOUS = unchecked((int)0x80000000);

        private const int ES_SYSTEM_REQUIRED = 0x1;

        [System.Runtime.InteropServices.DllImport("kernel32.dll", CharSet = System.Runtime.InteropServices.CharSet.Ansi, SetLastError = true, ExactSpelling = true)]
        private extern static int SetThreadExecutionState(int esFlags);

        public void Vypnut()
        {
            // The two flags occupy different bits, so adding them equals OR-ing them; a zero
            // return means the call failed.
            PovodnyStav = SetThreadExecutionState((ES_CONTINUOUS + ES_SYSTEM_REQUIRED));

            if (PovodnyStav == 0)
            {
                throw new Exception("Nie je možné zabrániť prechodu do úsporného režimu.");
            }
        }

        public void ObnovitPovodne()
        {
            SetThreadExecutionState(PovodnyStav);
        }

    }
}
