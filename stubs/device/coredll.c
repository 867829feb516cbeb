/* Stand-in for the handheld's coredll.dll (not the real device): the Windows CE calls that the
 * program and its device library make, kept in files of the working folder.
 *   "<driver>.state"  what a driver ("BKL1:" backlight, "I2C1:" lights, "SCN1:" scanner settings)
 *                     was last sent through DeviceIoControl; read back by the next request
 *   SCN1              a named pipe: each line written to it is one scan
 *   model.txt         the OEM string the device reports (default "Model 7525")
 *   battery.txt       percent=, current=, backup= (1 good, 2 low, 4 critical, 128 none, 255 unknown)
 *   device.log        sounds played, windows moved, restarts
 *   <name>.lock       held by CreateMutexW while the process runs */
#include "device.h"
#include <errno.h>
#include <fcntl.h>
#include <poll.h>
#include <stdlib.h>
#include <sys/file.h>
#include <sys/stat.h>
#include <unistd.h>

#define MAX_HANDLES 64
#define ERROR_ALREADY_EXISTS 183

static struct handle { int used; char name[64]; int fd; char pending[512]; size_t len; } handles[MAX_HANDLES];
static int last_error;
static intptr_t capture;

void *CreateFileW(const uint16_t *name, uint32_t access, uint32_t share, void *security,
                  uint32_t disposition, uint32_t attributes, int32_t template_file)
{
    for (int i = 0; i < MAX_HANDLES; i++) {
        if (handles[i].used) continue;
        struct handle *h = &handles[i];
        wide_to_text(name, h->name, sizeof h->name);
        char *colon = strchr(h->name, ':');
        if (colon) *colon = 0;
        h->used = 1;
        h->fd = -1;
        h->len = 0;
        return (void *)(intptr_t)(i + 1);
    }
    errno = EMFILE;
    return (void *)(intptr_t)-1;
}

static struct handle *get_handle(void *hv)
{
    intptr_t i = (intptr_t)hv - 1;
    if (i < 0 || i >= MAX_HANDLES || !handles[i].used) { errno = EBADF; return NULL; }
    return &handles[i];
}

int32_t CloseHandle(void *hv)
{
    struct handle *h = get_handle(hv);
    if (!h) return 0;
    if (h->fd >= 0) close(h->fd);
    h->used = 0;
    return 1;
}

int32_t DeviceIoControl(void *hv, uint32_t code, const uint8_t *in, int32_t in_size, uint8_t *out,
                        int32_t out_size, int32_t *returned, void *overlapped)
{
    struct handle *h = get_handle(hv);
    if (!h) return 0;
    char path[80];
    snprintf(path, sizeof path, "%s.state", h->name);
    if (in && in_size > 0) {
        FILE *f = fopen(path, "wb");
        if (!f) return 0;
        fwrite(in, 1, in_size, f);
        fclose(f);
        device_log("DeviceIoControl %s 0x%x sent %d bytes, first %u", h->name, code, in_size, in[0]);
    }
    if (out && out_size > 0) {
        memset(out, 0, out_size);
        FILE *f = fopen(path, "rb");
        if (f) { fread(out, 1, out_size, f); fclose(f); }
        if (returned) *returned = out_size;
    }
    return 1;
}

/* Gives one line of the driver's named pipe, or 0 bytes when none came within half a second. */
int32_t ReadFile(void *hv, uint8_t *buffer, int32_t size, int32_t *read_count, void *overlapped)
{
    struct handle *h = get_handle(hv);
    if (!h) return 0;
    *read_count = 0;
    if (h->fd < 0) {
        struct stat st;
        if (stat(h->name, &st) != 0) mkfifo(h->name, 0666);
        h->fd = open(h->name, O_RDWR | O_NONBLOCK);
        if (h->fd < 0) return 0;
    }
    char *nl = memchr(h->pending, '\n', h->len);
    if (!nl) {
        struct pollfd p = { h->fd, POLLIN, 0 };
        if (poll(&p, 1, 500) > 0 && h->len < sizeof h->pending) {
            ssize_t n = read(h->fd, h->pending + h->len, sizeof h->pending - h->len);
            if (n > 0) h->len += n;
        }
        nl = memchr(h->pending, '\n', h->len);
        if (!nl) return 1;
    }
    size_t line = nl - h->pending + 1;
    size_t n = line < (size_t)size ? line : (size_t)size;
    memcpy(buffer, h->pending, n);
    memmove(h->pending, h->pending + line, h->len - line);
    h->len -= line;
    *read_count = (int32_t)n;
    return 1;
}

