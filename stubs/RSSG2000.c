/*
 * Stand-in for the RSSG2000 device library (the gateway's native driver), which this machine lacks.
 * It is not the real driver: it simulates one gateway and the nodes that join it, so that the
 * C# (src/RSSG2000) and VB (src/RSSG2010/RSSG2000Lib.vb) declarations can be called for real.
 *
 * Conventions:
 * - Every call returns 0 on success and a nonzero code on failure, but RSSG2000Open (a nonzero
 *   handle, 0 when it fails) and RSSG2000GetCount (the count). A bool arrives as a 4-byte int.
 * - A node's MAC address is 8 bytes.
 * - Each callback gets a pointer to a 64-byte event block: bytes 0-7 the node's MAC, then the
 *   event's data. RSSG2000Get...Data copy the latest block of that kind into a 64-byte buffer.
 * - An 8-byte struct passed by value (GP60Setting, GP70Setting, GP90Setting) arrives under Mono
 *   as one 64-bit integer; the 9-byte GP90PulseSetting and the 42-byte GP40Setting arrive as
 *   packed structs by value.
 * - RSSG2000Start makes the nodes listed in the environment variable RSSG2000_NODES
 *   (comma-separated, 16 hex digits each) join the gateway.
 * - Callbacks are made on the caller's thread, before the call returns.
 */
#include <stddef.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>


enum { OK, E_HANDLE, E_NODE, E_EXISTS, E_FULL, E_NOT_OPEN, E_NO_SETTING, E_RANGE };
enum { BLOCK = 64, MAX_NODES = 255, MAX_SLOTS = 64 };
enum { GP60, GP70, GP90_PWM, GP90_PULSE };

typedef void (*callback)(uint8_t *pData);

typedef struct __attribute__((packed)) {
    uint8_t ChannelEnable, AlarmEnable;
    uint16_t SampTime;
    uint8_t Trigger, Reserved;
    uint32_t ChannelRange;
    uint16_t ChUpperThreshold[8], ChLowerThreshold[8];
} GP40Setting;

typedef struct __attribute__((packed)) {
    uint8_t PWMNo;
    uint16_t PWM_OnCount;
    uint8_t FULL_ON;
    uint16_t PWM_OffCount;
    uint8_t FULL_OFF, PreScale;
} GP90Setting;

typedef struct __attribute__((packed)) {
    uint8_t Channel;
    uint16_t Mode, CompA, CompB, CompC;
} GP90PulseSetting;

/* A setting kept per (kind, slave address, channel or PWM number). */
typedef struct { uint8_t kind, slave, channel; uint8_t data[9]; } slot;

typedef struct { int open; callback data, alarm, error; } board;

typedef struct {
    uint8_t mac[8];
    board gp10, gp40, gp60, gp70, gp90;
    uint8_t gp10_out, gp10_strobe, gp10_trigger, gp10_trigger_mask;
    GP40Setting gp40_setting;
    uint8_t gp40_latch;
    slot slots[MAX_SLOTS];
    int slot_count;
} node;

static uint32_t handle, last_handle;
static int max_nodes, node_count;
static callback regist;
static node nodes[MAX_NODES];
static uint8_t regist_data[BLOCK], trigger_data[BLOCK], timer_data[BLOCK], alarm_data[BLOCK],
    recv_data[BLOCK], error_data[BLOCK];

static node *find(uint32_t hCom, const uint8_t *mac)
{
    if (!handle || hCom != handle || !mac)
        return NULL;
    for (int i = 0; i < node_count; i++)
        if (!memcmp(nodes[i].mac, mac, 8))
            return &nodes[i];
    return NULL;
}

/* Fails with E_HANDLE for a wrong handle, E_NODE for a node not in the table. */
static uint32_t lookup(uint32_t hCom, const uint8_t *mac, node **n)
{
    *n = find(hCom, mac);
    return *n ? OK : (hCom && hCom == handle) ? E_NODE : E_HANDLE;
}

static void fire(callback cb, uint8_t *block, const uint8_t *mac, const void *data, size_t length)
{
    memset(block, 0, BLOCK);
    memcpy(block, mac, 8);
    if (length)
        memcpy(block + 8, data, length);
    if (cb)
        cb(block);
}

static uint32_t fail(node *n, board *b, uint32_t code)
{
    uint8_t c = (uint8_t)code;
    fire(b->error, error_data, n->mac, &c, 1);
    return code;
}

