/* Stand-in for CCMAPI.DLL, the native DLL of the CCM microphone-array device, which can't be had
 * here: a plain simulated device written from the Declares, constants and comments in src/.
 * Built by gcc into CCMAPI.DLL beside each built assembly (see ccmapi.targets). */
#include <math.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <unistd.h>

/* The error codes this stand-in returns, as src/CcmErrors.vb names them. */
#define ERRORS X(NONE, 0x0) X(NOT_OPENED, 0x20000309) X(DEVICE_IN_USE, 0x2000030E) \
    X(INVALID_PARAMETER, 0x20000103) X(PARAM_OUT_OF_RANGE, 0x20000207) X(IO_ACTIVE, 0x20000409) \
    X(BUFFER_TOO_SMALL, 0x20000411) X(INVALID_COEFFICIENT, 0x20000106) X(BAD_PATH, 0x20000425) \
    X(UNABLE_TO_OPEN_CONFIG, 0x20000424) X(UNABLE_TO_WRITE_CONFIG, 0x20000402) \
    X(CONFIG_INCOMPATIBLE, 0x20000203) X(CCM_POWER_OFF, 0x2000031A) \
    X(UNABLE_TO_OPEN_LOGFILE, 0x20000423) X(READ_TIMEOUT, 0x2000030A)
#define X(name, code) name = code,
enum { ERRORS };
#undef X
#define X(name, code) { code, "CCM_ERR_" #name },
static const struct { uint32_t code; const char *name; } errorNames[] = { ERRORS };
#undef X

/* Records the code as the last error and returns it. */
#define R(code) return last = (code)

#define MICS 8
#define MAX_FRAMES 1024
#define MAX_BLOCK 2048
#define FORMAT "CCM configuration 1"

/* The settings; the second of each pair is the frequency domain's, so index + d picks domain d. */
enum { RATE, BLOCK, BLOCK_FD, ON, ON_FD, LOG, LOG_FD, BUFFER_ON, BUFFER_ON_FD, BUFFER, BUFFER_FD,
       SKIP, SKIP_FD, TAKE, TAKE_FD, WINDOW, OVERLAP, POWER, SETTINGS };
enum { ANY, RATES, BLOCKS, FLAG, WINDOWS, FRAMES, TAKES };
static const struct { const char *name; int check; uint32_t initial; } table[SETTINGS] = {
    { "SampleRate", RATES, 50000 },
    { "TimeDomainBlockSize", BLOCKS, 1024 }, { "FrequencyDomainBlockSize", BLOCKS, 1024 },
    { "TimeDomainEnabled", FLAG, 1 }, { "FrequencyDomainEnabled", FLAG, 1 },
    { "TimeDomainLoggingEnabled", FLAG, 0 }, { "FrequencyDomainLoggingEnabled", FLAG, 0 },
    { "TimeDomainFrameBufferEnabled", FLAG, 1 }, { "FrequencyDomainFrameBufferEnabled", FLAG, 1 },
    { "TimeDomainFrameBufferSize", FRAMES, 16 }, { "FrequencyDomainFrameBufferSize", FRAMES, 16 },
    { "TimeDomainSkipFrames", ANY, 0 }, { "FrequencyDomainSkipFrames", ANY, 0 },
    { "TimeDomainTakeFrames", TAKES, 1 }, { "FrequencyDomainTakeFrames", TAKES, 1 },
    { "FrequencyDomainWindowType", WINDOWS, 0 }, { "FrequencyDomainOverlapEnabled", FLAG, 0 },
    { "PowerState", FLAG, 1 },
};
static const uint32_t rates[] = { 10000, 12500, 20000, 25000, 40000, 50000 };

static uint32_t v[SETTINGS], last, exceptions, opened, running, overflow;
static char logPath[260];
static double coefficients[MAX_BLOCK];
/* Each domain's frame buffer: the indices of the frames held, oldest at head. */
static uint64_t held[2][MAX_FRAMES], next[2];
static uint32_t head[2], count[2];
static double started, stopped;

