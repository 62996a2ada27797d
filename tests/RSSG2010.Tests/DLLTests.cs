/*
 * Runs the device library's gateway and board calls, then checks three things: the uint return
 * codes (0 means success), the order of callbacks, and the 64-byte blocks that the Get*Data calls
 * return. Each callback goes through Record, which appends to two parallel lists. OpenWithNodes
 * registers two nodes and then empties those lists, so each test sees only its own events. Dispose
 * closes whatever handle the test left in hCom and clears the joined-node variable.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using RSSG2000;
using Xunit;

namespace RSSG2010.Tests
{
    // All tests share the one gateway of the device library, so they live in one class and run in turn.
    public unsafe class DLLTests : IDisposable
    {
        /// <summary>
        /// These are the 8-byte MAC addresses the tests register. A callback or Get*Data block is
        /// matched to a node by its first 8 bytes.
        /// </summary>
        static readonly byte[] Node1 = { 0x00, 0x11, 0x22, 0x33, 0x44, 0x55, 0x66, 0x77 };
        static readonly byte[] Node2 = { 0x88, 0x99, 0xAA, 0xBB, 0xCC, 0xDD, 0xEE, 0xFF };

        /// <summary>
        /// Entry i of kinds names the callback that produced entry i of events.
        /// </summary>
        readonly List<byte[]> events = new List<byte[]>();
        readonly List<string> kinds = new List<string>();
        /// <summary>
        /// The delegates live in fields so they stay referenced for as long as the native library
        /// may call them during a test.
        /// </summary>
        readonly DLL.RegistCallback regist;
        readonly DLL.TriggerCallback trigger;
        readonly DLL.TimerDataCallback timer;
        readonly DLL.AlarmCallback alarm;
        readonly DLL.RecvCallback recv;
        readonly DLL.ErrorCallback error;
        uint hCom;

        public DLLTests()
        {
            // Each lambda only tags its event with the callback kind. Which data arrived is
            // checked later from the recorded block or a Get*Data call.
            regist = p => Record("regist", p);
            trigger = p => Record("trigger", p);
            timer = p => Record("timer", p);
            alarm = p => Record("alarm", p);
            recv = p => Record("recv", p);
            error = p => Record("error", p);
        }

        /// <summary>
        /// Some tests have already closed hCom, so the second close here may fail, and its return
        /// code is ignored.
        /// </summary>
        public void Dispose()
        {
            DLL.RSSG2000Close(hCom);
            // Without this, a later Open or Start would see the node list a previous test set.
            Environment.SetEnvironmentVariable("RSSG2000_NODES", null);
        }

        void Record(string kind, byte* pData)
        {
            var block = new byte[64];
            // A fixed 64 bytes are copied out of the callback pointer, so assertions can read them
            // after the callback has returned.
            Marshal.Copy((IntPtr)pData, block, 0, 64);
            kinds.Add(kind);
            events.Add(block);
        }

        /// <summary>
        /// Each successful registration fires the regist callback once, so two entries are recorded
        /// here and then cleared.
        /// </summary>
        uint OpenWithNodes(byte max = 8)
        {
            hCom = DLL.RSSG2000Open(1, 1, max, regist);
            Assert.NotEqual(0u, hCom);
            Assert.Equal(0u, DLL.RSSG2000RegistMacAdrs(hCom, Node1));
            Assert.Equal(0u, DLL.RSSG2000RegistMacAdrs(hCom, Node2));
            kinds.Clear();
            events.Clear();
            return hCom;
        }

        /// <summary>
        /// Hands a fresh 64-byte buffer to any Get*Data call that matches byte[] → uint, and
        /// requires a 0 return.
        /// </summary>
        static byte[] Latest(Func<byte[], uint> get)
        {
            var block = new byte[64];
            Assert.Equal(0u, get(block));
            return block;
        }

        [Fact]
        public void WindowListsJoinedNodesAndClosesTheGateway()
        {
            // Show raises OnLoad, which opens and starts the gateway. DoEvents then runs the list
            // additions that OnRegist queued with BeginInvoke.
            Environment.SetEnvironmentVariable("RSSG2000_NODES", "0011223344556677,8899AABBCCDDEEFF");
            using (var window = new RSSG2010())
            {
                window.Show();
                Application.DoEvents();
                var list = window.Controls.OfType<ListBox>().Single();
                Assert.Equal(new[] { "0011223344556677", "8899AABBCCDDEEFF" }, list.Items.Cast<string>());
                window.Close();
            }
            // A second open with a different port returns 0 while one is held, so this reopen
            // succeeds only if closing the window released the gateway.
            hCom = DLL.RSSG2000Open(1, 1, 8, regist);
            Assert.NotEqual(0u, hCom);
        }

        [Fact]
        public void SessionStartsWithTheNodesThatJoin()
        {
            // Three nodes are offered but the maximum is 2, so Start must report only the first
            // two.
            Environment.SetEnvironmentVariable("RSSG2000_NODES", "0011223344556677,8899AABBCCDDEEFF,0102030405060708");
            hCom = DLL.RSSG2000Open(1, 1, 2, regist);
            Assert.NotEqual(0u, hCom);
            Assert.Equal(0u, DLL.RSSG2000Open(2, 1, 2, regist));

            Assert.Equal(0u, DLL.RSSG2000Start(hCom));
            Assert.Equal(new[] { Node1, Node2 }, events.Select(e => e.Take(8).ToArray()));
            Assert.Equal(2u, DLL.RSSG2000GetCount(hCom));
            Assert.Equal(Node2, Latest(DLL.RSSG2000GetRegistData).Take(8));

            Assert.Equal(0u, DLL.RSSG2000Stop(hCom));
            Assert.Equal(0u, DLL.RSSG2000Reset(hCom));
            Assert.Equal(0u, DLL.RSSG2000GetCount(hCom));
            // An unknown handle, hCom + 1, is refused.
            Assert.NotEqual(0u, DLL.RSSG2000Start(hCom + 1));
            Assert.Equal(0u, DLL.RSSG2000Close(hCom));
            // Closing the same handle twice fails the second time.
            Assert.NotEqual(0u, DLL.RSSG2000Close(hCom));
        }

        [Fact]
        public void NodeTableRegistersListsAndDeletes()
        {
            hCom = DLL.RSSG2000Open(1, 1, 2, regist);
            Assert.Equal(0u, DLL.RSSG2000RegistMacAdrs(hCom, Node1));
            Assert.Equal(0u, DLL.RSSG2000RegistMacAdrs(hCom, Node2));
            Assert.Equal(Node2, Latest(DLL.RSSG2000GetRegistData).Take(8));
            Assert.Equal(2, events.Count);
            // A duplicate address is refused, and so is a third distinct one once the two-entry
            // table is full.
            Assert.NotEqual(0u, DLL.RSSG2000RegistMacAdrs(hCom, Node1));
            Assert.NotEqual(0u, DLL.RSSG2000RegistMacAdrs(hCom, new byte[] { 1, 2, 3, 4, 5, 6, 7, 8 }));

            // GetMacAdrs writes 8 bytes per registered node, so two nodes fill 16 bytes.
            var table = new byte[16];
            Assert.Equal(0u, DLL.RSSG2000GetMacAdrs(hCom, table));
            Assert.Equal(Node1.Concat(Node2), table);

            Assert.Equal(0u, DLL.RSSG2000DeleteMacAdrs(hCom, Node1));
            Assert.NotEqual(0u, DLL.RSSG2000DeleteMacAdrs(hCom, Node1));
            Assert.Equal(1u, DLL.RSSG2000GetCount(hCom));
            Assert.Equal(0u, DLL.RSSG2000GetMacAdrs(hCom, table));
            // After Node1 is deleted, Node2 moves to the start of the table.
            Assert.Equal(Node2, table.Take(8));
        }

        [Fact]
        public void NodeStatusReadsEachNode()
        {
            OpenWithNodes();
            var readings = new[] { Node1, Node2 }.Select(mac =>
            {
                var version = new byte[4];
                sbyte rssi;
                double temp, humidity;
                Assert.Equal(0u, DLL.RSSG2000GetVersion(hCom, mac, version));
                Assert.Equal(0u, DLL.RSSG2000GetRSSI(hCom, mac, &rssi));
                Assert.Equal(0u, DLL.RSSG2000GetTemp(hCom, mac, &temp, &humidity));
                // The version is four ASCII bytes shaped like digit, dot, digit, digit.
                Assert.Matches(@"^\d\.\d\d$", System.Text.Encoding.ASCII.GetString(version));
                Assert.InRange(rssi, -100, -1);
                Assert.InRange(temp, -40, 100);
                Assert.InRange(humidity, 0, 100);
                return Tuple.Create(rssi, temp, humidity);
            }).ToArray();
            // The two nodes must give different readings.
            Assert.NotEqual(readings[0], readings[1]);

            sbyte unknown;
            Assert.NotEqual(0u, DLL.RSSG2000GetRSSI(hCom, new byte[] { 9, 9, 9, 9, 9, 9, 9, 9 }, &unknown));
        }

        [Fact]
        public void SendRecvEchoesWhatFitsTheReceiveBuffer()
        {
            OpenWithNodes();
            uint status;
            var received = new byte[3];
            // Five bytes are sent but the receive buffer holds 3. The status comes back as 3, and
            // only the first three bytes are stored.
            Assert.Equal(0u, DLL.RSSG2000SendRecv(hCom, &status, Node1, new byte[] { 5, 6, 7, 8, 9 }, 5, received, 3, true));
            Assert.Equal(3u, status);
            Assert.Equal(new byte[] { 5, 6, 7 }, received);
        }

        [Fact]
        public void GP10OutputsReadBackAndTrigger()
        {
            OpenWithNodes();
            byte input;
            // Port output on a node fails until RPiGP10Open has been called for it.
            Assert.NotEqual(0u, DLL.RPiGP10OutPort(hCom, Node1, 0xFF, 0xFF, 0));
            Assert.Equal(0u, DLL.RPiGP10Open(hCom, Node1, trigger, error));

            Assert.Equal(0u, DLL.RPiGP10OutPort(hCom, Node1, 0x0F, 0xFF, 0));
            // Only bits in the mask change. 0x0F keeps its low nibble, and mask 0x30 takes bits
            // 4-5 from 0xF0, giving 0x3F.
            Assert.Equal(0u, DLL.RPiGP10OutPort(hCom, Node1, 0xF0, 0x30, 0));
            Assert.Equal(0u, DLL.RPiGP10InPort(hCom, Node1, &input));
            Assert.Equal(0x3F, input);

            Assert.Equal(0u, DLL.RPiGP10Trigger(hCom, Node1, true, 0, 0x80));
            // The trigger watches bit 7 (mask 0x80), so changing bit 0 records nothing.
            Assert.Equal(0u, DLL.RPiGP10OutPort(hCom, Node1, 0x01, 0x01, 0));
            Assert.Empty(events);
            Assert.Equal(0u, DLL.RPiGP10TriggerChatter(hCom, Node1, true, 0, 0x80, 10));
            // Setting bit 7 on 0x3F gives 0xBF. The trigger block carries that port value at byte
            // 8, after the MAC.
            Assert.Equal(0u, DLL.RPiGP10OutPort(hCom, Node1, 0x80, 0x80, 0));
            Assert.Equal(new[] { "trigger" }, kinds);
            var block = Latest(DLL.RSSG2000GetTriggerData);
            Assert.Equal(Node1, block.Take(8));
            Assert.Equal(0xBF, block[8]);

            // A strobe before RPiGP10StrobeSetting fails. It also fires the error callback, whose
            // block repeats the same return code at byte 8.
            uint code = DLL.RPiGP10StrobeOutput(hCom, Node1);
            Assert.NotEqual(0u, code);
            Assert.Equal(new[] { "trigger", "error" }, kinds);
            Assert.Equal(code, Latest(DLL.RSSG2000GetErrorData)[8]);
            Assert.Equal(0u, DLL.RPiGP10StrobeSetting(hCom, Node1, true, 100));
            Assert.Equal(0u, DLL.RPiGP10StrobeOutput(hCom, Node1));

            Assert.Equal(0u, DLL.RPiGP10Close(hCom, Node1));
            // Once the board is closed, reads fail again.
            Assert.NotEqual(0u, DLL.RPiGP10InPort(hCom, Node1, &input));
        }

        [Fact]
        public void GP40KeepsItsSettingAndReadsTheEnabledChannels()
        {
            OpenWithNodes();
            Assert.Equal(0u, DLL.RPiGP40Open(hCom, Node2, timer, alarm, error));
            var setting = new DLL.GP40Setting { ChannelEnable = 0x05, AlarmEnable = 0x07, SampTime = 500, ChannelRange = 0x12345678 };
            setting.ChUpperThreshold.Ushortcode_0 = 0xFFFF;
            setting.ChUpperThreshold.Ushortcode_2 = 0x2000;
            setting.ChLowerThreshold.Ushortcode_1 = 0x0001;
            setting.ChLowerThreshold.Ushortcode_7 = 0x0777;
            Assert.Equal(0u, DLL.RPiGP40SetSetting(hCom, Node2, setting));
            DLL.GP40Setting back;
            Assert.Equal(0u, DLL.RPiGP40GetSetting(hCom, Node2, &back));
            Assert.Equal(setting, back);
            // This read checks the explicit layout: ChannelRange is read from byte 6, which is not
            // 4-byte aligned.
            Assert.Equal(0x12345678u, *(uint*)((byte*)&back + 6));

            DLL.RsUshortData data;
            Assert.Equal(0u, DLL.RPiGP40OneShot(hCom, Node2, &data));
            // ChannelEnable 0x05 enables channels 0 and 2, so channel 1 reads 0.
            Assert.Equal(new ushort[] { 0x1000, 0, 0x3000 }, new[] { data.Ushortcode_0, data.Ushortcode_1, data.Ushortcode_2 });
            Assert.Equal(new[] { "alarm" }, kinds);
            // In the expected 0x06, bits 1 and 2 are set. Channel 1 reads 0, under its lower
            // threshold of 1. Channel 2 reads 0x3000, over its upper threshold of 0x2000. Channel
            // 0's 0x1000 stays under 0xFFFF.
            Assert.Equal(0x06, Latest(DLL.RSSG2000GetAlarmData)[8]);

            Assert.Equal(0u, DLL.RPiGP40TimerData(hCom, Node2, 1, 10));
            Assert.Equal("timer", kinds.Last());
            var block = Latest(DLL.RSSG2000GetTimerData);
            Assert.Equal(Node2, block.Take(8));
            // After the 8-byte MAC, channel 2's 16-bit value starts 4 bytes into the data.
            Assert.Equal(0x3000, BitConverter.ToUInt16(block, 8 + 4));

            byte latch;
            Assert.Equal(0u, DLL.RPiGP40OutPort(hCom, Node2, 0xA5));
            Assert.Equal(0u, DLL.RPiGP40InPort(hCom, Node2, &latch));
            Assert.Equal(0xA5, latch);
            Assert.Equal(0u, DLL.RPiGP40Close(hCom, Node2));
        }

        [Fact]
        public void GP60SendsOnlyOnAChannelWithASetting()
        {
            OpenWithNodes();
            Assert.Equal(0u, DLL.RPiGP60Open(hCom, Node1, recv, error));
            var data = System.Text.Encoding.ASCII.GetBytes("hello");
            uint written;
            // Sending on a slave and channel with no setting fails and fires the error callback.
            Assert.NotEqual(0u, DLL.RPiGP60Send(hCom, Node1, 1, 2, data, 5, &written));
            Assert.Equal(new[] { "error" }, kinds);

            var setting = new DLL.GP60Setting { BaudRate = 7, DataBit = 8, Parity = 1, StopBit = 2, Flow = 1, Latency = 0x1234 };
            Assert.Equal(0u, DLL.RPiGP60SetSetting(hCom, Node1, 1, 2, setting));
            DLL.GP60Setting back;
            Assert.Equal(0u, DLL.RPiGP60GetSetting(hCom, Node1, 1, 2, &back));
            Assert.Equal(setting, back);
            // Latency is read back from bytes 6-7, which checks GP60Setting's explicit layout.
            Assert.Equal(0x1234, *(ushort*)((byte*)&back + 6));

            Assert.Equal(0u, DLL.RPiGP60Send(hCom, Node1, 1, 2, data, 5, &written));
            Assert.Equal(5u, written);
            Assert.Equal("recv", kinds.Last());
            // After the MAC, the receive block holds slave 1, channel 2 and length 5, then the
            // first five bytes sent. That makes 3 + 5 = 8 bytes checked.
            Assert.Equal(new byte[] { 1, 2, 5 }.Concat(data), Latest(DLL.RSSG2000GetRecvData).Skip(8).Take(8));
            Assert.Equal(0u, DLL.RPiGP60FIFOReset(hCom, Node1, 1, 2));
            // After a FIFO reset, every byte of the receive block reads zero.
            Assert.All(Latest(DLL.RSSG2000GetRecvData), b => Assert.Equal(0, b));
            Assert.Equal(0u, DLL.RPiGP60Close(hCom, Node1));
        }

        [Fact]
        public void GP70SendsOnlyOnAChannelWithASetting()
        {
            OpenWithNodes();
            Assert.Equal(0u, DLL.RPiGP70Open(hCom, Node2, recv, error));
            var data = new byte[] { 0xDE, 0xAD };
            uint written;
            Assert.NotEqual(0u, DLL.RPiGP70Send(hCom, Node2, 3, 0, data, 2, &written));
            Assert.Equal(new[] { "error" }, kinds);

            // Unset fields stay 0 and must come back as 0, so the whole struct compares equal.
            var setting = new DLL.GP70Setting { BaudRate = 5, DataBit = 7, Latency = 0xBEEF };
            Assert.Equal(0u, DLL.RPiGP70SetSetting(hCom, Node2, 3, 0, setting));
            DLL.GP70Setting back;
            Assert.Equal(0u, DLL.RPiGP70GetSetting(hCom, Node2, 3, 0, &back));
            Assert.Equal(setting, back);
            Assert.Equal(0xBEEF, *(ushort*)((byte*)&back + 6));

            Assert.Equal(0u, DLL.RPiGP70Send(hCom, Node2, 3, 0, data, 2, &written));
            Assert.Equal(2u, written);
            // The layout matches the GP60 case: slave, channel and length, then the two bytes
            // sent.
            Assert.Equal(new byte[] { 3, 0, 2, 0xDE, 0xAD }, Latest(DLL.RSSG2000GetRecvData).Skip(8).Take(5));
            Assert.Equal(0u, DLL.RPiGP70FIFOReset(hCom, Node2, 3, 0));
            Assert.Equal(0u, DLL.RPiGP70Close(hCom, Node2));
        }

        [Fact]
        public void GP90StatusShowsTheDrivenOutputs()
        {
            OpenWithNodes();
            Assert.Equal(0u, DLL.RPiGP90Open(hCom, Node1, error));
            Assert.Equal(0u, DLL.RPiGP90PWMSetting(hCom, Node1, 0, new DLL.GP90Setting { PWMNo = 3, PWM_OnCount = 0x0100, PWM_OffCount = 0x0200 }));
            Assert.Equal(0u, DLL.RPiGP90PWMSetting(hCom, Node1, 0, new DLL.GP90Setting { PWMNo = 4, PWM_OnCount = 0x0100, FULL_OFF = 1 }));
            Assert.Equal(0u, DLL.RPiGP90PWMSetting(hCom, Node1, 0, new DLL.GP90Setting { PWMNo = 5, FULL_ON = 1 }));
            Assert.Equal(0u, DLL.RPiGP90PWMPulseSetting(hCom, Node1, 0, new DLL.GP90PulseSetting { Channel = 9, Mode = 0x0100, CompA = 10 }));
            Assert.Equal(0u, DLL.RPiGP90PWMPulseSetting(hCom, Node1, 0, new DLL.GP90PulseSetting { Channel = 10, CompA = 0x0101 }));
            // These PWM settings fire no callbacks.
            Assert.Empty(events);

            ushort status;
            Assert.Equal(0u, DLL.RPiGP90GetStatus(hCom, Node1, 0, &status));
            // The expected status has one bit per output: 3 (on and off counts), 5 (FULL_ON) and
            // pulse channel 9, so (1<<3)|(1<<5)|(1<<9) = 0x0228. Output 4 (FULL_OFF) and channel
            // 10 (Mode left at 0) stay clear.
            Assert.Equal((1 << 3) | (1 << 5) | (1 << 9), status);
            Assert.Equal(0u, DLL.RPiGP90GetStatus(hCom, Node1, 1, &status));
            // Slave 1 was never configured and reports 0.
            Assert.Equal(0, status);

            // PWMNo 16 is refused, and the error callback fires.
            Assert.NotEqual(0u, DLL.RPiGP90PWMSetting(hCom, Node1, 0, new DLL.GP90Setting { PWMNo = 16, PWM_OnCount = 1 }));
            Assert.Equal(new[] { "error" }, kinds);
            Assert.Equal(0u, DLL.RPiGP90Close(hCom, Node1));
        }
    }
}
