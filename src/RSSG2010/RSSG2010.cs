using System;
using System.Windows.Forms;
using RSSG2000;

namespace RSSG2010
{
    /// <summary>
    /// Opens the gateway, starts it and lists each node that joins by its MAC address.
    /// </summary>
    public class RSSG2010 : Form
    {
        const byte ComNo = 1;
        const byte Channel = 1;
        const byte MaxSG2000Count = 8;

        readonly ListBox nodeList = new ListBox { Dock = DockStyle.Fill };
        // The library keeps the callback's pointer: held here for the window's life.
        readonly DLL.RegistCallback registCallback;
        uint hCom;

        public unsafe RSSG2010()
        {
            Text = "RSSG2010";
            Controls.Add(nodeList);
            registCallback = OnRegist;
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            hCom = DLL.RSSG2000Open(ComNo, Channel, MaxSG2000Count, registCallback);
            DLL.RSSG2000Start(hCom);
        }

        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            DLL.RSSG2000Stop(hCom);
            DLL.RSSG2000Close(hCom);
            base.OnFormClosed(e);
        }

        // The library calls back on its own thread: the list is changed on the window's.
        unsafe void OnRegist(byte* pData)
        {
            var data = new byte[64];
            DLL.RSSG2000GetRegistData(data);
            BeginInvoke((Action)(() => nodeList.Items.Add(BitConverter.ToString(data, 0, 8).Replace("-", ""))));
        }
    }
}