static double now(void) {
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return t.tv_sec + t.tv_nsec / 1e9;
}

static uint32_t capacity(int d) { return v[BUFFER_ON + d] ? v[BUFFER + d] : 1; }
static uint32_t frameSize(int d) { return (d ? v[BLOCK_FD] / 2 : v[BLOCK]) * MICS; }
/* Samples from the start of one frame to the next: half a block with overlap on. */
static uint64_t hop(int d) { return d && v[OVERLAP] ? v[BLOCK_FD] / 2 : v[BLOCK + d]; }

static void stop(void) {
    if (running) stopped = now();
    running = 0;
}

static int valid(int check, uint32_t x) {
    switch (check) {
    case RATES:
        for (size_t i = 0; i < sizeof rates / sizeof *rates; i++) if (x == rates[i]) return 1;
        return 0;
    case BLOCKS: return x >= 64 && x <= MAX_BLOCK && !(x & (x - 1));
    case FLAG: return x <= 1;
    case WINDOWS: return x <= 3;
    }
    return 1;
}

static uint32_t set(int i, uint32_t x) {
    if (!opened) R(NOT_OPENED);
    if (running && i != POWER) R(IO_ACTIVE);
    if (!valid(table[i].check, x)) R(INVALID_PARAMETER);
    if (table[i].check == FRAMES ? !x || x > MAX_FRAMES : table[i].check == TAKES && !x) R(PARAM_OUT_OF_RANGE);
    v[i] = x;
    if (i == POWER && !x) stop();
    if (i != POWER) count[0] = count[1] = 0; /* held frames no longer match the settings */
    R(NONE);
}

static uint32_t get(int i, uint32_t *x) {
    if (!opened) R(NOT_OPENED);
    *x = v[i];
    R(NONE);
}

/* Moves every frame that has come due since the last call into its domain's buffer. */
static void update(void) {
    uint64_t passed = ((running ? now() : stopped) - started) * v[RATE];
    for (int d = 0; d < 2; d++) {
        for (; v[ON + d] && next[d] * hop(d) + v[BLOCK + d] <= passed; next[d]++) {
            if (next[d] % ((uint64_t)v[TAKE + d] + v[SKIP + d]) >= v[TAKE + d]) continue;
            if (count[d] == capacity(d)) { head[d] = (head[d] + 1) % MAX_FRAMES; count[d]--; overflow = 1; }
            held[d][(head[d] + count[d]++) % MAX_FRAMES] = next[d];
        }
    }
}

/* Microphone m hears a 1000 Hz sine, m samples late. */
static int32_t sample(uint64_t n, int m) {
    return (int32_t)lround(10000 * sin(2 * M_PI * 1000 * ((double)n - m) / v[RATE]));
}

static double window(uint32_t k, uint32_t n) {
    switch (v[WINDOW]) {
    case 1: return coefficients[k];
    case 2: return 0.54 - 0.46 * cos(2 * M_PI * k / (n - 1));
    case 3: return 0.5 - 0.5 * cos(2 * M_PI * k / (n - 1));
    }
    return 1;
}

/* Writes frame k of domain d into out. */
static void frame(int d, uint64_t k, uint32_t *out, uint32_t transpose) {
    uint32_t n = v[BLOCK + d];
    if (!d) {
        for (uint32_t i = 0; i < n; i++)
            for (int m = 0; m < MICS; m++) out[transpose ? m * n + i : i * MICS + m] = sample(k * n + i, m);
        return;
    }
    static double x[MAX_BLOCK], cosine[MAX_BLOCK], sine[MAX_BLOCK];
    uint64_t start = k * hop(d);
    for (uint32_t i = 0; i < n; i++) { cosine[i] = cos(2 * M_PI * i / n); sine[i] = sin(2 * M_PI * i / n); }
    for (int m = 0; m < MICS; m++) {
        for (uint32_t i = 0; i < n; i++) x[i] = sample(start + i, m) * window(i, n);
        for (uint32_t b = 0; b < n / 2; b++) {
            double re = 0, im = 0;
            for (uint32_t i = 0; i < n; i++) { re += x[i] * cosine[b * i % n]; im -= x[i] * sine[b * i % n]; }
            out[m * (n / 2) + b] = (uint32_t)lround(sqrt(re * re + im * im));
        }
    }
}

