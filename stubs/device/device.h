/* Stand-in for the handheld (not the real device): shared helpers of the three native
 * libraries. Device state lives in files of the program's working folder, so that what is
 * set is read back, and what the device plays or does is logged to device.log there. */
#ifndef DEVICE_H
#define DEVICE_H
#include <stdio.h>
#include <stdarg.h>
#include <stdint.h>
#include <string.h>

/* Appends one line to device.log. */
static inline void device_log(const char *fmt, ...)
{
    FILE *f = fopen("device.log", "a");
    if (!f) return;
    va_list ap;
    va_start(ap, fmt);
    vfprintf(f, fmt, ap);
    va_end(ap);
    fputc('\n', f);
    fclose(f);
}

/* Reads an integer state file; def when absent. */
static inline int state_get(const char *name, int def)
{
    int v = def;
    FILE *f = fopen(name, "r");
    if (f) { if (fscanf(f, "%d", &v) != 1) v = def; fclose(f); }
    return v;
}

static inline void state_set(const char *name, int v)
{
    FILE *f = fopen(name, "w");
    if (f) { fprintf(f, "%d\n", v); fclose(f); }
}

/* UTF-16 (CE's wide strings) to plain text. */
static inline void wide_to_text(const uint16_t *w, char *out, size_t n)
{
    size_t i = 0;
    if (w) for (; w[i] && i + 1 < n; i++) out[i] = w[i] < 128 ? (char)w[i] : '?';
    out[i] = 0;
}
#endif
