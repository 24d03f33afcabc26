/*
 * Stand-in for the CAN layer-2 driver and its CAN card, which no machine here has. Built by the
 * library's build into libcanL2.so and loaded by CANL2dotNET's DllImport("canL2").
 *
 * One virtual CAN bus in the process with the channels CAN-1 and CAN-2 (handles 1 and 2). A frame
 * sent on an open channel reaches every other open, started channel: in FIFO mode it is queued for
 * CANL2_read_ac, in object mode it fills the receive object of the same identifier.
 *
 * CANL2_read_ac returns 0 when nothing is queued, else the kind of the entry it hands out:
 *   1 data frame, 2 remote frame, 3 transmit acknowledgement of a frame the channel sent.
 * Codes: -2 channel already open, -3 unknown channel name, -4 handle not open,
 *        -5 bad object number, data length or FIFO size.
 * CANL2_define_object types: 0 receive object, 1 transmit object.
 * CANL2_read_rcv_data returns 1 when new data came since the last read, else 0.
 * CANL2_get_bus_state returns 0 (error active). Times are microseconds since the channel opened.
 * With CANL2_STUB_TRACE set in the environment every call prints its name and arguments on stderr;
 * CANL2_read_ac, which the event thread calls all the time, only when it hands out an entry.
 */
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

typedef struct { int hEvent; } L2CONFIG;
typedef struct { char ChannelName[32]; } CHDSNAPSHOT;
#pragma pack(push, 1)
typedef struct { unsigned char live_time; unsigned int is_led_on; } LED_SUBSTATE;
typedef struct { LED_SUBSTATE pattern[8]; } LED_FEATURE;
#pragma pack(pop)
typedef struct {
    unsigned int Ident;
    int DataLength, RecOverrun_flag, RCV_fifo_lost_msg;
    unsigned char RCV_data[8];
    int AckOverrun_flag, XMT_ack_fifo_lost_acks, XMT_rmt_fifo_lost_remotes, Bus_state, Error_state, Can;
    unsigned int Time;
} PARAM;

enum { DATA = 1, REMOTE = 2, ACK = 3 };
enum { ALREADY_OPEN = -2, UNKNOWN_NAME = -3, NOT_OPEN = -4, BAD_ARGUMENT = -5 };
enum { RECEIVE_OBJECT = 0 };
#define NUM_CHANNELS 2
#define FIFO_MAX 256
#define NUM_OBJECTS 32

typedef struct { int kind; PARAM param; } ENTRY;
typedef struct { unsigned int ident, time, rate, cycles; int type, len, fresh; unsigned char data[8]; } OBJECT;
typedef struct {
    int open, started, fifo_mode, ack, fifo_size, lost, head, count, objects;
    int chip[5], output_control, interface[10], fifo_enabled, error_frames, dyn_obj_buf, hEvent;
    unsigned int acceptance[4], directions, signals;
    struct timespec opened;
    L2CONFIG config;
    LED_FEATURE red, green;
    ENTRY fifo[FIFO_MAX];
    OBJECT object[NUM_OBJECTS + 1];
} CHANNEL;

static const char *names[NUM_CHANNELS] = { "CAN-1", "CAN-2" };
static CHANNEL channels[NUM_CHANNELS];
static const unsigned char no_data[8];
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

static void unlock(int *unused) { (void)unused; pthread_mutex_unlock(&lock); }
#define TRACE(...) if (getenv("CANL2_STUB_TRACE")) fprintf(stderr, __VA_ARGS__)
/* Holds the lock until the call returns. */
#define LOCK int locked __attribute__((cleanup(unlock))) = pthread_mutex_lock(&lock)
/* Starts a call on handle h: finds its channel c, or returns NOT_OPEN. */
#define CHANNEL_OF_H LOCK; CHANNEL *c = h >= 1 && h <= NUM_CHANNELS && channels[h - 1].open ? &channels[h - 1] : NULL; \
    if (!c) return NOT_OPEN
