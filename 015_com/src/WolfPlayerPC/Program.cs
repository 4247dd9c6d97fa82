/*
 * Starts the player window, passing it the first command-line argument.
 */
using System;
using System.Windows.Forms;

namespace WolfPlayerPC
{
    static class Program
    {
        [STAThread]
        static void Main(string[] args)
        {
            Application.Run(new com.PrineRex.WolfPlayerPC.PlayerForm(args[0]));
        }
    }
}
