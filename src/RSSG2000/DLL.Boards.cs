/*
 * Declares P/Invoke entry points into the native RSSG2000 library for five boards, together with
 * the fixed-layout structs and callback delegates they exchange. Every call takes a communication
 * handle and a byte-array node address. Open calls take the callback delegates, Close calls take
 * the same handle and address, and the calls in between reuse that pair. Structs go in by value
 * for set calls and come back through caller-supplied pointers for get calls, so their byte
 * offsets and sizes are the contract with the library. Each import sets SetLastError, so
 * Marshal.GetLastWin32Error can be read right after any call.
 */
using System;
using System.Runtime.InteropServices;

namespace RSSG2000
{
    public partial class DLL
    {


        // RPi-GP10 Function
        /// <summary>
        /// Trigger and error callbacks stay registered for this node until RPiGP10Close; keep both
        /// delegates alive until then.
        /// </summary>
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP10Open(uint hCom, byte[] pMacAdrs, TriggerCallback pTriggerFunc, ErrorCallback pErrorFunc);
        /// <summary>
        /// Takes the same handle and address pair that was passed to RPiGP10Open.
        /// </summary>
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP10Close(uint hCom, byte[] pMacAdrs);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP10OutPort(uint hCom, byte[] pMacAdrs, byte bData, byte bMask, byte bStrobe);
        [DllImport("RSSG2000", SetLastError = true)]
        public static unsafe extern uint RPiGP10InPort(uint hCom, byte[] pMacAdrs, byte* pData);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP10StrobeSetting(uint hCom, byte[] pMacAdrs, bool Logic, uint wPulse);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP10StrobeOutput(uint hCom, byte[] pMacAdrs);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP10Trigger(uint hCom, byte[] pMacAdrs, bool Enable, byte bOutData, byte bMask);
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP10TriggerChatter(uint hCom, byte[] pMacAdrs, bool Enable, byte bOutData, byte bMask, ushort wChattering);



        // RPi-GP40の定義
        // A/D変換
        /// <summary>
        /// Three callbacks are registered at once for the analog board; each delegate must outlive
        /// the open session.
        /// </summary>
        [DllImport("RSSG2000", SetLastError = true)]
		public static extern uint RPiGP40Open(
            uint hCom, 
            byte[] pMacAdrs,
            TimerDataCallback pTimerDataFunc,
            AlarmCallback pAlarmFunc,
            ErrorCallback pErrorFunc
            );

		[DllImport("RSSG2000", SetLastError = true)]
		public static extern uint RPiGP40Close(
            uint hCom, 
            byte[] pMacAdrs
            );

		/// <summary>
		/// SettingData is copied by value into the call, so the 42-byte GP40Setting image must
		/// match what the library reads, and changing the local struct afterwards has no effect on
		/// the library.
		/// </summary>
		[DllImport("RSSG2000", SetLastError = true)]
		public static extern uint RPiGP40SetSetting(
            uint hCom, 
            byte[] pMacAdrs,
            GP40Setting SettingData
            );

		/// <summary>
		/// The caller supplies storage for one GP40Setting, for example with the address-of
		/// operator on a local, and reads the fields once the call returns.
		/// </summary>
		[DllImport("RSSG2000", SetLastError = true)]
		public static unsafe extern uint RPiGP40GetSetting(
            uint hCom, 
            byte[] pMacAdrs,
            GP40Setting *pSettingData
            );

        /// <summary>
        /// pChData must point to one RsUshortData, which gives the call 16 bytes laid out as eight
        /// 16-bit values.
        /// </summary>
        [DllImport("RSSG2000", SetLastError = true)]
        public static unsafe extern uint RPiGP40OneShot(
            uint hCom,
            byte[] pMacAdrs,
            RsUshortData *pChData
            );

		/// <summary>
		/// Both arguments are plain bytes, so no BOOL conversion applies to bStart and no value
		/// above 255 can be given as bTime.
		/// </summary>
		[DllImport("RSSG2000", SetLastError = true)]
		public static extern uint RPiGP40TimerData(
            uint hCom, 
            byte[] pMacAdrs,
            byte bStart,
            byte bTime
            );

		[DllImport("RSSG2000", SetLastError = true)]
		public static extern uint RPiGP40OutPort(
            uint hCom, 
            byte[] pMacAdrs, 
            byte bData
            );

		[DllImport("RSSG2000", SetLastError = true)]
		public static extern unsafe uint RPiGP40InPort(
            uint hCom, 
            byte[] pMacAdrs, 
            byte *pData
            );