#define CALL(fmt, ...) TRACE("%s(%u" fmt ")\n", __func__, h, ##__VA_ARGS__); CHANNEL_OF_H
/* Finds object n of channel c for a data length len, or returns BAD_ARGUMENT. */
#define OBJECT_N(n, len) if (n < 1 || n > c->objects || len < 0 || len > 8) return BAD_ARGUMENT; OBJECT *o = &c->object[n]

static unsigned int now(CHANNEL *c)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return (unsigned int)((t.tv_sec - c->opened.tv_sec) * 1000000LL + (t.tv_nsec - c->opened.tv_nsec) / 1000);
}

static void queue(CHANNEL *c, int kind, unsigned int ident, int len, const unsigned char *data)
{
    if (c->count >= c->fifo_size) {
        c->lost++;
        return;
    }
    ENTRY *e = &c->fifo[(c->head + c->count++) % FIFO_MAX];
    memset(e, 0, sizeof *e);
    e->kind = kind;
    e->param.Ident = ident;
    e->param.DataLength = len;
    memcpy(e->param.RCV_data, data, len);
    e->param.Time = now(c);
}

static int transmit(CHANNEL *from, int kind, unsigned int ident, int len, const unsigned char *data)
{
    if (len < 0 || len > 8)
        return BAD_ARGUMENT;
    for (CHANNEL *to = channels; to < channels + NUM_CHANNELS; to++) {
        if (to == from || !to->open || !to->started)
            continue;
        if (to->fifo_mode)
            queue(to, kind, ident, len, data);
        else
            for (OBJECT *o = to->object + 1; o <= to->object + to->objects; o++)
                if (o->type == RECEIVE_OBJECT && o->ident == ident) {
                    o->len = len;
                    memcpy(o->data, data, len);
                    o->time = now(to);
                    o->fresh = 1;
                }
    }
    if (from->ack)
        queue(from, ACK, ident, len, data);
    return 0;
}

int INIL2_initialize_channel(unsigned int *handle, const char *name)
{
    TRACE("%s(%s)\n", __func__, name);
    LOCK;
    for (int i = 0; i < NUM_CHANNELS; i++) {
        if (strcmp(name, names[i]) != 0)
            continue;
        if (channels[i].open)
            return ALREADY_OPEN;
        memset(&channels[i], 0, sizeof channels[i]);
        channels[i].open = 1;
        channels[i].fifo_size = FIFO_MAX;
        clock_gettime(CLOCK_MONOTONIC, &channels[i].opened);
        *handle = i + 1;
        return 0;
    }
    return UNKNOWN_NAME;
}

int INIL2_close_channel(unsigned int h) { CALL(""); c->open = 0; return 0; }

int CANL2_get_all_CAN_channels_dot_net(unsigned int *count, CHDSNAPSHOT **snapshot)
{
    TRACE("%s(%u)\n", __func__, *count);
    for (unsigned int i = 0; i < *count && i < NUM_CHANNELS; i++)
        snprintf(snapshot[i]->ChannelName, sizeof snapshot[i]->ChannelName, "%s", names[i]);
    *count = NUM_CHANNELS;
    return 0;
}

/* Controller */
int CANL2_reset_chip(unsigned int h) { CALL(""); c->started = 0; return 0; }
int CANL2_start_chip(unsigned int h) { CALL(""); c->started = 1; return 0; }
int CANL2_reinitialize(unsigned int h) { CALL(""); return 0; }
int CANL2_enable_error_frame_detection(unsigned int h) { CALL(""); c->error_frames = 1; return 0; }
int CANL2_set_interrupt_event(unsigned int h, int hEvent) { CALL(", %d", hEvent); c->hEvent = hEvent; return 0; }
int CANL2_set_output_control(unsigned int h, int value) { CALL(", %d", value); c->output_control = value; return 0; }