static uint32_t version(uint32_t *major, uint32_t *minor, uint32_t *build) {
    *major = 1;
    *minor = *build = 0;
    R(NONE);
}

static uint32_t text(char *out, uint32_t size, const char *s) {
    if (!opened) R(NOT_OPENED);
    if (strlen(s) >= size) R(BUFFER_TOO_SMALL);
    strcpy(out, s);
    R(NONE);
}

uint32_t CcmGetDllVersion(uint32_t *a, uint32_t *b, uint32_t *c) { return version(a, b, c); }
uint32_t CcmGetServiceVersion(uint32_t *a, uint32_t *b, uint32_t *c) { return version(a, b, c); }
uint32_t CcmGetFirmwareVersion(uint32_t *a, uint32_t *b, uint32_t *c) {
    if (!opened) R(NOT_OPENED);
    return version(a, b, c);
}
uint32_t CcmGetDescription(char *s, uint32_t size) { return text(s, size, "CCM stand-in: simulated device"); }
uint32_t CcmGetModel(char *s, uint32_t size) { return text(s, size, "CCM-STAND-IN"); }
uint32_t CcmGetSerialNumber(char *s, uint32_t size) { return text(s, size, "STAND-IN-0001"); }

uint32_t CcmGetMicrophoneCount(uint32_t *n) {
    if (!opened) R(NOT_OPENED);
    *n = MICS;
    R(NONE);
}

/* 4 x 2 grid, 20 mm apart: x, y, z in millimetres, microphone after microphone. */
uint32_t CcmGetMicrophoneCoordinates(uint32_t *buffer, uint32_t maxCoords, uint32_t *coordsAvail) {
    if (!opened) R(NOT_OPENED);
    *coordsAvail = MICS * 3;
    for (uint32_t i = 0; i < maxCoords && i < MICS * 3; i++)
        buffer[i] = i % 3 == 0 ? i / 3 % 4 * 20 : i % 3 == 1 ? i / 3 / 4 * 20 : 0;
    R(maxCoords < MICS * 3 ? BUFFER_TOO_SMALL : NONE);
}

uint32_t CcmOpen(void) {
    if (opened) R(DEVICE_IN_USE);
    for (int i = 0; i < SETTINGS; i++) v[i] = table[i].initial;
    for (int i = 0; i < MAX_BLOCK; i++) coefficients[i] = 1;
    logPath[0] = 0;
    running = overflow = count[0] = count[1] = 0;
    started = stopped = 0;
    opened = 1;
    R(NONE);
}

uint32_t CcmClose(void) {
    if (!opened) R(NOT_OPENED);
    stop();
    opened = 0;
    R(NONE);
}

#define SETTING(Name, i) \
    uint32_t CcmSet##Name(uint32_t x) { return set(i, x); } \
    uint32_t CcmGet##Name(uint32_t *x) { return get(i, x); }