static slot *find_slot(node *n, int kind, uint8_t slave, uint8_t channel, int create)
{
    for (int i = 0; i < n->slot_count; i++)
        if (n->slots[i].kind == kind && n->slots[i].slave == slave && n->slots[i].channel == channel)
            return &n->slots[i];
    if (!create || n->slot_count == MAX_SLOTS)
        return NULL;
    slot *s = &n->slots[n->slot_count++];
    memset(s, 0, sizeof *s);
    s->kind = kind, s->slave = slave, s->channel = channel;
    return s;
}

static uint32_t add_node(const uint8_t *mac)
{
    if (find(handle, mac))
        return E_EXISTS;
    if (node_count >= max_nodes)
        return E_FULL;
    node *n = &nodes[node_count++];
    memset(n, 0, sizeof *n);
    memcpy(n->mac, mac, 8);
    fire(regist, regist_data, mac, NULL, 0);
    return OK;
}

/* ---- Gateway ---- */

uint32_t RSSG2000Open(uint8_t ComNo, uint8_t bChannel, uint8_t MaxSG2000Count, callback pRegistFunc)
{
    (void)ComNo, (void)bChannel;
    if (handle)
        return 0;
    handle = ++last_handle;
    max_nodes = MaxSG2000Count;
    regist = pRegistFunc;
    node_count = 0;
    return handle;
}

uint32_t RSSG2000Close(uint32_t hCom)
{
    if (!handle || hCom != handle)
        return E_HANDLE;
    handle = 0;
    node_count = 0;
    regist = NULL;
    return OK;
}

uint32_t RSSG2000Start(uint32_t hCom)
{
    if (!handle || hCom != handle)
        return E_HANDLE;
    const char *list = getenv("RSSG2000_NODES");
    while (list && *list) {
        uint8_t mac[8];
        char digits[3] = { 0 };
        int i = 0;
        for (; i < 8 && list[2 * i] && list[2 * i + 1]; i++) {
            memcpy(digits, list + 2 * i, 2);
            mac[i] = (uint8_t)strtoul(digits, NULL, 16);
        }
        if (i == 8)
            add_node(mac);
        list = strchr(list, ',');
        list = list ? list + 1 : NULL;
    }
    return OK;
}

uint32_t RSSG2000Stop(uint32_t hCom)
{
    if (!handle || hCom != handle)
        return E_HANDLE;
    return OK;
}

uint32_t RSSG2000Reset(uint32_t hCom)
{
    if (!handle || hCom != handle)
        return E_HANDLE;
    node_count = 0;
    return OK;
}

/* Finds the node pMacAdrs names as n, or returns the failure. */
#define NODE \
    node *n; \
    uint32_t r = lookup(hCom, pMacAdrs, &n); \
    if (r) return r;

/* ---- Node table ---- */

uint32_t RSSG2000RegistMacAdrs(uint32_t hCom, const uint8_t *pMacAdrs)
{
    if (!handle || hCom != handle || !pMacAdrs)
        return E_HANDLE;
    return add_node(pMacAdrs);
}

uint32_t RSSG2000DeleteMacAdrs(uint32_t hCom, const uint8_t *pMacAdrs)
{
    NODE
    memmove(n, n + 1, (size_t)(&nodes[--node_count] - n) * sizeof *n);
    return OK;
}

uint32_t RSSG2000GetCount(uint32_t hCom)
{
    return handle && hCom == handle ? (uint32_t)node_count : 0;
}

uint32_t RSSG2000GetMacAdrs(uint32_t hCom, uint8_t *pMacAdrs)
{
    if (!handle || hCom != handle)
        return E_HANDLE;
    for (int i = 0; i < node_count; i++)
        memcpy(pMacAdrs + 8 * i, nodes[i].mac, 8);
    return OK;
}

/* ---- Node status: readings derived from the MAC ---- */

uint32_t RSSG2000GetVersion(uint32_t hCom, const uint8_t *pMacAdrs, uint8_t *pVersion)
{
    NODE
    pVersion[0] = (uint8_t)('1' + n->mac[7] % 9);
    pVersion[1] = '.';
    pVersion[2] = (uint8_t)('0' + n->mac[6] % 10);
    pVersion[3] = (uint8_t)('0' + n->mac[7] % 10);
    return OK;
}

uint32_t RSSG2000GetRSSI(uint32_t hCom, const uint8_t *pMacAdrs, int8_t *pRSSI)
{
    NODE
    int sum = 0;
    for (int i = 0; i < 8; i++)
        sum += n->mac[i];
    *pRSSI = (int8_t)(-30 - sum % 60);
    return OK;
}

