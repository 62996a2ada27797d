' Declares the managed entry points into the native RSSG2000.dll and the data layouts those calls
' exchange. The RSSG2000 calls work on a whole connection, which later calls identify by a
' UInteger hCom, and on its device list, which they look up by MAC address. The
' RPiGP10/40/60/70/90 groups then drive individual boards through that same hCom plus a MAC
' address, each with an Open/Close pair that hands the library delegates to call back. The
' settings structures fix every field at an explicit byte offset so their memory image matches
' what the library reads and writes.
Imports System.Runtime.InteropServices

Namespace RSSG2010
''' <summary>
''' Members of a Module are shared, so callers reach them as RSSG2000Lib.Name or unqualified from
''' inside the RSSG2010 namespace without creating an instance.
''' </summary>
Module RSSG2000Lib

   '===========================================================================================================
   ' RSSG2000 ライブラリ関数
   Public Declare Function RSSG2000Open Lib "RSSG2000.dll" (ByVal ComNo As Byte, ByVal bChannel As Byte, ByVal MaxSG2000Count As Byte, ByVal pRegistFunc As RegistCallback) As UInteger
   ''' <summary>
   ''' Close, Start, Stop and Reset each take only the connection value and return a UInteger status
   ''' whose meanings are not defined here.
   ''' </summary>
   Public Declare Function RSSG2000Close Lib "RSSG2000.dll" (ByVal hCom As UInteger) As UInteger
   Public Declare Function RSSG2000Start Lib "RSSG2000.dll" (ByVal hCom As UInteger) As UInteger
   Public Declare Function RSSG2000Stop Lib "RSSG2000.dll" (ByVal hCom As UInteger) As UInteger
   Public Declare Function RSSG2000Reset Lib "RSSG2000.dll" (ByVal hCom As UInteger) As UInteger
   ''' <summary>
   ''' A ByRef Byte parameter marshals as a pointer to that byte, so callers pass the first element
   ''' of a MAC-address or result array. No length travels with it, so each array must already be as
   ''' long as the library expects.
   ''' </summary>
   Public Declare Function RSSG2000GetVersion Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte, ByRef pVersion As Byte) As UInteger
   ''' <summary>
   ''' RSSI arrives as an SByte, so a reading is limited to -128 through 127.
   ''' </summary>
   Public Declare Function RSSG2000GetRSSI Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte, ByRef pRSSI As SByte) As UInteger
   ''' <summary>
   ''' Temperature and humidity are returned together through two ByRef Doubles for the device named
   ''' by pMacAdrs.
   ''' </summary>
   Public Declare Function RSSG2000GetTemp Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte, ByRef pTemp As Double, ByRef pHumidity As Double) As UInteger
   ''' <summary>
   ''' Send and receive buffers are passed as first elements together with explicit lengths, so each
   ''' length must not exceed the real array size. Notify is a Boolean, which Declare marshals as a
   ''' 4-byte Windows BOOL.
   ''' </summary>
   Public Declare Function RSSG2000SendRecv Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pStatus As UInteger, ByRef pMacAdrs As Byte, ByRef pSendData As Byte, ByVal SendDataLength As UInteger, ByRef pRecvData As Byte, ByVal RecvDataLength As UInteger, ByVal Notify As Boolean) As UInteger
   Public Declare Function RSSG2000GetMacAdrs Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte) As UInteger

   ''' <summary>
   ''' Register and delete take only the MAC address, passed as the first byte of its array like the
   ''' query calls above.
   ''' </summary>
   Public Declare Function RSSG2000RegistMacAdrs Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte) As UInteger
   Public Declare Function RSSG2000DeleteMacAdrs Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte) As UInteger

   ''' <summary>
   ''' These six readers take whole Byte arrays with no length argument. The caller must therefore
   ''' allocate each array at least as large as the data the library writes into it.
   ''' </summary>
   Public Declare Function RSSG2000GetAlarmData Lib "RSSG2000.dll" (ByVal pAlarmData As Byte()) As UInteger
   Public Declare Function RSSG2000GetTimerData Lib "RSSG2000.dll" (ByVal pOneShotData As Byte()) As UInteger
   Public Declare Function RSSG2000GetRecvData Lib "RSSG2000.dll" (ByVal pRecvData As Byte()) As UInteger
   Public Declare Function RSSG2000GetTriggerData Lib "RSSG2000.dll" (ByVal pTriggerData As Byte()) As UInteger
   Public Declare Function RSSG2000GetErrorData Lib "RSSG2000.dll" (ByVal pErrorData As Byte()) As UInteger
   Public Declare Function RSSG2000GetRegistData Lib "RSSG2000.dll" (ByVal pRegistData As Byte()) As UInteger

   ' RPiGP10 アプリケーションインタフェース
   Public Declare Function RPiGP10Open Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte, ByVal pTriggerFunc As TriggerCallback, ByVal pErrorFunc As ErrorCallback) As UInteger
   ''' <summary>
   ''' Each group's Open passes delegates to native code. The caller must keep those delegate
   ''' instances referenced, for example in a field, until the matching Close, because the garbage
   ''' collector cannot see references held by native code.
   ''' </summary>
   Public Declare Function RPiGP10Close Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte) As UInteger
   ''' <summary>
   ''' Data, mask and strobe are single bytes, so each of them covers at most eight bit positions.
   ''' </summary>
   Public Declare Function RPiGP10OutPort Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte, ByVal bData As Byte, ByVal bMask As Byte, ByVal bStrobe As Byte) As UInteger
   Public Declare Function RPiGP10InPort Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte, ByRef pData As Byte) As UInteger
   Public Declare Function RPiGP10StrobeSetting Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte, ByVal Logic As Boolean, ByVal wPulse As UInteger) As UInteger
   Public Declare Function RPiGP10StrobeOutput Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte) As UInteger
   Public Declare Function RPiGP10Trigger Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte, ByVal Enable As Boolean, ByVal bOutData As Byte, ByVal bMask As Byte) As UInteger
   ''' <summary>
   ''' This takes the same arguments as RPiGP10Trigger, plus a UInt16 chattering value in the range
   ''' 0 to 65535.
   ''' </summary>
   Public Declare Function RPiGP10TriggerChatter Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte, ByVal Enable As Boolean, ByVal bOutData As Byte, ByVal bMask As Byte, ByVal wChattering As UInt16) As UInteger

   ' RPiGP40 アプリケーションインタフェース
   Public Declare Function RPiGP40Open Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte, ByVal pTimerDataFunc As TimerDataCallback, ByVal pAlarmFunc As AlarmCallback, ByVal pErrorFunc As ErrorCallback) As UInteger
   Public Declare Function RPiGP40Close Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte) As UInteger
   ''' <summary>
   ''' SetSetting passes the whole 42-byte GP40Setting by value. GetSetting passes it ByRef so the
   ''' library can fill in the caller's structure.
   ''' </summary>
   Public Declare Function RPiGP40SetSetting Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte, ByVal SettingData As GP40Setting) As UInteger
   Public Declare Function RPiGP40GetSetting Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte, ByRef pSettingData As GP40Setting) As UInteger
   ''' <summary>
   ''' OneShot fills a caller-supplied RsUshortData, which holds eight 16-bit values.
   ''' </summary>
   Public Declare Function RPiGP40OneShot Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte, ByRef pChData As RsUshortData) As UInteger
   Public Declare Function RPiGP40TimerData Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte, ByVal bStart As Byte, ByVal bTime As Byte) As UInteger
   Public Declare Function RPiGP40OutPort Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte, ByVal bData As Byte) As UInteger
   Public Declare Function RPiGP40InPort Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte, ByRef pData As Byte) As UInteger

   ' RPiGP60 アプリケーションインタフェース
   Public Declare Function RPiGP60Open Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte, ByVal pRecvFunc As RecvCallback, ByVal pErrorFunc As ErrorCallback) As UInteger
   Public Declare Function RPiGP60Close Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte) As UInteger
   ''' <summary>
   ''' GP60 calls address a target inside the device with SlaveAdrs and Channel in addition to the
   ''' MAC address.
   ''' </summary>
   Public Declare Function RPiGP60SetSetting Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte, ByVal SlaveAdrs As Byte, ByVal Channel As Byte, ByVal SettingData As GP60Setting) As UInteger
   Public Declare Function RPiGP60GetSetting Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte, ByVal SlaveAdrs As Byte, ByVal Channel As Byte, ByRef pSettingData As GP60Setting) As UInteger
   ''' <summary>
   ''' SendDataLength tells the library how many bytes to take from pSendData, and pWriteDataLength
   ''' receives the count the library reports back.
   ''' </summary>
   Public Declare Function RPiGP60Send Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte, ByVal SlaveAdrs As Byte, ByVal Channel As Byte, ByRef pSendData As Byte, ByVal SendDataLength As UInteger, ByRef pWriteDataLength As UInteger) As UInteger
   Public Declare Function RPiGP60FIFOReset Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte, ByVal SlaveAdrs As Byte, ByVal Channel As Byte) As UInteger

   ' RPiGP70 アプリケーションインタフェース
   Public Declare Function RPiGP70Open Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte, ByVal pRecvFunc As RecvCallback, ByVal pErrorFunc As ErrorCallback) As UInteger
   Public Declare Function RPiGP70Close Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte) As UInteger
   ''' <summary>
   ''' The GP70 calls mirror GP60 one for one but take GP70Setting, so each device group keeps its
   ''' own settings type.
   ''' </summary>
   Public Declare Function RPiGP70SetSetting Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte, ByVal SlaveAdrs As Byte, ByVal Channel As Byte, ByVal SettingData As GP70Setting) As UInteger
   Public Declare Function RPiGP70GetSetting Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte, ByVal SlaveAdrs As Byte, ByVal Channel As Byte, ByRef pSettingData As GP70Setting) As UInteger
   Public Declare Function RPiGP70Send Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte, ByVal SlaveAdrs As Byte, ByVal Channel As Byte, ByRef pSendData As Byte, ByVal SendDataLength As UInteger, ByRef pWriteDataLength As UInteger) As UInteger
   Public Declare Function RPiGP70FIFOReset Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte, ByVal SlaveAdrs As Byte, ByVal Channel As Byte) As UInteger

   ' RPiGP90 アプリケーションインタフェース
   Public Declare Function RPiGP90Open Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte, ByVal pErrorFunc As ErrorCallback) As UInteger
   Public Declare Function RPiGP90Close Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte) As UInteger
   ''' <summary>
   ''' The PWM and pulse settings go by value, while GetStatus returns a single UInt16 for the given
   ''' SlaveAdrs.
   ''' </summary>
   Public Declare Function RPiGP90PWMSetting Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte, ByVal SlaveAdrs As Byte, ByVal SettingData As GP90Setting) As UInteger
   Public Declare Function RPiGP90PWMPulseSetting Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte, ByVal SlaveAdrs As Byte, ByVal SettingData As GP90PulseSetting) As UInteger
   Public Declare Function RPiGP90GetStatus Lib "RSSG2000.dll" (ByVal hCom As UInteger, ByRef pMacAdrs As Byte, ByVal SlaveAdrs As Byte, ByRef pwData As UInt16) As UInteger


   ' コールバック関数ポインタ
   Public Delegate Sub RegistCallback(ByRef pData As Byte)
   ''' <summary>
   ''' Every callback shape takes one ByRef Byte, which the native side supplies as a pointer. The
   ''' shapes differ only by type, so each Open parameter accepts only its matching delegate.
   ''' </summary>
   Public Delegate Sub TriggerCallback(ByRef pData As Byte)
   Public Delegate Sub TimerDataCallback(ByRef pData As Byte)
   Public Delegate Sub AlarmCallback(ByRef pData As Byte)
   Public Delegate Sub ErrorCallback(ByRef pData As Byte)
   Public Delegate Sub RecvCallback(ByRef pData As Byte)

   ' ----------------------------------------------------------------------
   ' RsUshortData 定義
   <StructLayout(LayoutKind.Sequential)> _
   Public Structure RsUshortData
      ''' <summary>
      ''' Sequential layout with eight UInt16 fields and no gaps gives exactly 16 bytes, which is
      ''' why the GP40 threshold offsets advance by 16.
      ''' </summary>
      Public Ushortcode_0 As UInt16
      Public Ushortcode_1 As UInt16
      Public Ushortcode_2 As UInt16
      Public Ushortcode_3 As UInt16
      Public Ushortcode_4 As UInt16
      Public Ushortcode_5 As UInt16
      Public Ushortcode_6 As UInt16
      Public Ushortcode_7 As UInt16
   End Structure

   ' ----------------------------------------------------------------------
   ' GP40Setting 定義
   <StructLayout(LayoutKind.Explicit, Size:=42)> _
   Public Structure GP40Setting
      ''' <summary>
      ''' Explicit offsets pack the header with no alignment padding. Four bytes plus SampTime at
      ''' offset 2 fill 0 to 5, and then the 4-byte ChannelRange fills 6 to 9, so the thresholds
      ''' start at 10 and the total is 10 + 16 + 16 = 42, the declared Size.
      ''' </summary>
      <FieldOffset(0)> _
      Public ChannelEnable As Byte
      <FieldOffset(1)> _
      Public AlarmEnable As Byte
      <FieldOffset(2)> _
      Public SampTime As UInt16
      <FieldOffset(4)> _
      Public Trigger As Byte
      <FieldOffset(5)> _
      Public Reserved As Byte
      ''' <summary>
      ''' ChannelRange sits at offset 6 rather than the 8 that natural 4-byte alignment would
      ''' choose, so it must stay explicitly placed.
      ''' </summary>
      <FieldOffset(6)> _
      Public ChannelRange As UInt32
      ''' <summary>
      ''' The upper thresholds occupy bytes 10 to 25 and the lower thresholds bytes 26 to 41.
      ''' </summary>
      <FieldOffset(10)> _
      Public ChUpperThreshold As RsUshortData
      <FieldOffset(26)> _
      Public ChLowerThreshold As RsUshortData
   End Structure

   ' ----------------------------------------------------------------------
   ' 定義 GP60Setting
   ' 定義 GP70Setting
   <StructLayout(LayoutKind.Explicit, Size:=6)> _
   Public Structure GP60Setting
      ''' <summary>
      ''' Five one-byte line settings fill offsets 0 to 4 and Reserved1 fills offset 5, which places
      ''' the UInt16 Latency at offset 6.
      ''' </summary>
      <FieldOffset(0)> _
      Public BaudRate As Byte
      <FieldOffset(1)> _
      Public DataBit As Byte
      <FieldOffset(2)> _
      Public Parity As Byte
      <FieldOffset(3)> _
      Public StopBit As Byte
      <FieldOffset(4)> _
      Public Flow As Byte
      <FieldOffset(5)> _
      Public Reserved1 As Byte
      <FieldOffset(6)> _
      Public Latency As UInt16
   End Structure

   ''' <summary>
   ''' This uses the same offsets as GP60Setting, field for field, so the two layouts must be
   ''' changed together.
   ''' </summary>
   <StructLayout(LayoutKind.Explicit, Size:=6)> _
  Public Structure GP70Setting
      <FieldOffset(0)> _
      Public BaudRate As Byte
      <FieldOffset(1)> _
      Public DataBit As Byte
      <FieldOffset(2)> _
      Public Parity As Byte
      <FieldOffset(3)> _
      Public StopBit As Byte
      <FieldOffset(4)> _
      Public Flow As Byte
      <FieldOffset(5)> _
      Public Reserved1 As Byte
      <FieldOffset(6)> _
      Public Latency As UInt16
   End Structure

   ' ----------------------------------------------------------------------
   ' GP90PulseSetting 定義 ＰＷＭパルス設定
   <StructLayout(LayoutKind.Explicit, Size:=9)> _
