/* Stand-in for the QDC board and its FTDI D2XX driver, built as libftd2xx.so for Mono: one
 * FT232H described "FDS_CTRL" with an AVR behind it that answers the board's protocol. Replies
 * are queued when the bytes that ask for them are written; FT_Read returns what is queued, up
 * to the count asked (fewer means the read timed out). One mutex guards it all, since
 * EmulationForm polls from a BackgroundWorker.
 * Environment: QDC_DISK the raw image that is the disk in the drive; QDC_FIRMWARE the version
 * reported (default 1.01); QDC_FLASH where the boot loader leaves the 64 KiB flash when an
 * update ends; QDC_EMU_SENT where the image received on Set is left; QDC_EMU_WRITE
 * "offset:file" that the emulated RAM adapter writes back after Set; QDC_EMU_OFF set = the
 * adapter is turned off after that; QDC_EMU_SPLIT n = the write-back comes in two USB transfers,
 * its first n bytes at once and the rest 300 ms later; QDC_READ_FAIL set = every FT_Read fails,
 * as when the board is unplugged. */
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

#define FT_OK 0
#define FT_INVALID_HANDLE 1
#define FT_DEVICE_NOT_FOUND 2
#define FT_IO_ERROR 4
#define END_MARK "\0\0\0\xff"

enum { IDLE, AFTER_ZERO, MODE_TARGET, MODE_DECISION, WRITE_STREAM, BOOT, BOOT_ARGS,
       EMU_TARGET, EMU, EMU_IMAGE };

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static int device;                       /* the handle handed out by FT_Open */
static unsigned char *rx;                /* the queue from the board to the program */
static size_t rx_head, rx_len, rx_cap;
static unsigned char *stream;            /* a stream being received, up to its end mark */
static size_t stream_len, stream_cap;
static unsigned char *late;              /* the later transfer of a split write-back */
static size_t late_len, late_cap;
static long long late_at;                /* when it arrives, in ms */
static unsigned char flash[65536];
static unsigned char args[2 + 65536];
static size_t nargs;
static int state, bitmode, command, target, address;

static void grow(unsigned char **buf, size_t *cap, size_t need)
{
    if (need > *cap) {
        *cap = need * 2;
        *buf = realloc(*buf, *cap);
    }
}

static void push(const void *data, size_t n)
{
    grow(&rx, &rx_cap, rx_len + n);
    memcpy(rx + rx_len, data, n);
    rx_len += n;
}

static void push_byte(unsigned char b)
{
    push(&b, 1);
}

static void clear_rx(void)
{
    rx_head = rx_len = 0;
}

static long long now_ms(void)
{
    struct timespec now;
    clock_gettime(CLOCK_MONOTONIC, &now);
    return now.tv_sec * 1000LL + now.tv_nsec / 1000000;
}

/* the later transfer reaches the queue once its time has come */
static void arrive(void)
{
    if (late_len && now_ms() >= late_at) {
        push(late, late_len);
        late_len = 0;
    }
}

/* holds back what was queued past the first n bytes from start */
static void split(size_t start, const char *n)
{
    size_t keep = start + strtoul(n, NULL, 0);
    if (keep >= rx_len)
        return;
    late_len = rx_len - keep;
    grow(&late, &late_cap, late_len);
    memcpy(late, rx + keep, late_len);
    rx_len = keep;
    late_at = now_ms() + 300;
}

/* 1 when the byte completes a stream that ends with the end mark */
static int take_stream(unsigned char b)
{
    grow(&stream, &stream_cap, stream_len + 1);
    stream[stream_len++] = b;
    return stream_len >= 4 && memcmp(stream + stream_len - 4, END_MARK, 4) == 0;
}

static unsigned char *read_file(const char *name, size_t *size)
{
    FILE *f = name ? fopen(name, "rb") : NULL;
    unsigned char *data;
    if (!f)
        return NULL;
    fseek(f, 0, SEEK_END);
    *size = (size_t)ftell(f);
    fseek(f, 0, SEEK_SET);
    data = malloc(*size + 1);
    *size = fread(data, 1, *size, f);
    fclose(f);
    return data;
}

