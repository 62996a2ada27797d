/*
 * Runs the RSSG2010 form on an STA thread, applying visual styles and GDI text rendering before
 * any window exists.
 */
using System;
using System.Windows.Forms;

namespace RSSG2010
{
    static class Program
    {
        /// <summary>
        /// アプリケーションのメイン エントリ ポイントです。
        /// </summary>
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            Application.Run(new RSSG2010());
        }
    }
}
