/* Stand-in for winmm.dll's wave input: device 0 "records" the 16-bit mono PCM WAV file named
   by WAVEIN_FILE, starting again at the file's end. Built 32-bit as libwinmm.so by mono32.sh. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <stdint.h>

typedef struct { int16_t wFormatTag, nChannels; int32_t nSamplesPerSec, nAvgBytesPerSec;
                 int16_t nBlockAlign, wBitsPerSample, cbSize; } WAVEFORMAT;
typedef struct { int32_t lpData, dwBufferLength, dwBytesRecorded, dwUser, dwFlags, dwLoops,
                 lpNext, Reserved; } WAVEHDR;
enum { BADDEVICEID = 2, NODRIVER = 6, BADFORMAT = 32, NOTSTARTED = 33, UNPREPARED = 34 };
enum { DONE = 1, PREPARED = 2 };

static int16_t *samples;
static long count, pos; /* pos lasts from one open to the next */
static int rate, started;

static int load(void) {
    const char *name = getenv("WAVEIN_FILE");
    FILE *f = name ? fopen(name, "rb") : NULL;
    char id[12];
    uint32_t n;
    int16_t fmt[8] = {0};
    free(samples);
    samples = NULL;
    count = 0;
    if (!f) return 0;
    if (fread(id, 1, 12, f) == 12 && !memcmp(id, "RIFF", 4) && !memcmp(id + 8, "WAVE", 4))
        while (fread(id, 1, 4, f) == 4 && fread(&n, 4, 1, f) == 1) {
            if (!memcmp(id, "data", 4)) {
                samples = malloc(n);
                count = samples ? (long)fread(samples, 2, n / 2, f) : 0;
                break;
            }
            if (!memcmp(id, "fmt ", 4) && n >= 16 && fread(fmt, 1, 16, f) == 16) n -= 16;
            fseek(f, n + (n & 1), SEEK_CUR);
        }
    fclose(f);
    memcpy(&rate, fmt + 2, 4);
    return fmt[0] == 1 && fmt[1] == 1 && fmt[7] == 16 && count > 0;
}

int waveInOpen(int32_t *h, int id, WAVEFORMAT *f, int cb, int inst, int flags) {
    if (id != 0) return BADDEVICEID;
    if (!load()) return NODRIVER;
    if (f->wFormatTag != 1 || f->nChannels != 1 || f->wBitsPerSample != 16 || f->nSamplesPerSec != rate)
        return BADFORMAT;
    *h = 1;
    started = 0;
    return 0;
}

int waveInGetErrorTextA(int err, char *text, int size) {
    const char *s = err == BADDEVICEID ? "There is only wave input device 0."
        : err == NODRIVER ? "WAVEIN_FILE is not a readable 16-bit mono PCM WAV file."
        : err == BADFORMAT ? "The format asked for is not that of WAVEIN_FILE."
        : err == NOTSTARTED ? "The device is not started."
        : err == UNPREPARED ? "The header is not prepared." : "Unknown error.";
    snprintf(text, size, "%s", s);
    return 0;
}

int waveInPrepareHeader(int h, WAVEHDR *hdr, int size) { hdr->dwFlags |= PREPARED; return 0; }
int waveInUnprepareHeader(int h, WAVEHDR *hdr, int size) { hdr->dwFlags &= ~PREPARED; return 0; }
int waveInStart(int h) { started = 1; return 0; }
int waveInStop(int h) { started = 0; return 0; }
int waveInReset(int h) { started = 0; return 0; }
int waveInClose(int h) { started = 0; return 0; }

int waveInAddBuffer(int h, WAVEHDR *hdr, int size) {
    int16_t *out = (int16_t *)(intptr_t)hdr->lpData;
    long i;
    if (!(hdr->dwFlags & PREPARED)) return UNPREPARED;
    if (!started) return NOTSTARTED;
    for (i = 0; i < hdr->dwBufferLength / 2; i++, pos++) out[i] = samples[pos % count];
    pos %= count;
    hdr->dwBytesRecorded = hdr->dwBufferLength & ~1;
    hdr->dwFlags |= DONE;
    return 0;
}
