/*
 * Stand-in for the USB line camera and its driver DLL (usblc32.dll); it is not the maker's driver.
 * Built as libusblc32.so, which Mono loads for the Declare statements in src/fmMain.vb. It holds
 * only the members fmMain calls. The cameras are simulated: USBLC_DEVICES (default 2) says how
 * many there are, each keeps its settings while the program runs, and a frame of 2048 pixels is
 * computed from the open camera's settings.
 */
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <unistd.h>

#define RET_OK 0
#define ERR_INDEX 2
#define ERR_RANGE 3
#define ERR_TIMEOUT 5
#define ERR_NODEVICE 6
#define MAX_DEVICES 255
#define ONE_SHOT 0
#define EXT_TRIGGER 1
#define TRIGGER_PERIOD_US 100000 /* the stand-in's own trigger: no trigger line here */

typedef struct {
    uint8_t mode, state;
    uint32_t inttime;
    uint16_t config, pga, offset;
} device;

static device devices[MAX_DEVICES];
static int devices_ready, device_count, current = -1;
static uint32_t packet_length = 4096, pipe_frames = 16384, pending;
static int64_t next_due;
static pthread_mutex_t mu = PTHREAD_MUTEX_INITIALIZER;

static int64_t now_us(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return (int64_t)t.tv_sec * 1000000 + t.tv_nsec / 1000;
}

static char *text(const char *format, int value)
{
    char buf[64];
    snprintf(buf, sizeof buf, format, value);
    return strdup(buf); /* the marshaller frees it */
}

static int64_t period_us(const device *d)
{
    return d->mode == EXT_TRIGGER ? TRIGGER_PERIOD_US : d->inttime;
}

/* Counts the frames that have come due on the open camera since the last call. Call with mu held. */
static void update(void)
{
    device *d = &devices[current];
    int64_t now = now_us(), n;
    if (d->state != 1 || now < next_due)
        return;
    if (d->mode == ONE_SHOT) {
        n = 1;
        d->state = 0;
    } else {
        n = (now - next_due) / period_us(d) + 1;
        next_due += n * period_us(d);
    }
    pending = pending + n > pipe_frames ? pipe_frames : pending + n;
}

uint32_t ls_initialize(uint32_t pipe_size, uint32_t length, uint32_t thread_class, int32_t prio, const char *msg_id)
{
    uint32_t id = 0;
    packet_length = length;
    pipe_frames = pipe_size / length;
    while (*msg_id)
        id = id * 31 + (uint8_t)*msg_id++;
    return 0xC000 | (id & 0x3FFF);
}

int32_t ls_enumdevices(void)
{
    const char *env = getenv("USBLC_DEVICES");
    device_count = env ? atoi(env) : 2;
    if (device_count < 0) device_count = 0;
    if (device_count > MAX_DEVICES) device_count = MAX_DEVICES;
    if (!devices_ready) {
        for (int i = 0; i < MAX_DEVICES; i++)
            devices[i] = (device){ONE_SHOT, 0, 10000, 0, 0, 0};
        devices_ready = 1;
    }
    return device_count;
}

char *ls_getproductname(int32_t index) { return text("Line Camera %d", index + 1); }
char *ls_getserialnumber(int32_t index) { return text("SN%04d", index); }
char *ls_getvendorname(int32_t index) { return text("Stand-in vendor", index); }
uint16_t ls_getmcu1version(int32_t index) { return 0x0100 + index; }
char *ls_getsensorname(uint16_t type) { return text("Line sensor, type %d", type); }
int32_t ls_currentdeviceindex(void) { return current; }

uint32_t ls_opendevicebyindex(int32_t index)
{
    if (index < 0 || index >= device_count)
        return ERR_INDEX;
    pthread_mutex_lock(&mu);
    current = index;
    pending = 0;
    next_due = now_us() + period_us(&devices[index]);
    pthread_mutex_unlock(&mu);
    return RET_OK;
}

uint32_t ls_closedevice(void)
{
    if (current < 0)
        return ERR_NODEVICE;
    pthread_mutex_lock(&mu);
    current = -1;
    pending = 0;
    pthread_mutex_unlock(&mu);
    return RET_OK;
}

