/*
 * Declares P/Invoke bindings to the native RSSG2000 library, plus the delegate type it takes as a
 * callback. Apart from Open and the Get*Data calls, each function takes a uint hCom as its first
 * argument, and every one returns a uint. All are marked SetLastError, so
 * Marshal.GetLastWin32Error can be read right after a call.
 */
using System.Runtime.InteropServices;

namespace RSSG2000
{
    public partial class DLL
    {
        /// <summary>
        /// The delegate passed to Open is marshaled as a function pointer; if native code keeps it,
        /// the caller must hold a reference so the garbage collector does not free it while calls
        /// may still arrive.
        /// </summary>
        public unsafe delegate void RegistCallback(byte* pData);

        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RSSG2000Open(byte ComNo, byte bChannel, byte MaxSG2000Count, RegistCallback pRegistFunc);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RSSG2000Close(uint hCom);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RSSG2000Start(uint hCom);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RSSG2000Stop(uint hCom);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RSSG2000Reset(uint hCom);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RSSG2000GetVersion(uint hCom, byte[] pMacAdrs, byte[] pVersion);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern unsafe uint RSSG2000GetRSSI(uint hCom, byte[] pMacAdrs, sbyte* pRSSI);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern unsafe uint RSSG2000GetTemp(uint hCom, byte[] pMacAdrs, double* pTemp, double* pHumidity);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern unsafe uint RSSG2000SendRecv(uint hCom, uint* pStatus, byte[] pMacAdrs, byte[] pSendData, uint SendDataLength, byte[] pRecvData, uint RecvDataLength, bool Notify);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RSSG2000GetCount(uint hCom);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RSSG2000GetMacAdrs(uint hCom, byte[] pMacAdrs);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RSSG2000RegistMacAdrs(uint hCom, byte[] pMacAdrs);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RSSG2000DeleteMacAdrs(uint hCom, byte[] pMacAdrs);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RSSG2000GetAlarmData(byte[] pAlarmData);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RSSG2000GetTimerData(byte[] pOneShotData);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RSSG2000GetRecvData(byte[] pRecvData);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RSSG2000GetTriggerData(byte[] pTriggerData);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RSSG2000GetErrorData(byte[] pErrorData);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RSSG2000GetRegistData(byte[] pRegistData);
    }
}
