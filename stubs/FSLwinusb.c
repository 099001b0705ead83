/* Stand-in for FSLwinusb, the WinUSB wrapper that SimpleUSB calls, and for the USB device behind
 * it; neither can be had off Windows. It exports only the calls SimpleUSB makes.
 * The device is the text file named by FSLWINUSB_DEVICE and is plugged in while that file exists:
 * line 1 its interface GUID, line 2 its device descriptor in hex, line 3 its whole configuration
 * descriptor in hex. Writes loop back: each queues one packet, which the next read of any pipe takes. */
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <unistd.h>

typedef struct { uint32_t a; uint16_t b, c; uint8_t d[8]; } guid_t;
typedef struct packet { struct packet *next; int length; uint8_t data[]; } packet_t;

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static pthread_cond_t changed = PTHREAD_COND_INITIALIZER;
static int opened, session; /* session changes on every open and free, ending the waiting reads */
static uint8_t device[18], configuration[65535];
static int device_length, configuration_length;
static uint32_t timeouts[256]; /* PIPE_TRANSFER_TIMEOUT of each pipe in ms, 0 waits for ever */
static int aborts[256];
static packet_t *first, *last;

static int plugged(void)
{
    const char *path = getenv("FSLWINUSB_DEVICE");
    return path && access(path, F_OK) == 0;
}

static int read_hex(FILE *f, uint8_t *out, int size)
{
    char *line = NULL, *p;
    size_t capacity = 0;
    unsigned value;
    int n = 0, used;
    if (getline(&line, &capacity, f) > 0)
        for (p = line; n < size && sscanf(p, " %2x%n", &value, &used) == 1; p += used)
            out[n++] = value;
    free(line);
    return n;
}

static void discard_packets(void)
{
    while (first) {
        packet_t *p = first;
        first = p->next;
        free(p);
    }
    last = NULL;
}

static int64_t now_ms(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return (int64_t)t.tv_sec * 1000 + t.tv_nsec / 1000000;
}

int usb_open_device(const guid_t *wanted)
{
    const char *path = getenv("FSLWINUSB_DEVICE");
    FILE *f = path ? fopen(path, "r") : NULL;
    char *line = NULL;
    size_t capacity = 0;
    guid_t g;
    int ok;
    if (!f)
        return 0;
    ok = getline(&line, &capacity, f) > 0
        && sscanf(line, " %8x-%4hx-%4hx-%2hhx%2hhx-%2hhx%2hhx%2hhx%2hhx%2hhx%2hhx", &g.a, &g.b, &g.c,
                  &g.d[0], &g.d[1], &g.d[2], &g.d[3], &g.d[4], &g.d[5], &g.d[6], &g.d[7]) == 11
        && memcmp(&g, wanted, sizeof g) == 0;
    if (ok) {
        pthread_mutex_lock(&lock);
        device_length = read_hex(f, device, sizeof device);
        configuration_length = read_hex(f, configuration, sizeof configuration);
        memset(timeouts, 0, sizeof timeouts);
        discard_packets();
        opened = 1;
        session++;
        pthread_cond_broadcast(&changed);
        pthread_mutex_unlock(&lock);
    }
    free(line);
    fclose(f);
    return ok;
}

int usb_Free(void)
{
    int was_open;
    pthread_mutex_lock(&lock);
    was_open = opened;
    opened = 0;
    session++;
    discard_packets();
    pthread_cond_broadcast(&changed);
    pthread_mutex_unlock(&lock);
    return was_open;
}

int usb_GetDescriptor(uint8_t type, uint8_t index, int language, uint8_t *buffer, int length, int *transferred)
{
    int n = type == 1 ? device_length : configuration_length;
    if (!opened || (type != 1 && type != 2))
        return 0;
    if (n > length)
        n = length;
    memcpy(buffer, type == 1 ? device : configuration, n);
    *transferred = n;
    return 1;
}

int usb_QueryDeviceInformation(uint8_t type, uint64_t *length, uint8_t *buffer)
{
    if (type != 1 || !opened || !plugged())
        return 0;
    buffer[0] = 3; /* high speed */
    *length = 1;
    return 1;
}

int usb_SetPipePolicy(uint8_t pipe, uint32_t policy, uint32_t length, const uint32_t *value)
{
    if (!opened || policy != 3)
        return 0;
    timeouts[pipe] = *value;
    return 1;
}

int usb_WritePipe(uint8_t pipe, const uint8_t *buffer, int length, int *transferred)
{
    packet_t *p;
    if (!opened)
        return 0;
    p = malloc(sizeof *p + length);
    p->next = NULL;
    p->length = length;
    memcpy(p->data, buffer, length);
    pthread_mutex_lock(&lock);
    if (last)
        last->next = p;
    else
        first = p;
    last = p;
    pthread_cond_broadcast(&changed);
    pthread_mutex_unlock(&lock);
    *transferred = length;
    return 1;
}

int usb_ReadPipe(uint8_t pipe, uint8_t *buffer, int length, int *transferred)
{
    int ok = 0, my_session, my_abort;
    int64_t deadline;
    pthread_mutex_lock(&lock);
    my_session = session;
    my_abort = aborts[pipe];
    deadline = now_ms() + timeouts[pipe];
    *transferred = 0;
    while (opened && session == my_session && aborts[pipe] == my_abort && plugged()) {
        if (first) {
            packet_t *p = first;
            first = p->next;
            if (!first)
                last = NULL;
            *transferred = p->length < length ? p->length : length;
            memcpy(buffer, p->data, *transferred);
            free(p);
            ok = 1;
            break;
        }
        if (timeouts[pipe] && now_ms() >= deadline)
            break;
        struct timespec wake;
        clock_gettime(CLOCK_REALTIME, &wake);
        wake.tv_nsec += 50 * 1000000; /* looks at the file again every 50 ms */
        wake.tv_sec += wake.tv_nsec / 1000000000;
        wake.tv_nsec %= 1000000000;
        pthread_cond_timedwait(&changed, &lock, &wake);
    }
    pthread_mutex_unlock(&lock);
    return ok;
}

int usb_AbortPipe(uint8_t pipe)
{
    pthread_mutex_lock(&lock);
    aborts[pipe]++;
    pthread_cond_broadcast(&changed);
    pthread_mutex_unlock(&lock);
    return opened;
}