SETTING(SampleRate, RATE)
SETTING(TimeDomainBlockSize, BLOCK)
SETTING(FrequencyDomainBlockSize, BLOCK_FD)
SETTING(TimeDomainEnabled, ON)
SETTING(FrequencyDomainEnabled, ON_FD)
SETTING(TimeDomainLoggingEnabled, LOG)
SETTING(FrequencyDomainLoggingEnabled, LOG_FD)
SETTING(TimeDomainFrameBufferEnabled, BUFFER_ON)
SETTING(FrequencyDomainFrameBufferEnabled, BUFFER_ON_FD)
SETTING(TimeDomainFrameBufferSize, BUFFER)
SETTING(FrequencyDomainFrameBufferSize, BUFFER_FD)
SETTING(TimeDomainSkipFrames, SKIP)
SETTING(FrequencyDomainSkipFrames, SKIP_FD)
SETTING(TimeDomainTakeFrames, TAKE)
SETTING(FrequencyDomainTakeFrames, TAKE_FD)
SETTING(FrequencyDomainWindowType, WINDOW)
SETTING(FrequencyDomainOverlapEnabled, OVERLAP)
uint32_t CcmSetPowerState(uint32_t state) { return set(POWER, state); }
uint32_t CcmPowerOff(void) { return set(POWER, 0); }

uint32_t CcmSetLogfilePath(const char *path) {
    if (!opened) R(NOT_OPENED);
    if (running) R(IO_ACTIVE);
    if (!*path || strlen(path) >= sizeof logPath) R(BAD_PATH);
    strcpy(logPath, path);
    R(NONE);
}

uint32_t CcmGetLogfilePath(char *path) {
    if (!opened) R(NOT_OPENED);
    strcpy(path, logPath);
    R(NONE);
}

uint32_t CcmSetFrequencyDomainCustomWindowCoefficients(const double *buffer, uint32_t maxCoeff, uint32_t *coeffAvail) {
    if (!opened) R(NOT_OPENED);
    if (running) R(IO_ACTIVE);
    *coeffAvail = v[BLOCK_FD];
    if (maxCoeff < *coeffAvail) R(BUFFER_TOO_SMALL);
    for (uint32_t i = 0; i < *coeffAvail; i++)
        if (!(buffer[i] >= 0 && buffer[i] <= 1)) R(INVALID_COEFFICIENT);
    memcpy(coefficients, buffer, *coeffAvail * sizeof *buffer);
    R(NONE);
}

uint32_t CcmStartInput(void) {
    if (!opened) R(NOT_OPENED);
    if (running) R(IO_ACTIVE);
    if (!v[POWER]) R(CCM_POWER_OFF);
    if (v[LOG] || v[LOG_FD]) {
        FILE *f = fopen(logPath, "ab");
        if (!f) R(UNABLE_TO_OPEN_LOGFILE);
        fclose(f);
    }
    count[0] = count[1] = next[0] = next[1] = overflow = 0;
    started = now();
    running = 1;
    R(NONE);
}

uint32_t CcmStopInput(void) {
    if (!opened) R(NOT_OPENED);
    stop();
    R(NONE);
}

static uint32_t available(int d, uint32_t *frames, int free) {
    if (!opened) R(NOT_OPENED);
    update();
    *frames = free ? capacity(d) - count[d] : count[d];
    R(NONE);
}
uint32_t CcmGetTimeDomainFramesAvailable(uint32_t *n) { return available(0, n, 0); }
uint32_t CcmGetFrequencyDomainFramesAvailable(uint32_t *n) { return available(1, n, 0); }
uint32_t CcmGetTimeDomainFrameBufferAvailable(uint32_t *n) { return available(0, n, 1); }
uint32_t CcmGetFrequencyDomainFrameBufferAvailable(uint32_t *n) { return available(1, n, 1); }