char *ls_geterrorstring(uint32_t err)
{
    switch (err) {
    case RET_OK: return text("OK", 0);
    case ERR_INDEX: return text("NO DEVICE AT THIS INDEX", 0);
    case ERR_RANGE: return text("VALUE OUT OF RANGE", 0);
    case ERR_TIMEOUT: return text("TIMEOUT", 0);
    case ERR_NODEVICE: return text("NO DEVICE OPEN", 0);
    default: return text("UNKNOWN ERROR %d", (int)err);
    }
}

/* Waits up to timeout ms for a frame: 0 when one is waiting, ERR_TIMEOUT, or ERR_NODEVICE. */
uint32_t ls_waitforpipe(uint32_t timeout)
{
    int64_t end = now_us() + (int64_t)timeout * 1000;
    for (;;) {
        pthread_mutex_lock(&mu);
        uint32_t result = current < 0 ? ERR_NODEVICE : (update(), pending > 0 ? RET_OK : ERR_TIMEOUT);
        pthread_mutex_unlock(&mu);
        if (result != ERR_TIMEOUT || now_us() >= end)
            return result;
        usleep(1000);
    }
}

/* Copies at most to_read bytes of the oldest frame: 2048 little-endian UInt16 counts. */
uint32_t ls_getpipe(uint8_t *buffer, uint32_t to_read, uint32_t *read)
{
    *read = 0;
    pthread_mutex_lock(&mu);
    if (current < 0) {
        pthread_mutex_unlock(&mu);
        return ERR_NODEVICE;
    }
    update();
    device d = devices[current];
    if (pending > 0) {
        pending--;
        double gain = 6.0 / (1.0 + 5.0 * (63 - d.pga) / 63.0);
        int offset = (d.offset & 0xFF) * ((d.offset & 0x100) ? -40 : 40);
        uint32_t pixels = packet_length / 2;
        for (uint32_t i = 0; i < pixels && *read + 2 <= to_read; i++) {
            double x = (i - pixels / 2.0) / (pixels / 2.0);
            double v = 1000 + (1 - x * x) * d.inttime * 2 * gain + offset + rand() % 64;
            if (d.config & 0x80)
                v /= 2;
            uint16_t count = v < 0 ? 0 : v > 65535 ? 65535 : (uint16_t)v;
            buffer[(*read)++] = count & 0xFF;
            buffer[(*read)++] = count >> 8;
        }
    }
    pthread_mutex_unlock(&mu);
    return RET_OK;
}

#define OPEN_DEVICE if (current < 0) return ERR_NODEVICE; device *d = &devices[current]
#define SETTER(name, type, field, valid) \
    uint32_t name(type value, uint8_t timeout) \
    { OPEN_DEVICE; if (!(valid)) return ERR_RANGE; d->field = value; return RET_OK; }
#define GETTER(name, type, field) \
    uint32_t name(type *value, uint8_t timeout) { OPEN_DEVICE; *value = d->field; return RET_OK; }

SETTER(ls_setmode, uint8_t, mode, value <= 2)
SETTER(ls_setinttime, uint32_t, inttime, value > 0)
SETTER(ls_setadcconfig, uint16_t, config, 1)
SETTER(ls_setadcpga1, uint16_t, pga, value <= 63)
SETTER(ls_setadcoffset1, uint16_t, offset, value <= 0x1FF)
GETTER(ls_getmode, uint8_t, mode)
GETTER(ls_getinttime, uint32_t, inttime)
GETTER(ls_getadcconfig, uint16_t, config)
GETTER(ls_getadcpga1, uint16_t, pga)
GETTER(ls_getadcoffset1, uint16_t, offset)

uint32_t ls_setstate(uint8_t state, uint8_t timeout)
{
    OPEN_DEVICE;
    if (state > 1)
        return ERR_RANGE;
    pthread_mutex_lock(&mu);
    d->state = state;
    next_due = now_us() + period_us(d);
    pthread_mutex_unlock(&mu);
    return RET_OK;
}

uint32_t ls_getstate(uint8_t *state, uint8_t timeout)
{
    OPEN_DEVICE;
    pthread_mutex_lock(&mu);
    update();
    *state = d->state;
    pthread_mutex_unlock(&mu);
    return RET_OK;
}

uint32_t ls_getmcu2version(uint16_t *version, uint8_t timeout)
{
    OPEN_DEVICE;
    *version = 0x0200 + current;
    return RET_OK;
}

uint32_t ls_getsensortype(uint16_t *type, uint16_t *pixel_count)
{
    OPEN_DEVICE;
    *pixel_count = packet_length / 2;
    *type = *pixel_count;
    return RET_OK;
}
