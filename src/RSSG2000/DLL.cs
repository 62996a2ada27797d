using System.Runtime.InteropServices;

namespace RSSG2000
{
    public class DLL
    {
        /// <summary>
        /// The native library keeps the function pointer made from these delegates. The caller must
        /// hold a reference to each delegate instance for as long as the device stays open;
        /// otherwise the garbage collector can reclaim it and a later callback jumps into freed
        /// memory.
        /// </summary>
        public unsafe delegate void RegistCallback(byte* pData);
        public unsafe delegate void TriggerCallback(byte* pData);
        public unsafe delegate void RecvCallback(byte* pData);
        public unsafe delegate void TimerDataCallback(byte* pData);
        public unsafe delegate void AlarmCallback(byte* pData);
        public unsafe delegate void ErrorCallback(byte* pData);

        /// <summary>
        /// Returns the handle that every other call takes as hCom. The registration callback is
        /// handed over here, so it must stay reachable until RSSG2000Close.
        /// </summary>
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RSSG2000Open(byte ComNo, byte bChannel, byte MaxSG2000Count, RSSG2000.DLL.RegistCallback pRegistFunc);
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
        /// <summary>
        /// These readers take no handle and copy the latest event payload into the caller's buffer;
        /// the buffer size rule above applies.
        /// </summary>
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
        /// <summary>
        /// Trigger and error callbacks stay registered for this node until RPiGP10Close; keep both
        /// delegates alive until then.
        /// </summary>
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP10Open(uint hCom, byte[] pMacAdrs, RSSG2000.DLL.TriggerCallback pTriggerFunc, RSSG2000.DLL.ErrorCallback pErrorFunc);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP10Close(uint hCom, byte[] pMacAdrs);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP10OutPort(uint hCom, byte[] pMacAdrs, byte bData, byte bMask, byte bStrobe);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern unsafe uint RPiGP10InPort(uint hCom, byte[] pMacAdrs, byte* pData);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP10StrobeSetting(uint hCom, byte[] pMacAdrs, bool Logic, uint wPulse);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP10StrobeOutput(uint hCom, byte[] pMacAdrs);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP10Trigger(uint hCom, byte[] pMacAdrs, bool Enable, byte bOutData, byte bMask);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP10TriggerChatter(uint hCom, byte[] pMacAdrs, bool Enable, byte bOutData, byte bMask, ushort wChattering);
        /// <summary>
        /// Three callbacks are registered at once for the analog board; each delegate must outlive
        /// the open session.
        /// </summary>
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP40Open(uint hCom, byte[] pMacAdrs, RSSG2000.DLL.TimerDataCallback pTimerDataFunc, RSSG2000.DLL.AlarmCallback pAlarmFunc, RSSG2000.DLL.ErrorCallback pErrorFunc);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP40Close(uint hCom, byte[] pMacAdrs);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP40SetSetting(uint hCom, byte[] pMacAdrs, RSSG2000.DLL.GP40Setting SettingData);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern unsafe uint RPiGP40GetSetting(uint hCom, byte[] pMacAdrs, RSSG2000.DLL.GP40Setting* pSettingData);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern unsafe uint RPiGP40OneShot(uint hCom, byte[] pMacAdrs, RSSG2000.DLL.RsUshortData* pChData);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP40TimerData(uint hCom, byte[] pMacAdrs, byte bStart, byte bTime);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP40OutPort(uint hCom, byte[] pMacAdrs, byte bData);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern unsafe uint RPiGP40InPort(uint hCom, byte[] pMacAdrs, byte* pData);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP60Open(uint hCom, byte[] pMacAdrs, RSSG2000.DLL.RecvCallback pRecvFunc, RSSG2000.DLL.ErrorCallback pErrorFunc);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP60Close(uint hCom, byte[] pMacAdrs);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP60SetSetting(uint hCom, byte[] pMacAdrs, byte SlaveAdrs, byte Channel, RSSG2000.DLL.GP60Setting SettingData);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern unsafe uint RPiGP60GetSetting(uint hCom, byte[] pMacAdrs, byte SlaveAdrs, byte Channel, RSSG2000.DLL.GP60Setting* pSettingData);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern unsafe uint RPiGP60Send(uint hCom, byte[] pMacAdrs, byte SlaveAdrs, byte Channel, byte[] pSendData, uint SendDataLength, uint* pWriteDataLength);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP60FIFOReset(uint hCom, byte[] pMacAdrs, byte SlaveAdrs, byte Channel);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP70Open(uint hCom, byte[] pMacAdrs, RSSG2000.DLL.RecvCallback pRecvFunc, RSSG2000.DLL.ErrorCallback pErrorFunc);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP70Close(uint hCom, byte[] pMacAdrs);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP70SetSetting(uint hCom, byte[] pMacAdrs, byte SlaveAdrs, byte Channel, RSSG2000.DLL.GP70Setting SettingData);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern unsafe uint RPiGP70GetSetting(uint hCom, byte[] pMacAdrs, byte SlaveAdrs, byte Channel, RSSG2000.DLL.GP70Setting* pSettingData);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern unsafe uint RPiGP70Send(uint hCom, byte[] pMacAdrs, byte SlaveAdrs, byte Channel, byte[] pSendData, uint SendDataLength, uint* pWriteDataLength);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP70FIFOReset(uint hCom, byte[] pMacAdrs, byte SlaveAdrs, byte Channel);