		/// <summary>
		/// The explicit offsets pin a 42-byte image: ChannelEnable at 0, AlarmEnable at 1, SampTime
		/// at 2 to 3, Trigger at 4, Reserved at 5, ChannelRange at 6 to 9, upper thresholds at 10
		/// to 25 and lower thresholds at 26 to 41. Each RsUshortData is 16 bytes, so 10 + 16 = 26
		/// and 26 + 16 = 42.
		/// </summary>
		[StructLayout(LayoutKind.Explicit, CharSet = CharSet.Ansi, Size = 42)]
		public struct GP40Setting
		{
            [FieldOffset(0)]
            public byte ChannelEnable;
			[FieldOffset(1)]
			public byte AlarmEnable;
			[FieldOffset(2)]
			public UInt16 SampTime;
            [FieldOffset(4)]
            public byte Trigger;
            [FieldOffset(5)]
            public byte Reserved;
            /// <summary>
            /// ChannelRange is a 32-bit value at offset 6, which is not a multiple of four, so its
            /// position comes only from the explicit offset and not from natural alignment.
            /// </summary>
            [FieldOffset(6)]
            public UInt32 ChannelRange;
            [FieldOffset(10)]
            public RsUshortData ChUpperThreshold;
            [FieldOffset(26)]
            public RsUshortData ChLowerThreshold;
		}

		/// <summary>
		/// This struct uses the default sequential layout: eight 16-bit values, 16 bytes, in
		/// declared order. Reordering the fields changes which slot the library sees each value in.
		/// GP40Setting
		/// sizes its threshold offsets from this, so adding or widening a field breaks that struct
		/// and every pointer passed as pChData.
		/// </summary>
		public struct RsUshortData
		{
			/// <summary>
			/// Ushortcode_0 sits at byte 0 and each following field 2 bytes later, ending with
			/// Ushortcode_7 at byte 14. Inside GP40Setting, for example, the upper-threshold
			/// Ushortcode_3 lands at 10 + 6 = 16.
			/// </summary>
			public UInt16 Ushortcode_0;
			public UInt16 Ushortcode_1;
			public UInt16 Ushortcode_2;
			public UInt16 Ushortcode_3;
			public UInt16 Ushortcode_4;
			public UInt16 Ushortcode_5;
			public UInt16 Ushortcode_6;
			public UInt16 Ushortcode_7;
		}

		/// <summary>
		/// All four callback types share one shape: a single byte pointer into memory supplied by
		/// the library, with no length, so how many bytes a handler may read depends only on what
		/// the library sends.
		/// </summary>
		public unsafe delegate void AlarmCallback(byte *pData);
		public unsafe delegate void TimerDataCallback(byte *pData);
		public unsafe delegate void ErrorCallback(byte *pData);
		public unsafe delegate void TriggerCallback(byte *pData);
		










        // RPi-GP60の定義
        // RS232C, API
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP60Open(
                                    uint hCom, 
                                    byte[] pMacAdrs,
									RecvCallback pRecvFunc, 
                                    ErrorCallback pErrorFunc
                                    );

        /// <summary>
        /// Pairs with RPiGP60Open. The RecvCallback and ErrorCallback given there reach native code
        /// only as function pointers that the garbage collector does not track, so a field must
        /// hold both delegates until this call.
        /// </summary>
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP60Close(
                                    uint hCom,
                                    byte[] pMacAdrs
                                    );
            
        /// <summary>
        /// The 8-byte GP60Setting is copied by value after the SlaveAdrs and Channel bytes, so its
        /// declared size must stay at 8.
        /// </summary>
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP60SetSetting(
									uint hCom,
									byte[] pMacAdrs,
                                    byte SlaveAdrs,
                                    byte Channel, 
                                    GP60Setting SettingData
                                    );

        [DllImport("RSSG2000", SetLastError = true)]
        public static unsafe extern uint RPiGP60GetSetting(
                                    uint hCom,
                                    byte[] pMacAdrs,
									byte SlaveAdrs,
                                    byte Channel, 
                                    GP60Setting *pSettingData
                                    );

        /// <summary>
        /// Only a pointer to pSendData crosses the boundary, so SendDataLength is the only length
        /// the library sees and must not exceed pSendData.Length. pWriteDataLength must point to a
        /// writable uint, such as the address of a local.
        /// </summary>
        [DllImport("RSSG2000", SetLastError = true)]
        public static unsafe extern uint RPiGP60Send(
                                    uint hCom,  
                                    byte[] pMacAdrs, 
                                    byte SlaveAdrs, 
                                    byte Channel, 
                                    byte[] pSendData, 
                                    uint SendDataLength, 
                                    uint *pWriteDataLength
                                    );

        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP60FIFOReset(
                                    uint hCom, 
                                    byte[] pMacAdrs,
                                    byte SlaveAdrs,
                                    byte Channel
                                    );

        /// <summary>
        /// Five single-byte fields at 0 to 4, one reserved byte at 5 and a 16-bit Latency at 6 to 7
        /// fill exactly the declared 8 bytes, with no padding.
        /// </summary>
        [StructLayout(LayoutKind.Explicit, CharSet = CharSet.Ansi, Size = 8)]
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
            public UInt16 Latency;
        }

		    





        // RPi-GP70の定義
        // RS485, API
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP70Open(
									uint hCom, 
									byte[] pMacAdrs,
									RecvCallback pRecvFunc, 
									ErrorCallback pErrorFunc
                                    );

        /// <summary>
        /// Like RPiGP60Close, this must be called before the delegates given to RPiGP70Open are
        /// released.
        /// </summary>
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP70Close(
                                    uint hCom, 
                                    byte[] pMacAdrs
                                    );


