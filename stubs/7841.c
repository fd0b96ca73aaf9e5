/* Stand-in for the two-port CAN card and its driver 7841.dll, as src/Pci7841.vb declares it:
   cards 0 to 3, both ports of a card on one bus, SJA1000 PeliCAN registers, eventfds for events. */
#include <stdint.h>
#include <string.h>
#include <sys/eventfd.h>
#include <time.h>
#include <unistd.h>

typedef struct { int id; uint8_t rtr, len, data[8]; int time; uint8_t reserved; } CAN_PACKET;
typedef struct { short mode; int accCode, accMask; short baudrate; uint8_t brp, tseg1, tseg2, sjw, sam; } PORT_STRUCT;

enum { STATUS = 2, INT = 3, ALC = 11, ECC = 12, EWL = 13, RXERR = 14, TXERR = 15, QUEUE = 64 };

typedef struct {
    int open, configured, receive, rxEvent, events[8], leds[8], head, count;
    uint8_t reg[128];
    PORT_STRUCT config;
    CAN_PACKET queue[QUEUE];
} PORT;

static PORT ports[8];

static PORT *port(int handle)
{
    return handle >= 0 && handle < 8 && ports[handle].open ? &ports[handle] : NULL;
}

/* Declares p, the open port of handle, or returns fail. */
#define OPEN_PORT(fail) PORT *p = port(handle); if (!p) return fail

static void signal_event(int fd) { uint64_t one = 1; if (fd >= 0) write(fd, &one, 8); }

static void interrupt(PORT *p, int bit)
{
    p->reg[INT] |= 1 << bit;
    signal_event(p->events[bit]);
}

short GetDriverVersion(void) { return 100; }

int CanOpenDriver(int card, int port)
{
    if (card < 0 || card > 3 || port < 0 || port > 1 || ports[card * 2 + port].open) return -1;
    PORT *p = &ports[card * 2 + port];
    memset(p, 0, sizeof *p);
    memset(p->events, 0xff, sizeof p->events);
    p->open = p->receive = 1;
    p->rxEvent = eventfd(0, EFD_NONBLOCK);
    p->reg[STATUS] = 4;
    p->reg[EWL] = 96;
    return card * 2 + port;
}

int CanCloseDriver(int handle) { OPEN_PORT(-1); close(p->rxEvent); p->open = 0; return 0; }
int CanConfigPort(int handle, PORT_STRUCT *c) { OPEN_PORT(-1); p->config = *c; p->configured = 1; return 0; }
int CanGetPortConfig(int handle, PORT_STRUCT *c) { OPEN_PORT(-1); *c = p->config; return 0; }
int CanGetPortStatus(int handle, uint8_t *status) { OPEN_PORT(-1); *status = p->reg[STATUS]; return 0; }
int CanEnableReceive(int handle) { OPEN_PORT(-1); p->receive = 1; return 0; }
int CanDisableReceive(int handle) { OPEN_PORT(-1); p->receive = 0; return 0; }
int CanGetRcvCnt(int handle) { OPEN_PORT(-1); return p->count; }
void CanGetReceiveEvent(int handle, intptr_t *event) { OPEN_PORT(); *event = p->rxEvent; }

int CanDetectBaudrate(int handle, int miliSecs)
{
    OPEN_PORT(-1);
    PORT *other = port(handle ^ 1);
    if (other && other->configured) return other->config.baudrate;
    usleep(miliSecs * 1000);
    return -4;
}

int CanInstallEvent(int handle, short index, intptr_t event)
{
    OPEN_PORT(-1);
    p->events[index & 7] = event;
    return 0;
}

int CanGetLedStatus(int handle, int index) { OPEN_PORT(-1); return p->leds[index & 7]; }
void CanSetLedStatus(int handle, int index, int mode) { OPEN_PORT(); p->leds[index & 7] = mode; }

int CanSendMsg(int handle, CAN_PACKET *packet)
{
    OPEN_PORT(-1);
    PORT *other = port(handle ^ 1);
    if (!(p->reg[STATUS] & 4) || !other || !other->receive) {
        p->reg[STATUS] &= ~4;
        if (p->reg[TXERR] < 248) p->reg[TXERR] += 8;
        return -2;
    }
    if (other->count == QUEUE) {
        other->reg[STATUS] |= 2;
        interrupt(other, 3);
    } else {
        struct timespec now;
        CAN_PACKET *in = &other->queue[(other->head + other->count++) % QUEUE];
        int n = packet->len < 8 ? packet->len : 8;
        clock_gettime(CLOCK_MONOTONIC, &now);
        *in = *packet;
        memset(in->data + n, 0, 8 - n);
        in->time = now.tv_sec * 1000 + now.tv_nsec / 1000000;
        other->reg[STATUS] |= 1;
        interrupt(other, 0);
        signal_event(other->rxEvent);
    }
    interrupt(p, 1);
    return 0;
}

void CanClearRxBuffer(int handle)
{
    OPEN_PORT();
    p->count = 0;
    p->reg[STATUS] &= ~1;
    p->reg[INT] &= ~1;
}

int CanRcvMsg(int handle, CAN_PACKET *packet)
{
    OPEN_PORT(-1);
    if (!p->count) return -3;
    *packet = p->queue[p->head];
    p->head = (p->head + 1) % QUEUE;
    if (!--p->count) CanClearRxBuffer(handle);
    return 0;
}

void CanClearOverrun(int handle) { OPEN_PORT(); p->reg[STATUS] &= ~2; p->reg[INT] &= ~8; }
void CanClearTxBuffer(int handle) { OPEN_PORT(); p->reg[STATUS] |= 4; }

uint8_t c_7841_Read(int handle, short offset) { OPEN_PORT(255); return p->reg[offset & 127]; }
void c_7841_Write(int handle, short offset, uint8_t data) { OPEN_PORT(); p->reg[offset & 127] = data; }

uint8_t CanGetIntStatusReg(int handle) { return c_7841_Read(handle, INT); }
uint8_t CanGetArbitrationLostBit(int handle) { return c_7841_Read(handle, ALC); }
uint8_t CanGetErrorCode(int handle) { return c_7841_Read(handle, ECC); }
uint8_t CanGetErrorWarningLimit(int handle) { return c_7841_Read(handle, EWL); }
uint8_t CanGetRxErrorCount(int handle) { return c_7841_Read(handle, RXERR); }
uint8_t CanGetTxErrorCount(int handle) { return c_7841_Read(handle, TXERR); }
uint8_t CanSetErrorWarningLimit(int handle, uint8_t limit) { OPEN_PORT(255); p->reg[EWL] = limit; return 0; }
uint8_t CanSetTxErrorCount(int handle, uint8_t value) { OPEN_PORT(255); p->reg[TXERR] = value; return 0; }
