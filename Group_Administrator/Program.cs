/*
 * Starts the program by showing frmGroupAdmin as its main window.
 */
using System;
using System.Windows.Forms;

namespace Group_Administrator
{
    static class Program
    {
        [STAThread]
        static void Main()
        {
            // Run returns only after this form closes, which ends the program.
            Application.Run(new frmGroupAdmin());
        }
    }
}
