/*
 * Runs frmMain on the message loop with the raw command-line arguments.
 */
using System;
using System.Windows.Forms;

namespace SPEditor
{
    static class Program
    {
        [STAThread]
        static void Main(string[] args)
        {
            Application.Run(new frmMain(args));
        }
    }
}