int32_t SystemParametersInfoW(uint32_t action, uint32_t size, uint16_t *value, uint32_t ini)
{
    if (action != 258 || !value || size == 0) { errno = EINVAL; return 0; }
    char model[128] = "Model 7525";
    FILE *f = fopen("model.txt", "r");
    if (f) {
        if (fgets(model, sizeof model, f)) model[strcspn(model, "\r\n")] = 0;
        fclose(f);
    }
    uint32_t i = 0;
    for (; model[i] && i + 1 < size; i++) value[i] = (uint8_t)model[i];
    value[i] = 0;
    return 1;
}

struct power_status {
    uint8_t ac_line, flag, percent, reserved1;
    uint32_t life, full_life;
    uint8_t reserved2, backup_flag, backup_percent, reserved3;
    uint32_t backup_life, backup_full_life, voltage;
    int32_t current;
    uint32_t average_current, average_interval, mah_consumed, temperature, backup_voltage;
    uint8_t chemistry;
};

int32_t GetSystemPowerStatusEx2(struct power_status *s, uint32_t len, int32_t update)
{
    int percent = 100, current = -150, backup = 1;
    char line[64];
    FILE *f = fopen("battery.txt", "r");
    if (f) {
        while (fgets(line, sizeof line, f)) {
            sscanf(line, "percent=%d", &percent);
            sscanf(line, "current=%d", &current);
            sscanf(line, "backup=%d", &backup);
        }
        fclose(f);
    }
    memset(s, 0, len < sizeof *s ? len : sizeof *s);
    s->flag = percent > 20 ? 1 : percent > 5 ? 2 : 4;
    s->percent = (uint8_t)percent;
    s->current = current;
    s->backup_flag = (uint8_t)backup;
    return (int32_t)len;
}

int32_t KernelIoControl(uint32_t code, void *in, int32_t in_size, void *out, int32_t out_size, int32_t *returned)
{
    device_log("KernelIoControl 0x%x%s", code, code == 0x0101003C ? " (warm boot)" : "");
    return 1;
}

#define SND_MEMORY 0x0004
#define SND_ALIAS 0x00010000

int32_t PlaySound(const void *sound, void *module, uint32_t flags)
{
    char name[260];
    if (flags & SND_MEMORY) {
        const uint8_t *w = sound;
        uint32_t rate, bytes;
        memcpy(&rate, w + 28, 4);
        memcpy(&bytes, w + 40, 4);
        device_log("PlaySound tone %u ms", rate ? bytes * 1000 / rate : 0);
    } else {
        wide_to_text(sound, name, sizeof name);
        device_log("PlaySound %s %s", flags & SND_ALIAS ? "system" : "file", name);
    }
    return 1;
}

/* Mono hands Visual Basic's Declare strings over as byte strings, "W" entry points included. */
int32_t CreateMutexW(void *attributes, int32_t owner, const char *name)
{
    char path[220];
    snprintf(path, sizeof path, "%s.lock", name);
    int fd = open(path, O_RDWR | O_CREAT, 0666);
    if (fd < 0) return 0;
    if (flock(fd, LOCK_EX | LOCK_NB) != 0) {
        close(fd);
        last_error = ERROR_ALREADY_EXISTS;
    } else {
        last_error = 0;
    }
    /* A Declare keeps errno after the call as the caller's last Win32 error. */
    errno = last_error;
    return 1;
}

int32_t GetLastError(void) { return last_error; }

/* The taskbar is window 1; the device has no other window to find. */
intptr_t FindWindowW(const uint16_t *window_class, const uint16_t *window_name)
{
    char name[64];
    wide_to_text(window_class, name, sizeof name);
    return strcmp(name, "HHTaskBar") == 0 ? 1 : 0;
}

intptr_t MoveWindow(intptr_t hwnd, int32_t x, int32_t y, int32_t w, int32_t h, int32_t repaint)
{
    device_log("MoveWindow %ld %d %d %d %d", (long)hwnd, x, y, w, h);
    return 1;
}

intptr_t GetCapture(void) { return capture; }

intptr_t SetCapture(intptr_t hwnd)
{
    intptr_t previous = capture;
    capture = hwnd;
    return previous;
}