uint32_t RSSG2000GetTemp(uint32_t hCom, const uint8_t *pMacAdrs, double *pTemp, double *pHumidity)
{
    NODE
    *pTemp = 15.0 + n->mac[7] % 200 / 10.0;
    *pHumidity = 30.5 + n->mac[6] % 50;
    return OK;
}

uint32_t RSSG2000SendRecv(uint32_t hCom, uint32_t *pStatus, const uint8_t *pMacAdrs, const uint8_t *pSendData,
                              uint32_t SendDataLength, uint8_t *pRecvData, uint32_t RecvDataLength, int32_t Notify)
{
    (void)Notify;
    NODE
    uint32_t count = SendDataLength < RecvDataLength ? SendDataLength : RecvDataLength;
    memcpy(pRecvData, pSendData, count);
    *pStatus = count;
    return OK;
}

/* ---- Latest event blocks ---- */

#define GETTER(name, block) \
    uint32_t name(uint8_t *pData) { memcpy(pData, block, BLOCK); return OK; }
GETTER(RSSG2000GetRegistData, regist_data)
GETTER(RSSG2000GetTriggerData, trigger_data)
GETTER(RSSG2000GetTimerData, timer_data)
GETTER(RSSG2000GetAlarmData, alarm_data)
GETTER(RSSG2000GetRecvData, recv_data)
GETTER(RSSG2000GetErrorData, error_data)

/* Finds the node and checks that the board was opened on it. */
static uint32_t board_of(uint32_t hCom, const uint8_t *mac, size_t offset, node **n, board **b)
{
    uint32_t r = lookup(hCom, mac, n);
    if (r)
        return r;
    *b = (board *)((char *)*n + offset);
    return (*b)->open ? OK : E_NOT_OPEN;
}

static uint32_t board_open(uint32_t hCom, const uint8_t *mac, size_t offset, callback data, callback alarm, callback error)
{
    node *n;
    uint32_t r = lookup(hCom, mac, &n);
    if (!r)
        *(board *)((char *)n + offset) = (board){ 1, data, alarm, error };
    return r;
}

static uint32_t board_close(uint32_t hCom, const uint8_t *mac, size_t offset)
{
    node *n;
    board *b;
    uint32_t r = board_of(hCom, mac, offset, &n, &b);
    if (!r)
        memset(b, 0, sizeof *b);
    return r;
}

#define BOARD(field) \
    node *n; board *b; \
    uint32_t r = board_of(hCom, pMacAdrs, offsetof(node, field), &n, &b); \
    if (r) return r;

/* ---- GP10 digital I/O: outputs wired back to inputs ---- */

uint32_t RPiGP10Open(uint32_t hCom, const uint8_t *pMacAdrs, callback pTriggerFunc, callback pErrorFunc)
{
    return board_open(hCom, pMacAdrs, offsetof(node, gp10), pTriggerFunc, NULL, pErrorFunc);
}

uint32_t RPiGP10Close(uint32_t hCom, const uint8_t *pMacAdrs)
{
    return board_close(hCom, pMacAdrs, offsetof(node, gp10));
}

uint32_t RPiGP10OutPort(uint32_t hCom, const uint8_t *pMacAdrs, uint8_t bData, uint8_t bMask, uint8_t bStrobe)
{
    (void)bStrobe;
    BOARD(gp10)
    uint8_t in = (uint8_t)((n->gp10_out & ~bMask) | (bData & bMask));
    uint8_t changed = (uint8_t)(in ^ n->gp10_out);
    n->gp10_out = in;
    if (n->gp10_trigger && (changed & n->gp10_trigger_mask))
        fire(b->data, trigger_data, n->mac, &in, 1);
    return OK;
}

uint32_t RPiGP10InPort(uint32_t hCom, const uint8_t *pMacAdrs, uint8_t *pData)
{
    BOARD(gp10)
    *pData = n->gp10_out;
    return OK;
}

uint32_t RPiGP10StrobeSetting(uint32_t hCom, const uint8_t *pMacAdrs, int32_t Logic, uint32_t wPulse)
{
    (void)Logic, (void)wPulse;
    BOARD(gp10)
    n->gp10_strobe = 1;
    return OK;
}

uint32_t RPiGP10StrobeOutput(uint32_t hCom, const uint8_t *pMacAdrs)
{
    BOARD(gp10)
    return n->gp10_strobe ? OK : fail(n, b, E_NO_SETTING);
}

uint32_t RPiGP10Trigger(uint32_t hCom, const uint8_t *pMacAdrs, int32_t Enable, uint8_t bOutData, uint8_t bMask)
{
    (void)bOutData;
    BOARD(gp10)
    n->gp10_trigger = Enable != 0;
    n->gp10_trigger_mask = bMask;
    return OK;
}