static void write_file(const char *name, const void *head, size_t head_len, const void *data, size_t len)
{
    FILE *f = name ? fopen(name, "wb") : NULL;
    if (!f)
        return;
    fwrite(head, 1, head_len, f);
    fwrite(data, 1, len, f);
    fclose(f);
}

/* a blank raw image of the target's size: every interval one cell */
static void format_disk(void)
{
    int cell = target == 0 ? 27 : 26;
    long long ns = target == 0 ? 6000000000LL : 5800000000LL;
    size_t len = (size_t)(ns / (cell * 400)) + 9;
    unsigned char *data = calloc(len, 1);
    memset(data + 4, cell - 1, len - 8);
    data[len - 1] = 0xff;
    write_file(getenv("QDC_DISK"), "", 0, data, len);
    free(data);
}

static void emulation_write_back(void)
{
    const char *spec = getenv("QDC_EMU_WRITE");
    char *file;
    unsigned long offset;
    unsigned char *data, head[5];
    size_t size;
    if (!spec)
        return;
    offset = strtoul(spec, &file, 0);
    data = *file == ':' ? read_file(file + 1, &size) : NULL;
    if (!data)
        return;
    head[0] = 6;
    head[1] = offset & 0xff;
    head[2] = (offset >> 8) & 0xff;
    head[3] = (offset >> 16) & 0xff;
    head[4] = (offset >> 24) & 0xff;
    push(head, 5);
    push(data, size);
    push(END_MARK, 4);
    free(data);
}

static void boot_command(void)
{
    size_t size = (size_t)args[0] << 8 | args[1];
    if (nargs < 2 || (command == 0x42 && nargs < 2 + size))
        return;
    if (command == 0x41)
        address = (int)size;
    else if (command == 0x42)
        memcpy(flash + address, args + 2, size <= sizeof flash - address ? size : sizeof flash - address);
    else
        push(flash + address, size <= sizeof flash - address ? size : sizeof flash - address);
    push_byte(0);
    state = BOOT;
}

static void take(unsigned char b)
{
    size_t size;
    unsigned char *data;
    const char *version;
    switch (state) {
    case IDLE:
        if (b == 0x07) {
            version = getenv("QDC_FIRMWARE");
            push_byte(0);
            push(version ? version : "1.01", 4);
            push_byte(0);
        } else if (b >= 0x01 && b <= 0x03) {
            command = b;
            push_byte(0);
            state = MODE_TARGET;
        } else if (b == 0x04) {
            push("\0\0", 2);
            state = EMU_TARGET;
        } else if (b == 0x00) {
            state = AFTER_ZERO;
        }
        break;
    case AFTER_ZERO:
        state = IDLE;
        if (b == 0x53) {
            push("QDCBOOT", 7);
            state = BOOT;
        } else {
            take(b);
        }
        break;
    case MODE_TARGET:
        target = b;
        state = MODE_DECISION;
        break;
    case MODE_DECISION:
        state = IDLE;
        if (b != 0)
            break;
        if (command == 0x01) {
            data = read_file(getenv("QDC_DISK"), &size);
            push_byte(data ? 0 : 1);
            if (data)
                push(data, size);
            free(data);
        } else if (command == 0x02) {
            push_byte(0);
            stream_len = 0;
            state = WRITE_STREAM;
        } else {
            push_byte(0);
            format_disk();
            push_byte(0);
        }
        break;
    case WRITE_STREAM:
        if (take_stream(b)) {
            write_file(getenv("QDC_DISK"), "\0\0\0\0", 4, stream, stream_len);
            state = IDLE;
        }
        break;
    case BOOT:
        command = b;
        nargs = 0;
        if (b == 0x65) {
            memset(flash, 0xff, sizeof flash);
            push_byte(0);
        } else if (b == 0x41 || b == 0x42 || b == 0x67) {
            state = BOOT_ARGS;
        } else if (b == 0x51) {
            write_file(getenv("QDC_FLASH"), "", 0, flash, sizeof flash);
            state = IDLE;
        }
        break;
    case BOOT_ARGS:
        args[nargs++] = b;
        boot_command();
        break;
    case EMU_TARGET:
        target = b;
        push_byte(5);
        state = EMU;
        break;
    case EMU:
        if (b == 0x08) {
            push_byte(3);
            stream_len = 0;
            state = EMU_IMAGE;
        } else if (b == 0x09 || b == 0x04) {
            push_byte(5);
        } else if (b == 0x07) {
            state = IDLE;
        }
        break;
    case EMU_IMAGE:
        if (take_stream(b)) {
            write_file(getenv("QDC_EMU_SENT"), "", 0, stream, stream_len);
            size = rx_len;
            emulation_write_back();
            push_byte(getenv("QDC_EMU_OFF") ? 7 : 5);
            if (getenv("QDC_EMU_SPLIT") && rx_len > size + 1)
                split(size, getenv("QDC_EMU_SPLIT"));
            state = getenv("QDC_EMU_OFF") ? IDLE : EMU;
        }
        break;
    }
}