int CANL2_initialize_chip(unsigned int h, int presc, int sjw, int tseg1, int tseg2, int sam)
{
    CALL(", %d, %d, %d, %d, %d", presc, sjw, tseg1, tseg2, sam);
    int chip[5] = { presc, sjw, tseg1, tseg2, sam };
    memcpy(c->chip, chip, sizeof chip);
    return 0;
}

int CANL2_set_acceptance(unsigned int h, unsigned int code_std, unsigned int mask_std, unsigned int code_xtd, unsigned int mask_xtd)
{
    CALL(", 0x%x, 0x%x, 0x%x, 0x%x", code_std, mask_std, code_xtd, mask_xtd);
    unsigned int acceptance[4] = { code_std, mask_std, code_xtd, mask_xtd };
    memcpy(c->acceptance, acceptance, sizeof acceptance);
    return 0;
}

/* FIFO mode */
int CANL2_initialize_fifo_mode(unsigned int h, L2CONFIG *config)
{
    CALL(", hEvent %d", config->hEvent);
    c->config = *config;
    c->fifo_mode = 1;
    return 0;
}

int CANL2_send_data(unsigned int h, unsigned int ident, int xtd, int len, const unsigned char *data)
{
    CALL(", 0x%x, %d, %d", ident, xtd, len);
    return transmit(c, DATA, ident, len, data);
}

int CANL2_send_remote(unsigned int h, unsigned int ident, int xtd, int len)
{
    CALL(", 0x%x, %d, %d", ident, xtd, len);
    return transmit(c, REMOTE, ident, len, no_data);
}

int CANL2_read_ac(unsigned int h, PARAM *param)
{
    CHANNEL_OF_H;
    if (c->count == 0)
        return 0;
    ENTRY *e = &c->fifo[c->head];
    c->head = (c->head + 1) % FIFO_MAX;
    c->count--;
    *param = e->param;
    param->RCV_fifo_lost_msg = c->lost;
    TRACE("%s(%u) = %d: 0x%x, %d\n", __func__, h, e->kind, param->Ident, param->DataLength);
    return e->kind;
}

int CANL2_enable_fifo_transmit_ack(unsigned int h) { CALL(""); c->ack = 1; return 0; }
int CANL2_read_rcv_fifo_level(unsigned int h) { CALL(""); return c->count; }
int CANL2_read_xmt_fifo_level(unsigned int h) { CALL(""); return 0; }
int CANL2_reset_rcv_fifo(unsigned int h) { CALL(""); c->head = c->count = 0; return 0; }
int CANL2_reset_xmt_fifo(unsigned int h) { CALL(""); return 0; }
int CANL2_reset_lost_msg_counter(unsigned int h) { CALL(""); c->lost = 0; return 0; }
int CANL2_enable_fifo(unsigned int h) { CALL(""); c->fifo_enabled = 1; return 0; }

int CANL2_set_rcv_fifo_size(unsigned int h, int size)
{
    CALL(", %d", size);
    if (size < 1 || size > FIFO_MAX)
        return BAD_ARGUMENT;
    c->fifo_size = size;
    return 0;
}

/* Object mode */
int CANL2_initialize_interface(unsigned int h, int a, int b, int d, int e, int f, int g, int i, int j, int k, int l)
{
    CALL(", %d, %d, %d, %d, %d, %d, %d, %d, %d, %d", a, b, d, e, f, g, i, j, k, l);
    int interface[10] = { a, b, d, e, f, g, i, j, k, l };
    memcpy(c->interface, interface, sizeof interface);
    c->fifo_mode = 0;
    return 0;
}

int CANL2_define_object(unsigned int h, unsigned int ident, int *number, int type, int rcv_int, int auto_remote, int xmt_ack)
{
    CALL(", 0x%x, %d, %d, %d, %d", ident, type, rcv_int, auto_remote, xmt_ack);
    if (c->objects == NUM_OBJECTS)
        return BAD_ARGUMENT;
    OBJECT *o = &c->object[++c->objects];
    o->ident = ident;
    o->type = type;
    *number = c->objects;
    return 0;
}