uint32_t RPiGP10TriggerChatter(uint32_t hCom, const uint8_t *pMacAdrs, int32_t Enable, uint8_t bOutData,
                                   uint8_t bMask, uint16_t wChattering)
{
    (void)wChattering;
    return RPiGP10Trigger(hCom, pMacAdrs, Enable, bOutData, bMask);
}

/* ---- GP40 A/D: an enabled channel reads a fixed level of its own ---- */

uint32_t RPiGP40Open(uint32_t hCom, const uint8_t *pMacAdrs, callback pTimerDataFunc, callback pAlarmFunc,
                         callback pErrorFunc)
{
    return board_open(hCom, pMacAdrs, offsetof(node, gp40), pTimerDataFunc, pAlarmFunc, pErrorFunc);
}

uint32_t RPiGP40Close(uint32_t hCom, const uint8_t *pMacAdrs)
{
    return board_close(hCom, pMacAdrs, offsetof(node, gp40));
}

uint32_t RPiGP40SetSetting(uint32_t hCom, const uint8_t *pMacAdrs, GP40Setting SettingData)
{
    BOARD(gp40)
    n->gp40_setting = SettingData;
    return OK;
}

uint32_t RPiGP40GetSetting(uint32_t hCom, const uint8_t *pMacAdrs, GP40Setting *pSettingData)
{
    BOARD(gp40)
    memcpy(pSettingData, &n->gp40_setting, sizeof n->gp40_setting);
    return OK;
}

static void gp40_read(node *n, uint16_t ch[8])
{
    GP40Setting *s = &n->gp40_setting;
    uint8_t alarm = 0;
    for (int i = 0; i < 8; i++) {
        ch[i] = (s->ChannelEnable >> i & 1) ? (uint16_t)(0x1000 * (i + 1)) : 0;
        if ((s->AlarmEnable >> i & 1) && (ch[i] > s->ChUpperThreshold[i] || ch[i] < s->ChLowerThreshold[i]))
            alarm |= (uint8_t)(1 << i);
    }
    if (alarm)
        fire(n->gp40.alarm, alarm_data, n->mac, &alarm, 1);
}

uint32_t RPiGP40OneShot(uint32_t hCom, const uint8_t *pMacAdrs, uint16_t *pChData)
{
    BOARD(gp40)
    uint16_t ch[8];
    gp40_read(n, ch);
    memcpy(pChData, ch, sizeof ch);
    return OK;
}

uint32_t RPiGP40TimerData(uint32_t hCom, const uint8_t *pMacAdrs, uint8_t bStart, uint8_t bTime)
{
    (void)bTime;
    BOARD(gp40)
    if (bStart) {
        uint16_t ch[8];
        gp40_read(n, ch);
        fire(b->data, timer_data, n->mac, ch, sizeof ch);
    }
    return OK;
}

uint32_t RPiGP40OutPort(uint32_t hCom, const uint8_t *pMacAdrs, uint8_t bData)
{
    BOARD(gp40)
    n->gp40_latch = bData;
    return OK;
}

uint32_t RPiGP40InPort(uint32_t hCom, const uint8_t *pMacAdrs, uint8_t *pData)
{
    BOARD(gp40)
    *pData = n->gp40_latch;
    return OK;
}

/* ---- GP60 RS-232C and GP70 RS-485: TX wired to RX ---- */

static uint32_t serial_set(node *n, int kind, uint8_t slave, uint8_t channel, uint64_t setting)
{
    slot *s = find_slot(n, kind, slave, channel, 1);
    if (!s)
        return E_FULL;
    memcpy(s->data, &setting, 8);
    return OK;
}

static uint32_t serial_get(node *n, int kind, uint8_t slave, uint8_t channel, void *pSettingData)
{
    slot *s = find_slot(n, kind, slave, channel, 0);
    if (!s)
        return E_NO_SETTING;
    memcpy(pSettingData, s->data, 8);
    return OK;
}

static uint32_t serial_send(node *n, board *b, int kind, uint8_t slave, uint8_t channel, const uint8_t *pSendData,
                            uint32_t SendDataLength, uint32_t *pWriteDataLength)
{
    if (!find_slot(n, kind, slave, channel, 0))
        return fail(n, b, E_NO_SETTING);
    uint8_t data[BLOCK - 8] = { slave, channel };
    uint32_t length = SendDataLength < BLOCK - 11 ? SendDataLength : BLOCK - 11;
    data[2] = (uint8_t)length;
    memcpy(data + 3, pSendData, length);
    *pWriteDataLength = SendDataLength;
    fire(b->data, recv_data, n->mac, data, sizeof data);
    return OK;
}