        /// <summary>
        /// Only an error callback is taken here; the PWM board reports no data events.
        /// </summary>
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP90Open(uint hCom, byte[] pMacAdrs, RSSG2000.DLL.ErrorCallback pErrorFunc);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP90Close(uint hCom, byte[] pMacAdrs);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP90PWMSetting(uint hCom, byte[] pMacAdrs, byte SlaveAdrs, RSSG2000.DLL.GP90Setting SettingData);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP90PWMPulseSetting(uint hCom, byte[] pMacAdrs, byte SlaveAdrs, RSSG2000.DLL.GP90PulseSetting SettingData);
        /// <summary>
        /// A single ushort is written through pwData.
        /// </summary>
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern unsafe uint RPiGP90GetStatus(uint hCom, byte[] pMacAdrs, byte SlaveAdrs, ushort* pwData);

        /// <summary>
        /// Fixed 42-byte image of the native GP40 settings block. Offsets are pinned so the layout
        /// does not depend on packing: 10 + 16 bytes of RsUshortData gives 26, and 26 + 16 gives
        /// 42, which must equal Size. Changing a field type or the threshold struct shifts every
        /// later offset.
        /// </summary>
        [StructLayout(LayoutKind.Explicit, Size = 42)]
        public struct GP40Setting
        {
            [FieldOffset(0)]
            public byte ChannelEnable;
            [FieldOffset(1)]
            public byte AlarmEnable;
            [FieldOffset(2)]
            public ushort SampTime;
            [FieldOffset(4)]
            public byte Trigger;
            [FieldOffset(5)]
            public byte Reserved;
            /// <summary>
            /// Starts at offset 6, so it is not 4-byte aligned; explicit offsets are what keep it
            /// there.
            /// </summary>
            [FieldOffset(6)]
            public uint ChannelRange;
            /// <summary>
            /// Occupies bytes 10 to 25; the lower threshold must start right after it at 26.
            /// </summary>
            [FieldOffset(10)]
            public RSSG2000.DLL.RsUshortData ChUpperThreshold;
            [FieldOffset(26)]
            public RSSG2000.DLL.RsUshortData ChLowerThreshold;
        }

        /// <summary>
        /// GP60Setting and GP70Setting share the same 8-byte layout, with Latency as a ushort at
        /// offset 6, but they are separate types for separate native calls.
        /// </summary>
        [StructLayout(LayoutKind.Explicit, Size = 8)]
        public struct GP60Setting
        {
            [FieldOffset(0)]
            public byte BaudRate;
            [FieldOffset(1)]
            public byte DataBit;
            [FieldOffset(2)]
            public byte Parity;
            [FieldOffset(3)]
            public byte StopBit;
            [FieldOffset(4)]
            public byte Flow;
            [FieldOffset(5)]
            public byte Reserved1;
            [FieldOffset(6)]
            public ushort Latency;
        }

        [StructLayout(LayoutKind.Explicit, Size = 8)]
        public struct GP70Setting
        {
            [FieldOffset(0)]
            public byte BaudRate;
            [FieldOffset(1)]
            public byte DataBit;
            [FieldOffset(2)]
            public byte Parity;
            [FieldOffset(3)]
            public byte StopBit;
            [FieldOffset(4)]
            public byte Flow;
            [FieldOffset(5)]
            public byte Reserved1;
            [FieldOffset(6)]
            public ushort Latency;
        }

        /// <summary>
        /// Packed 9-byte block with ushorts on odd offsets (1, 3, 5, 7). Default sequential layout
        /// would pad after Channel and break the native view, so the offsets must stay explicit.
        /// </summary>
        [StructLayout(LayoutKind.Explicit, Size = 9)]
        public struct GP90PulseSetting
        {
            [FieldOffset(0)]
            public byte Channel;
            [FieldOffset(1)]
            public ushort Mode;
            [FieldOffset(3)]
            public ushort CompA;
            [FieldOffset(5)]
            public ushort CompB;
            [FieldOffset(7)]
            public ushort CompC;
        }

        /// <summary>
        /// Bytes and ushorts alternate without padding: PWM_OnCount at 1 and PWM_OffCount at 4 are
        /// unaligned on purpose to match the 8-byte native block.
        /// </summary>
        [StructLayout(LayoutKind.Explicit, Size = 8)]
        public struct GP90Setting
        {
            [FieldOffset(0)]
            public byte PWMNo;
            [FieldOffset(1)]
            public ushort PWM_OnCount;
            [FieldOffset(3)]
            public byte FULL_ON;
            [FieldOffset(4)]
            public ushort PWM_OffCount;
            [FieldOffset(6)]
            public byte FULL_OFF;
            [FieldOffset(7)]
            public byte PreScale;
        }

        /// <summary>
        /// Eight consecutive ushorts, 16 bytes, with the default sequential layout. GP40Setting
        /// sizes its threshold offsets from this, so adding or widening a field breaks that struct
        /// and every pointer passed as pChData.
        /// </summary>
        public struct RsUshortData
        {
            public ushort Ushortcode_0;
            public ushort Ushortcode_1;
            public ushort Ushortcode_2;
            public ushort Ushortcode_3;
            public ushort Ushortcode_4;
            public ushort Ushortcode_5;
            public ushort Ushortcode_6;
            public ushort Ushortcode_7;
        }
    }
}