		[DllImport("RSSG2000", SetLastError = true)]
		public static extern uint RPiGP70SetSetting(
                                    uint hCom, 
									byte[] pMacAdrs,
                                    byte SlaveAdrs, 
                                    byte Channel, 
                                    GP70Setting SettingData
                                    );

        [DllImport("RSSG2000", SetLastError = true)]
        public static unsafe extern uint RPiGP70GetSetting(
                                    uint hCom, 
                                    byte[] pMacAdrs, 
                                    byte SlaveAdrs, 
                                    byte Channel, 
                                    GP70Setting *pSettingData		
                                    );

        /// <summary>
        /// The same length rule as RPiGP60Send applies: SendDataLength must not exceed
        /// pSendData.Length.
        /// </summary>
        [DllImport("RSSG2000", SetLastError = true)]
        public static unsafe extern uint RPiGP70Send(
                                    uint hCom, 
                                    byte[] pMacAdrs, 
                                    byte SlaveAdrs, 
                                    byte Channel,
                                    byte[] pSendData, 
                                    uint SendDataLength, 
                                    uint *pWriteDataLength
                                    );

        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP70FIFOReset(
                                    uint hCom, 
                                    byte[] pMacAdrs, 
                                    byte SlaveAdrs, 
                                    byte Channel
                                    );

        /// <summary>
        /// Byte for byte the same image as GP60Setting. The two are separate types, though, so a
        /// value of one has to be copied field by field before it can be passed to the other
        /// board's calls.
        /// </summary>
        [StructLayout(LayoutKind.Explicit, CharSet = CharSet.Ansi, Size = 8)]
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
            public UInt16 Latency;
        }







        // RPi-GP90の定義
        // PWM Control
        /// <summary>
        /// Only an error callback is taken here; the PWM board reports no data events.
        /// </summary>
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP90Open(
            uint hCom,
            byte[] pMacAdrs,
            ErrorCallback pErrorFunc
            );

        /// <summary>
        /// Only the ErrorCallback given to RPiGP90Open has to stay alive until this call.
        /// </summary>
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP90Close(
            uint hCom,
            byte[] pMacAdrs
            );

        /// <summary>
        /// GP90Setting is copied by value after the SlaveAdrs byte, so its 8-byte image is what the
        /// library reads.
        /// </summary>
        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP90PWMSetting(
            uint hCom,
            byte[] pMacAdrs,
            byte SlaveAdrs,
            GP90Setting SettingData
            );

        [DllImport("RSSG2000", SetLastError = true)]
        public static extern uint RPiGP90PWMPulseSetting(
            uint hCom,
            byte[] pMacAdrs,
            byte SlaveAdrs,
            GP90PulseSetting SettingData
            );

        /// <summary>
        /// pwData must point to one writable 16-bit value that stays valid until the call returns.
        /// </summary>
        [DllImport("RSSG2000", SetLastError = true)]
        public static unsafe extern uint RPiGP90GetStatus(
            uint hCom,
            byte[] pMacAdrs,
            byte SlaveAdrs,
            UInt16 *pwData
            );

        /// <summary>
        /// The offsets pack 16-bit counts at odd positions: PWMNo at 0, PWM_OnCount at 1 to 2,
        /// FULL_ON at 3, PWM_OffCount at 4 to 5, FULL_OFF at 6 and PreScale at 7, ending exactly at
        /// 8 bytes. A sequential layout would add pad bytes after PWMNo and FULL_ON and grow the
        /// struct to 10.
        /// </summary>
        [StructLayout(LayoutKind.Explicit, CharSet = CharSet.Ansi, Size = 8)]
        public struct GP90Setting
        {
            [FieldOffset(0)]
            public byte PWMNo;
            [FieldOffset(1)]
            public UInt16 PWM_OnCount;
            [FieldOffset(3)]
            public byte FULL_ON;
            [FieldOffset(4)]
            public UInt16 PWM_OffCount;
            [FieldOffset(6)]
            public byte FULL_OFF;
            [FieldOffset(7)]
            public byte PreScale;
        }

        /// <summary>
        /// The struct is nine bytes: Channel at 0, then four 16-bit values at 1, 3, 5 and 7. Size
        /// must stay 9 so the by-value copy matches what the library reads.
        /// Default sequential layout
        /// would pad after Channel and break the native view, so the offsets must stay explicit.
        /// </summary>
        [StructLayout(LayoutKind.Explicit, CharSet = CharSet.Ansi, Size = 9)]
        public struct GP90PulseSetting
        {
            [FieldOffset(0)]
            public byte Channel;
            [FieldOffset(1)]
            public UInt16 Mode;
            [FieldOffset(3)]
            public UInt16 CompA;
            [FieldOffset(5)]
            public UInt16 CompB;
            [FieldOffset(7)]
            public UInt16 CompC;
        }


		/// <summary>
		/// RecvCallback is shared by the GP60 and GP70 Open calls and has the same byte-pointer
		/// shape as the other four callback types.
		/// </summary>
		public unsafe delegate void RecvCallback(byte *pData);
    }
}