static int store(CHANNEL *c, int n, int len, const unsigned char *data)
{
    OBJECT_N(n, len);
    o->len = len;
    memcpy(o->data, data, len);
    return 0;
}

int CANL2_supply_object_data(unsigned int h, int n, int len, const unsigned char *data) { CALL(", %d, %d", n, len); return store(c, n, len, data); }
int CANL2_supply_rcv_object_data(unsigned int h, int n, int len, const unsigned char *data) { CALL(", %d, %d", n, len); return store(c, n, len, data); }

int CANL2_write_object(unsigned int h, int n, int len, const unsigned char *data)
{
    CALL(", %d, %d", n, len);
    int ret = store(c, n, len, data);
    return ret ? ret : transmit(c, DATA, c->object[n].ident, len, c->object[n].data);
}

int CANL2_send_object(unsigned int h, int n, int len)
{
    CALL(", %d, %d", n, len);
    OBJECT_N(n, len);
    o->len = len;
    return transmit(c, DATA, o->ident, len, o->data);
}

int CANL2_send_remote_object(unsigned int h, int n, int len)
{
    CALL(", %d, %d", n, len);
    OBJECT_N(n, len);
    return transmit(c, REMOTE, o->ident, len, no_data);
}

int CANL2_read_rcv_data(unsigned int h, int n, unsigned char *data, unsigned int *time)
{
    CALL(", %d", n);
    OBJECT_N(n, 0);
    memcpy(data, o->data, 8);
    *time = o->time;
    int fresh = o->fresh;
    o->fresh = 0;
    return fresh;
}

int CANL2_read_xmt_data(unsigned int h, int n, int *len, unsigned char *data)
{
    CALL(", %d", n);
    OBJECT_N(n, 0);
    *len = o->len;
    memcpy(data, o->data, o->len);
    return 0;
}

int CANL2_define_cyclic(unsigned int h, int n, unsigned int rate, unsigned int cycles)
{
    CALL(", %d, %u, %u", n, rate, cycles);
    OBJECT_N(n, 0);
    o->rate = rate;
    o->cycles = cycles;
    return 0;
}

int CANL2_enable_dyn_obj_buf(unsigned int h) { CALL(""); c->dyn_obj_buf = 1; return 0; }

/* Device facts */
int CANL2_get_version(unsigned int h, int *sw, int *fw, int *hw, int *license, int *chip)
{
    CALL("");
    *sw = *fw = *hw = 1;
    *license = *chip = 0;
    return 0;
}

int CANL2_get_serial_number(unsigned int h, unsigned int *serial) { CALL(""); *serial = 1000 + h; return 0; }
int CANL2_get_time(unsigned int h, unsigned int *time) { CALL(""); *time = now(c); return 0; }
int CANL2_get_bus_state(unsigned int h) { CALL(""); return 0; }

/* LEDs */
static void trace_led(const LED_FEATURE *f)
{
    for (int i = 0; i < 8; i++)
        TRACE("  step %d: live_time %u, is_led_on %u\n", i, f->pattern[i].live_time, f->pattern[i].is_led_on);
}

int CANL2_set_red_led_feature(unsigned int h, LED_FEATURE *f) { CALL(""); trace_led(f); c->red = *f; return 0; }
int CANL2_set_green_led_feature(unsigned int h, LED_FEATURE *f) { CALL(""); trace_led(f); c->green = *f; return 0; }

/* Digital I/O signals */
int CANL2_init_signals(unsigned int h, unsigned int directions, unsigned int defaults)
{
    CALL(", 0x%x, 0x%x", directions, defaults);
    c->directions = directions;
    c->signals = defaults;
    return 0;
}

int CANL2_write_signals(unsigned int h, unsigned int value, unsigned int care)
{
    CALL(", 0x%x, 0x%x", value, care);
    c->signals = (c->signals & ~care) | (value & care);
    return 0;
}

int CANL2_read_signals(unsigned int h, unsigned int *value) { CALL(""); *value = c->signals; return 0; }