static int checked(void *handle)
{
    pthread_mutex_lock(&lock);
    if (handle == &device)
        return 1;
    pthread_mutex_unlock(&lock);
    return 0;
}

static int done(int status)
{
    pthread_mutex_unlock(&lock);
    return status;
}

/* FT_OK for the open device, with nothing else to do */
static int handle_status(void *handle)
{
    return checked(handle) ? done(FT_OK) : FT_INVALID_HANDLE;
}

int FT_ListDevices(void *arg1, void *arg2, unsigned int flags)
{
    if (flags & 0x80000000u) {
        *(unsigned int *)arg1 = 1;
        return FT_OK;
    }
    if ((unsigned int)(size_t)arg1 != 0)
        return FT_DEVICE_NOT_FOUND;
    strcpy(arg2, flags & 2 ? "FDS_CTRL" : "QDC0X1A7");
    return FT_OK;
}

int FT_Open(int index, void **handle)
{
    if (index != 0)
        return FT_DEVICE_NOT_FOUND;
    pthread_mutex_lock(&lock);
    clear_rx();
    state = IDLE;
    bitmode = 0;
    *handle = &device;
    return done(FT_OK);
}

int FT_Close(void *handle)
{
    return handle_status(handle);
}

int FT_ResetDevice(void *handle)
{
    return handle_status(handle);
}

int FT_SetLatencyTimer(void *handle, unsigned char timer)
{
    return handle_status(handle);
}

int FT_SetTimeouts(void *handle, unsigned int read, unsigned int write)
{
    return handle_status(handle);
}

int FT_SetBitMode(void *handle, unsigned char mask, unsigned char mode)
{
    if (!checked(handle))
        return FT_INVALID_HANDLE;
    bitmode = mode;
    return done(FT_OK);
}

int FT_Purge(void *handle, unsigned int mask)
{
    if (!checked(handle))
        return FT_INVALID_HANDLE;
    if (mask & 1)
        clear_rx();
    return done(FT_OK);
}

int FT_Write(void *handle, const unsigned char *buffer, unsigned int count, unsigned int *written)
{
    unsigned int i;
    if (!checked(handle))
        return FT_INVALID_HANDLE;
    if (bitmode == 2) {
        /* the pins that reset the AVR */
        clear_rx();
        late_len = 0;
        state = IDLE;
    } else {
        for (i = 0; i < count; i++)
            take(buffer[i]);
    }
    *written = count;
    return done(FT_OK);
}

int FT_Read(void *handle, unsigned char *buffer, unsigned int count, unsigned int *received)
{
    size_t n;
    if (!checked(handle))
        return FT_INVALID_HANDLE;
    if (getenv("QDC_READ_FAIL"))
        return done(FT_IO_ERROR);
    arrive();
    n = rx_len - rx_head < count ? rx_len - rx_head : count;
    memcpy(buffer, rx + rx_head, n);
    rx_head += n;
    if (rx_head == rx_len)
        clear_rx();
    *received = (unsigned int)n;
    return done(FT_OK);
}

int FT_GetQueueStatus(void *handle, unsigned int *queued)
{
    if (!checked(handle))
        return FT_INVALID_HANDLE;
    arrive();
    *queued = (unsigned int)(rx_len - rx_head);
    return done(FT_OK);
}