Public Structure GP90PulseSetting

       ''' <summary>
       ''' Channel takes one byte and the four UInt16 fields follow at the odd offsets 1, 3, 5 and
       ''' 7, giving 1 + 4 × 2 = 9 bytes, the declared Size.
       ''' </summary>
       <FieldOffset(0)> _
   Public Channel As Byte
       <FieldOffset(1)> _
   Public Mode As UInt16
       <FieldOffset(3)> _
   Public CompA As UInt16
       <FieldOffset(5)> _
   Public CompB As UInt16
       <FieldOffset(7)> _
       Public CompC As UInt16

   End Structure

   ' GP90Setting 定義 ＰＷＭ設定
   <StructLayout(LayoutKind.Explicit, Size:=8)> _
Public Structure GP90Setting
       ''' <summary>
       ''' The fields are packed in order as 1 + 2 + 1 + 2 + 1 + 1 bytes, so the UInt16 counts fall
       ''' at offsets 1 and 4 and PreScale lands on the last byte at offset 7, for a Size of 8.
       ''' </summary>
       <FieldOffset(0)> _
   Public PWMNo As Byte
       <FieldOffset(1)> _
    Public PWM_OnCount As UInt16
       <FieldOffset(3)> _
      Public FULL_ON As Byte
       <FieldOffset(4)> _
    Public PWM_OffCount As UInt16
       <FieldOffset(6)> _
       Public FULL_OFF As Byte
       <FieldOffset(7)> _
       Public PreScale As Byte
   End Structure
' ----------------------------------------------------------------------

End Module
End Namespace
