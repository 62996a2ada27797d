' All tests share the one gateway of the device library, so they live in one class and run in turn.
Public Class RSSG2000LibTests
    Implements IDisposable

    ''' <summary>
    ''' Each MAC is eight bytes, and the callbacks see only its first byte, so Node1 shows up as 0
    ''' and Node2 (&amp;H88) as 136 in the event strings.
    ''' </summary>
    Private ReadOnly Node1 As Byte() = {&H0, &H11, &H22, &H33, &H44, &H55, &H66, &H77}
    Private ReadOnly Node2 As Byte() = {&H88, &H99, &HAA, &HBB, &HCC, &HDD, &HEE, &HFF}

    ' Each callback records its kind and the first byte it is handed (the node's MAC starts the block).
    Private ReadOnly events As New List(Of String)
    Private ReadOnly onRegist As RegistCallback = Sub(ByRef p As Byte) events.Add("regist " & p)
    Private ReadOnly onTrigger As TriggerCallback = Sub(ByRef p As Byte) events.Add("trigger " & p)
    Private ReadOnly onTimer As TimerDataCallback = Sub(ByRef p As Byte) events.Add("timer " & p)
    Private ReadOnly onAlarm As AlarmCallback = Sub(ByRef p As Byte) events.Add("alarm " & p)
    Private ReadOnly onRecv As RecvCallback = Sub(ByRef p As Byte) events.Add("recv " & p)
    Private ReadOnly onError As ErrorCallback = Sub(ByRef p As Byte) events.Add("error " & p)
    ''' <summary>
    ''' The handle from RSSG2000Open that every call in a test passes; zero means the open failed,
    ''' which the tests assert against.
    ''' </summary>
    Private hCom As UInteger

    ''' <summary>
    ''' Closes the session after each test so the next test's open is not refused (a second open
    ''' fails while one is live), and clears the node list so it cannot leak into later tests.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        RSSG2000Close(hCom)
        Environment.SetEnvironmentVariable("RSSG2000_NODES", Nothing)
    End Sub

    ''' <summary>
    ''' Each MAC is passed as its first element by reference, so the library gets the start of the
    ''' eight-byte array. The events are cleared so each test's assertions see only the events it
    ''' causes.
    ''' </summary>
    Private Sub OpenWithNodes()
        hCom = RSSG2000Open(1, 1, 8, onRegist)
        Assert.NotEqual(0UI, hCom)
        Assert.Equal(0UI, RSSG2000RegistMacAdrs(hCom, Node1(0)))
        Assert.Equal(0UI, RSSG2000RegistMacAdrs(hCom, Node2(0)))
        events.Clear()
    End Sub

    ''' <summary>
    ''' Hands a fresh 64-byte block to one of the Get...Data readers and fails the test unless it
    ''' returns 0. In the blocks read here, bytes 0 to 7 hold the node's MAC and the data begins at
    ''' byte 8.
    ''' </summary>
    Private Shared Function Latest(getData As Func(Of Byte(), UInteger)) As Byte()
        Dim block(63) As Byte
        Assert.Equal(0UI, getData(block))
        Return block
    End Function

    ' The bytes the library sees for a structure, as the declaration lays it out.
    Private Shared Function NativeBytes(Of T)(value As T) As Byte()
        ' The buffer is pinned so its address stays fixed while StructureToPtr writes into it.
        ' False is passed because the buffer is new and holds nothing to release.
        Dim raw(Marshal.SizeOf(GetType(T)) - 1) As Byte
        Dim handle = GCHandle.Alloc(raw, GCHandleType.Pinned)
        Marshal.StructureToPtr(value, handle.AddrOfPinnedObject(), False)
        handle.Free()
        Return raw
    End Function

    <Fact>
    Public Sub SessionStartsWithTheNodesThatJoin()
        ' Lists the nodes that join on Start as comma-separated hex MACs, Node1 then Node2.
        Environment.SetEnvironmentVariable("RSSG2000_NODES", "0011223344556677,8899AABBCCDDEEFF")
        hCom = RSSG2000Open(1, 1, 8, onRegist)
        Assert.NotEqual(0UI, hCom)
        ' A second open on port 2 returns 0 while the first session is live.
        Assert.Equal(0UI, RSSG2000Open(2, 1, 8, onRegist))
        Assert.Equal(0UI, RSSG2000Start(hCom))
        ' Start reports each listed node through the regist callback, in the listed order.
        Assert.Equal({"regist 0", "regist 136"}, events)
        ' The regist block keeps only the most recent join, which is Node2.
        Assert.Equal(Node2, Latest(AddressOf RSSG2000GetRegistData).Take(8))
        Assert.Equal(0UI, RSSG2000Stop(hCom))
        Assert.Equal(0UI, RSSG2000Reset(hCom))
        ' After Reset, deleting Node1 fails, so the reset has emptied the node table.
        Assert.NotEqual(0UI, RSSG2000DeleteMacAdrs(hCom, Node1(0)))
        Assert.Equal(0UI, RSSG2000Close(hCom))
        ' Start on a closed handle fails. The Dispose that follows closes it again and ignores the
        ' result.
        Assert.NotEqual(0UI, RSSG2000Start(hCom))
    End Sub

    <Fact>
    Public Sub NodeTableRegistersListsAndDeletes()
        OpenWithNodes()
        ' Registering a MAC that is already in the table fails.
        Assert.NotEqual(0UI, RSSG2000RegistMacAdrs(hCom, Node2(0)))
        ' Room for two eight-byte entries.
        Dim table(15) As Byte
        Assert.Equal(0UI, RSSG2000GetMacAdrs(hCom, table(0)))
        Assert.Equal(Node1.Concat(Node2), table)
        Assert.Equal(0UI, RSSG2000DeleteMacAdrs(hCom, Node1(0)))
        Assert.NotEqual(0UI, RSSG2000DeleteMacAdrs(hCom, Node1(0)))
        Array.Clear(table, 0, 16)
        Assert.Equal(0UI, RSSG2000GetMacAdrs(hCom, table(0)))
        ' After Node1 is deleted, Node2 moves to the first slot and the second slot reads as
        ' zeros.
        Assert.Equal(Node2.Concat(New Byte(7) {}), table)
    End Sub

    <Fact>
    Public Sub NodeStatusReadsEachNode()
        OpenWithNodes()
        Dim readings As New List(Of Tuple(Of SByte, Double, Double))
        For Each mac In {Node1, Node2}
            Dim version(3) As Byte, rssi As SByte, temp As Double, humidity As Double
            Assert.Equal(0UI, RSSG2000GetVersion(hCom, mac(0), version(0)))
            Assert.Equal(0UI, RSSG2000GetRSSI(hCom, mac(0), rssi))
            Assert.Equal(0UI, RSSG2000GetTemp(hCom, mac(0), temp, humidity))
            ' The four version bytes are ASCII text such as digit, dot, digit, digit.
            Assert.Matches("^\d\.\d\d$", Text.Encoding.ASCII.GetString(version))
            Assert.InRange(rssi, -100, -1)
            Assert.InRange(temp, -40, 100)
            Assert.InRange(humidity, 0, 100)
            readings.Add(Tuple.Create(rssi, temp, humidity))
        Next
        ' The two nodes give different readings, so each call reads the node it names.
        Assert.NotEqual(readings(0), readings(1))

        Dim unknown As Byte() = {9, 9, 9, 9, 9, 9, 9, 9}, r As SByte
        ' A MAC that was never registered is rejected.
        Assert.NotEqual(0UI, RSSG2000GetRSSI(hCom, unknown(0), r))
    End Sub

    <Fact>
    Public Sub SendRecvEchoesWhatFitsTheReceiveBuffer()
        OpenWithNodes()
        Dim sent As Byte() = {5, 6, 7, 8, 9}, received(2) As Byte, status As UInteger
        ' Five bytes go out but the receive buffer holds three. The status reports 3, and only the
        ' first three bytes come back.
        Assert.Equal(0UI, RSSG2000SendRecv(hCom, status, Node1(0), sent(0), 5, received(0), 3, True))
        Assert.Equal(3UI, status)
        Assert.Equal(New Byte() {5, 6, 7}, received)
    End Sub

    <Fact>
    Public Sub GP10OutputsReadBackAndTrigger()
        OpenWithNodes()
        Dim input As Byte
        ' Writing to the port before RPiGP10Open fails.
        Assert.NotEqual(0UI, RPiGP10OutPort(hCom, Node1(0), &HFF, &HFF, 0))
        Assert.Equal(0UI, RPiGP10Open(hCom, Node1(0), onTrigger, onError))
        ' The two writes leave 0x3F, so the second write changes only some bits and keeps the 0x0F
        ' left by the first.
        Assert.Equal(0UI, RPiGP10OutPort(hCom, Node1(0), &HF, &HFF, 0))
        Assert.Equal(0UI, RPiGP10OutPort(hCom, Node1(0), &HF0, &H30, 0))
        Assert.Equal(0UI, RPiGP10InPort(hCom, Node1(0), input))
        Assert.Equal(&H3F, input)

        ' With the trigger set on bit &H80, the following write to bit 0 raises no event.
        Assert.Equal(0UI, RPiGP10Trigger(hCom, Node1(0), True, 0, &H80))
        Assert.Equal(0UI, RPiGP10OutPort(hCom, Node1(0), 1, 1, 0))
        Assert.Empty(events)
        Assert.Equal(0UI, RPiGP10TriggerChatter(hCom, Node1(0), True, 0, &H80, 10))
        ' Driving bit &H80 fires the trigger, which reports Node1 as 0.
        Assert.Equal(0UI, RPiGP10OutPort(hCom, Node1(0), &H80, &H80, 0))
        Assert.Equal({"trigger 0"}, events)
        ' Byte 8 is the port state: 0x3F from earlier plus bit 7 gives 0xBF.
        Assert.Equal(&HBF, Latest(AddressOf RSSG2000GetTriggerData)(8))

        ' Strobing before any strobe setting fails. The same code is stored at byte 8 of the error
        ' block and raises one error event.
        Dim code = RPiGP10StrobeOutput(hCom, Node1(0))
        Assert.NotEqual(0UI, code)
        Assert.Equal(code, Latest(AddressOf RSSG2000GetErrorData)(8))
        Assert.Equal(0UI, RPiGP10StrobeSetting(hCom, Node1(0), False, 100))
        Assert.Equal(0UI, RPiGP10StrobeOutput(hCom, Node1(0)))
        Assert.Equal({"trigger 0", "error 0"}, events)
        Assert.Equal(0UI, RPiGP10Close(hCom, Node1(0)))
        ' Reading the port after close fails.
        Assert.NotEqual(0UI, RPiGP10InPort(hCom, Node1(0), input))
    End Sub

    <Fact>
    Public Sub GP40KeepsItsSettingAndReadsTheEnabledChannels()
        OpenWithNodes()
        Assert.Equal(0UI, RPiGP40Open(hCom, Node2(0), onTimer, onAlarm, onError))
        ' ChannelEnable 5 (binary 101) enables channels 0 and 2, and AlarmEnable 7 covers channels
        ' 0 to 2.
        Dim setting As New GP40Setting With {.ChannelEnable = 5, .AlarmEnable = 7, .SampTime = 500, .ChannelRange = &H12345678UI}
        setting.ChUpperThreshold.Ushortcode_0 = &HFFFFUS
        setting.ChUpperThreshold.Ushortcode_2 = &H2000US
        setting.ChLowerThreshold.Ushortcode_1 = 1
        Assert.Equal(0UI, RPiGP40SetSetting(hCom, Node2(0), setting))
        Dim back As GP40Setting
        Assert.Equal(0UI, RPiGP40GetSetting(hCom, Node2(0), back))
        Assert.Equal(setting, back)

        Dim data As RsUshortData
        Assert.Equal(0UI, RPiGP40OneShot(hCom, Node2(0), data))
        ' Channel 1 is disabled and reads 0, while channels 0 and 2 read 0x1000 and 0x3000.
        Assert.Equal(New UShort() {&H1000US, 0US, &H3000US}, {data.Ushortcode_0, data.Ushortcode_1, data.Ushortcode_2})
        Assert.Equal({"alarm 136"}, events)
        ' The alarm byte is 6. Channel 1 reads 0, which is below its lower threshold of 1, giving
        ' bit 1 (2). Channel 2 reads 0x3000, which is above its upper threshold of 0x2000, giving
        ' bit 2 (4). Channel 0 stays within 0 to 0xFFFF.
        Assert.Equal(6, Latest(AddressOf RSSG2000GetAlarmData)(8))

        Assert.Equal(0UI, RPiGP40TimerData(hCom, Node2(0), 1, 10))
        Assert.Equal("timer 136", events.Last())
        ' Offset 12 is 8 bytes of MAC plus two 2-byte channels, where channel 2's 0x3000 appears.
        Assert.Equal(&H3000US, BitConverter.ToUInt16(Latest(AddressOf RSSG2000GetTimerData), 12))

        Dim latch As Byte
        Assert.Equal(0UI, RPiGP40OutPort(hCom, Node2(0), &HA5))
        Assert.Equal(0UI, RPiGP40InPort(hCom, Node2(0), latch))
        ' The value written to the output latch reads back unchanged.
        Assert.Equal(&HA5, latch)
        Assert.Equal(0UI, RPiGP40Close(hCom, Node2(0)))
    End Sub

    <Fact>
    Public Sub GP60SendsOnlyOnAChannelWithASetting()
        OpenWithNodes()
        Assert.Equal(0UI, RPiGP60Open(hCom, Node1(0), onRecv, onError))
        Dim data = Text.Encoding.ASCII.GetBytes("hello"), written As UInteger
        ' Sending on a channel with no setting fails and reaches the error callback.
        Assert.NotEqual(0UI, RPiGP60Send(hCom, Node1(0), 1, 2, data(0), 5, written))
        Assert.Equal({"error 0"}, events)

        Dim setting As New GP60Setting With {.BaudRate = 7, .DataBit = 8, .Parity = 1, .Flow = 1, .Latency = &H1234US}
        Assert.Equal(0UI, RPiGP60SetSetting(hCom, Node1(0), 1, 2, setting))
        Dim back As GP60Setting
        Assert.Equal(0UI, RPiGP60GetSetting(hCom, Node1(0), 1, 2, back))
        Assert.Equal(setting, back)
        ' Checks that the declared layout puts Latency at byte 6, where its value is expected in
        ' the native bytes.
        Assert.Equal(&H1234US, BitConverter.ToUInt16(NativeBytes(back), 6))

        Assert.Equal(0UI, RPiGP60Send(hCom, Node1(0), 1, 2, data(0), 5, written))
        Assert.Equal(5UI, written)
        Assert.Equal("recv 0", events.Last())
        ' After the MAC come channel 1, channel 2, the length 5 and then the five bytes of
        ' "hello", eight bytes in all.
        Assert.Equal(New Byte() {1, 2, 5}.Concat(data), Latest(AddressOf RSSG2000GetRecvData).Skip(8).Take(8))
        Assert.Equal(0UI, RPiGP60FIFOReset(hCom, Node1(0), 1, 2))
        Assert.Equal(0UI, RPiGP60Close(hCom, Node1(0)))
    End Sub

    <Fact>
    Public Sub GP70SendsOnlyOnAChannelWithASetting()
        OpenWithNodes()
        Assert.Equal(0UI, RPiGP70Open(hCom, Node2(0), onRecv, onError))
        Dim data As Byte() = {&HDE, &HAD}, written As UInteger
        ' As with GP60, sending before a setting fails, here reported for Node2 as 136.
        Assert.NotEqual(0UI, RPiGP70Send(hCom, Node2(0), 3, 0, data(0), 2, written))
        Assert.Equal({"error 136"}, events)

        Dim setting As New GP70Setting With {.BaudRate = 5, .DataBit = 7, .Latency = &HBEEFUS}
        Assert.Equal(0UI, RPiGP70SetSetting(hCom, Node2(0), 3, 0, setting))
        Dim back As GP70Setting
        Assert.Equal(0UI, RPiGP70GetSetting(hCom, Node2(0), 3, 0, back))
        Assert.Equal(setting, back)
        Assert.Equal(&HBEEFUS, BitConverter.ToUInt16(NativeBytes(back), 6))

        Assert.Equal(0UI, RPiGP70Send(hCom, Node2(0), 3, 0, data(0), 2, written))
        Assert.Equal(2UI, written)
        ' The receive block echoes the channel pair 3 and 0, the length 2 and both data bytes.
        Assert.Equal(New Byte() {3, 0, 2, &HDE, &HAD}, Latest(AddressOf RSSG2000GetRecvData).Skip(8).Take(5))
        Assert.Equal(0UI, RPiGP70FIFOReset(hCom, Node2(0), 3, 0))
        Assert.Equal(0UI, RPiGP70Close(hCom, Node2(0)))
    End Sub

    <Fact>
    Public Sub GP90StatusShowsTheDrivenOutputs()
        OpenWithNodes()
        Assert.Equal(0UI, RPiGP90Open(hCom, Node1(0), onError))
        ' PWM 3 has on and off counts and is driven. PWM 4 is set with FULL_OFF and is not.
        Assert.Equal(0UI, RPiGP90PWMSetting(hCom, Node1(0), 0, New GP90Setting With {.PWMNo = 3, .PWM_OnCount = &H100US, .PWM_OffCount = &H200US}))
        Assert.Equal(0UI, RPiGP90PWMSetting(hCom, Node1(0), 0, New GP90Setting With {.PWMNo = 4, .PWM_OnCount = &H100US, .FULL_OFF = 1}))
        ' Pulse channel 9, with Mode &H100 and CompA 10, counts as driven, while channel 10, with
        ' Mode 0, does not.
        Assert.Equal(0UI, RPiGP90PWMPulseSetting(hCom, Node1(0), 0, New GP90PulseSetting With {.Channel = 9, .Mode = &H100US, .CompA = 10}))
        Assert.Equal(0UI, RPiGP90PWMPulseSetting(hCom, Node1(0), 0, New GP90PulseSetting With {.Channel = 10, .CompA = &H101US}))
        Dim status As UShort
        Assert.Equal(0UI, RPiGP90GetStatus(hCom, Node1(0), 0, status))
        ' Status 520 is bits 3 and 9 (8 plus 512).
        Assert.Equal((1 << 3) Or (1 << 9), CInt(status))

        ' PWM number 16 is refused, and the failure reaches the error callback as Node1's 0.
        Assert.NotEqual(0UI, RPiGP90PWMSetting(hCom, Node1(0), 0, New GP90Setting With {.PWMNo = 16, .PWM_OnCount = 1}))
        Assert.Equal({"error 0"}, events)
        Assert.Equal(0UI, RPiGP90Close(hCom, Node1(0)))
    End Sub
End Class
