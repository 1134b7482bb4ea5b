/*
 * Runs the option collection with the first command-line argument, or empty text when there is
 * none.
 */
using System;

namespace RaccoltaOpzioniClienti
{
    internal static class Program
    {
        [STAThread]
        private static void Main(string[] args)
        {
            new CaricamentoRaccoltaOpzioni(args.Length > 0 ? args[0] : "");
        }
    }
}