uint32_t CcmReadFrames(uint32_t *timeBuffer, uint32_t *frequencyBuffer, uint32_t timeElements,
                       uint32_t frequencyElements, uint32_t *timeRead, uint32_t *frequencyRead,
                       uint32_t transpose, uint32_t wait) {
    uint32_t *buffer[2] = { timeBuffer, frequencyBuffer }, elements[2] = { timeElements, frequencyElements };
    uint32_t *read[2] = { timeRead, frequencyRead };
    *timeRead = *frequencyRead = 0;
    if (!opened) R(NOT_OPENED);
    for (int d = 0; d < 2; d++)
        if (v[ON + d] && elements[d] && elements[d] < frameSize(d)) R(BUFFER_TOO_SMALL);
    double end = now() + 5;
    for (update(); wait; update()) {
        int ready = 1;
        for (int d = 0; d < 2; d++) if (v[ON + d] && elements[d] && !count[d]) ready = 0;
        if (ready) break;
        if (!running || now() > end) R(READ_TIMEOUT);
        usleep(1000);
    }
    FILE *log = v[LOG] || v[LOG_FD] ? fopen(logPath, "ab") : NULL;
    for (int d = 0; d < 2; d++) {
        for (uint32_t size = frameSize(d); v[ON + d] && count[d] && (*read[d] + 1) * size <= elements[d]; (*read[d])++) {
            uint32_t *out = buffer[d] + *read[d] * size;
            frame(d, held[d][head[d]], out, transpose);
            head[d] = (head[d] + 1) % MAX_FRAMES;
            count[d]--;
            if (log && v[LOG + d]) fwrite(out, sizeof *out, size, log);
        }
    }
    if (log) fclose(log);
    R(NONE);
}

uint32_t CcmGetStatus(int16_t *status, int32_t *valid) {
    if (!opened) R(NOT_OPENED);
    update();
    int full = count[0] == capacity(0) || count[1] == capacity(1);
    *status = (int16_t)(0x1000 | running | overflow << 1 | (running && (v[LOG] || v[LOG_FD])) << 13 | full << 15);
    *valid = 0xB003;
    R(NONE);
}

uint32_t CcmGetMemoryPercentUsed(uint32_t *used) {
    if (!opened) R(NOT_OPENED);
    update();
    *used = 0;
    for (int d = 0; d < 2; d++) if (count[d] * 100 / capacity(d) > *used) *used = count[d] * 100 / capacity(d);
    R(NONE);
}

uint32_t CcmSaveConfiguration(const char *file) {
    if (!opened) R(NOT_OPENED);
    FILE *f = fopen(file, "w");
    if (!f) R(UNABLE_TO_WRITE_CONFIG);
    fprintf(f, FORMAT "\n");
    for (int i = 0; i < POWER; i++) fprintf(f, "%s %u\n", table[i].name, v[i]);
    if (*logPath) fprintf(f, "LogfilePath %s\n", logPath);
    R(fclose(f) ? UNABLE_TO_WRITE_CONFIG : NONE);
}

uint32_t CcmLoadConfiguration(const char *file) {
    if (!opened) R(NOT_OPENED);
    if (running) R(IO_ACTIVE);
    FILE *f = fopen(file, "r");
    if (!f) R(UNABLE_TO_OPEN_CONFIG);
    char line[400], name[64];
    uint32_t error = CONFIG_INCOMPATIBLE;
    if (fgets(line, sizeof line, f) && !strcmp(line, FORMAT "\n")) {
        for (error = NONE; !error && fgets(line, sizeof line, f);) {
            int at = 0, i = 0;
            line[strcspn(line, "\r\n")] = 0;
            if (sscanf(line, "%63s %n", name, &at) < 1) continue;
            while (i < POWER && strcmp(name, table[i].name)) i++;
            error = !strcmp(name, "LogfilePath") ? CcmSetLogfilePath(line + at)
                  : i < POWER ? set(i, (uint32_t)strtoul(line + at, NULL, 10)) : CONFIG_INCOMPATIBLE;
        }
    }
    fclose(f);
    R(error);
}

/* A native exception can't cross into .NET here, so the flag is kept and every error is
 * reported by its code. */
void CcmSetExceptionsEnabled(uint32_t enabled) { exceptions = enabled; }
uint32_t CcmGetLastError(void) { return last; }
void CcmGetLastErrorString(char *err, uint32_t size) {
    for (size_t i = 0; i < sizeof errorNames / sizeof *errorNames; i++)
        if (errorNames[i].code == last && size) snprintf(err, size, "%s", errorNames[i].name);
}