#define SERIAL(GP, field, kind) \
uint32_t RPi##GP##Open(uint32_t hCom, const uint8_t *pMacAdrs, callback pRecvFunc, callback pErrorFunc) \
{ return board_open(hCom, pMacAdrs, offsetof(node, field), pRecvFunc, NULL, pErrorFunc); } \
uint32_t RPi##GP##Close(uint32_t hCom, const uint8_t *pMacAdrs) \
{ return board_close(hCom, pMacAdrs, offsetof(node, field)); } \
uint32_t RPi##GP##SetSetting(uint32_t hCom, const uint8_t *pMacAdrs, uint8_t SlaveAdrs, uint8_t Channel, \
                                 uint64_t SettingData) \
{ BOARD(field) return serial_set(n, kind, SlaveAdrs, Channel, SettingData); } \
uint32_t RPi##GP##GetSetting(uint32_t hCom, const uint8_t *pMacAdrs, uint8_t SlaveAdrs, uint8_t Channel, \
                                 void *pSettingData) \
{ BOARD(field) return serial_get(n, kind, SlaveAdrs, Channel, pSettingData); } \
uint32_t RPi##GP##Send(uint32_t hCom, const uint8_t *pMacAdrs, uint8_t SlaveAdrs, uint8_t Channel, \
                           const uint8_t *pSendData, uint32_t SendDataLength, uint32_t *pWriteDataLength) \
{ BOARD(field) return serial_send(n, b, kind, SlaveAdrs, Channel, pSendData, SendDataLength, pWriteDataLength); } \
uint32_t RPi##GP##FIFOReset(uint32_t hCom, const uint8_t *pMacAdrs, uint8_t SlaveAdrs, uint8_t Channel) \
{ (void)SlaveAdrs, (void)Channel; BOARD(field) memset(recv_data, 0, BLOCK); return OK; }

SERIAL(GP60, gp60, GP60)
SERIAL(GP70, gp70, GP70)

/* ---- GP90 PWM: 16 outputs per slave ---- */

uint32_t RPiGP90Open(uint32_t hCom, const uint8_t *pMacAdrs, callback pErrorFunc)
{
    return board_open(hCom, pMacAdrs, offsetof(node, gp90), NULL, NULL, pErrorFunc);
}

uint32_t RPiGP90Close(uint32_t hCom, const uint8_t *pMacAdrs)
{
    return board_close(hCom, pMacAdrs, offsetof(node, gp90));
}

uint32_t RPiGP90PWMSetting(uint32_t hCom, const uint8_t *pMacAdrs, uint8_t SlaveAdrs, uint64_t SettingData)
{
    BOARD(gp90)
    GP90Setting s;
    memcpy(&s, &SettingData, sizeof s);
    if (s.PWMNo > 15)
        return fail(n, b, E_RANGE);
    slot *k = find_slot(n, GP90_PWM, SlaveAdrs, s.PWMNo, 1);
    if (!k)
        return E_FULL;
    memcpy(k->data, &s, sizeof s);
    return OK;
}

uint32_t RPiGP90PWMPulseSetting(uint32_t hCom, const uint8_t *pMacAdrs, uint8_t SlaveAdrs,
                                    GP90PulseSetting SettingData)
{
    BOARD(gp90)
    if (SettingData.Channel > 15)
        return fail(n, b, E_RANGE);
    slot *k = find_slot(n, GP90_PULSE, SlaveAdrs, SettingData.Channel, 1);
    if (!k)
        return E_FULL;
    memcpy(k->data, &SettingData, sizeof SettingData);
    return OK;
}

uint32_t RPiGP90GetStatus(uint32_t hCom, const uint8_t *pMacAdrs, uint8_t SlaveAdrs, uint16_t *pwData)
{
    BOARD(gp90)
    uint16_t status = 0;
    for (int i = 0; i < n->slot_count; i++) {
        slot *k = &n->slots[i];
        if (k->slave != SlaveAdrs)
            continue;
        if (k->kind == GP90_PWM) {
            GP90Setting s;
            memcpy(&s, k->data, sizeof s);
            if ((s.PWM_OnCount || s.FULL_ON) && !s.FULL_OFF)
                status |= (uint16_t)(1 << k->channel);
        } else if (k->kind == GP90_PULSE) {
            GP90PulseSetting p;
            memcpy(&p, k->data, sizeof p);
            if (p.Mode)
                status |= (uint16_t)(1 << k->channel);
        }
    }
    *pwData = status;
    return OK;
}
