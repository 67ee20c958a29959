/*
 * Stand-in for the instrument's native library and for the instrument itself.
 *
 * The real library is a Windows DLL that talks over TCP/IP to an RF voltage and current
 * measurement instrument; neither can be had here. This plain C library exports the entry
 * points that src/BDS2VbAPICls.vb declares, with the layouts that Mono marshals for its
 * structures, and simulates one instrument per index inside the library, with no network.
 * Its measurements come from a simulated load: SIM_LOAD_R ohm in series with SIM_LOAD_L henry,
 * driven at SIM_CURRENT ampere. Timestamps are systemDate = yyyymmdd, time = milliseconds
 * since midnight and hres = microseconds within that millisecond, on the instrument clock.
 */
#define _DEFAULT_SOURCE
#include <math.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <time.h>

/* Values of the message enum and constants of src/BDS2VbAPICls.vb. */
#define e_bds_bcerrSuccess 33554434
#define e_bds_bcerrNotConnected 33554435
#define e_bds_bcerrDataNotAvailable 33554456
#define e_bds_bcerrInvalidArgument 33554473
#define e_bds_bcerrInvalidHandle 33554474
#define e_bds_bcerrInvalidAttenIdB 33554476
#define e_bds_bcerrInvalidAttenVdB 33554477
#define e_bds_bcerrInvalidNumFunds 33554479
#define e_bds_bcerrFund1FreqOutofRange 33554480
#define e_bds_bcerrFund2FreqOutofRange 33554481
#define e_bds_bcerrFund3FreqOutofRange 33554482
#define e_bds_bcerrDataUpdateRateOutofRange 33554568
#define e_bds_bcerrStdConfigNotInitialized 33554569
#define e_bds_bcerrInvalidAverageWindowSize 33554570

#define BDS2_MAX_CLIENTS 4
#define BDS2_MAX_FUNDAMENTALS 3
#define BDS2_MAX_HARMONICS 5
#define BDS2_MAX_STATES 4
#define BDS2_MAX_ERROR_MES_SIZE 256
#define BDS2_DEFAULT_V_NOISE_LVL 2.5f
#define BDS2_DEFAULT_I_NOISE_LVL 0.03f
#define BDS2_STD_MIN_DATA_UPDATE_RATE 2
#define BDS2_STD_MAX_DATA_UPDATE_RATE 600000
#define BDS2_MAX_NUM_DATA_SETS 60
#define BDS2_STD_MIN_FREQ 308000
#define BDS2_STD_MAX_FREQ 252000000
#define BDS2_AVG_MAX_WIN_SIZE_SIMPLE 16

enum { e_bds2StatusIdle = 0, e_bds2StatusAGCOff = 1 };
enum { e_bds2_receiver = 2 };
enum { e_bds2AGC_ON = 1 };
enum { e_bds2ResetDelay10ms = 10 };
enum { e_bds2Attn6dB = 6, e_bds2Attn30dB = 30 };
enum { e_bds2_10kHz = 2 };

#define SIM_LOAD_R 50.0
#define SIM_LOAD_L 0.5e-6
#define SIM_CURRENT 2.0
#define SIM_VERSION_DATE 20261216
#define SIM_DEFAULT_UPDATE_RATE 100 /* ms, inside the data update rate's range */

typedef struct { char name[BDS2_MAX_ERROR_MES_SIZE]; int16_t major, minor; int32_t versionDate; } VersionInfo;
typedef struct { int16_t year, month, day, hours, minutes, seconds, millis, usec; } DateAndTime;
typedef struct { int32_t componentId; char componentName[128], model[128], serialNumber[128]; } SystemInfo;
typedef struct { uint8_t isAGCOn, attnVdB, attnIdB, resetDelayms; } AttnConfig;
typedef struct { uint32_t isAverageEnabled, averageWindowSize; } AvgConfig;
typedef struct { uint32_t numFunds, pulseTriggerDelay, dataUpdateRate, numStates, pulsePeriod; } StdConfig;
typedef struct {
    uint32_t freqHz, harmSel[BDS2_MAX_HARMONICS], intermodFund2, intermodSel, detFilter;
    float vNoiseLevel, iNoiseLevel;
    uint32_t viTracking, measMode, trackingMode, stateFreqHz[BDS2_MAX_STATES];
} Fundamental;
typedef struct { Fundamental fund[BDS2_MAX_FUNDAMENTALS]; } Fundamentals;
typedef struct { uint32_t trkStateDelay, trkStateDuration, trkStateNumberOfFrames; } MultiState;
typedef struct { MultiState state[BDS2_MAX_STATES]; } MultiStates;
typedef struct { int32_t systemDate, time, hres; } Timestamp;
typedef struct { uint32_t status; uint16_t numMeas; Timestamp timestamp; uint8_t numAvg[BDS2_MAX_FUNDAMENTALS]; } StdDatasetHeader;
typedef struct {
    char fnum, hnum, inum, snum, attnV, attnI;
    uint32_t freq;
    float voltage, current, phase;
    double Zmag, R, X, delPower, fwdPower;
    uint32_t rflPower;
} VIMeas;
typedef struct { int32_t ErrorCode; char ErrorMessage[BDS2_MAX_ERROR_MES_SIZE]; } ErrorData;

typedef struct {
    int powered, connected, configured, scanning;
    int64_t clockOffsetUs;
    AttnConfig attn;
    AvgConfig avg;
    StdConfig std;
    Fundamentals funds;
    MultiStates states;
    int64_t scanStartUs, scanStopUs;
    uint32_t scanRate;
    int64_t taken;
} Instrument;

static Instrument inst[BDS2_MAX_CLIENTS];

static int64_t utc_now_us(void)
{
    struct timespec ts;
    clock_gettime(CLOCK_REALTIME, &ts);
    return (int64_t)ts.tv_sec * 1000000 + ts.tv_nsec / 1000;
}

static void power_on(Instrument *p)
{
    memset(p, 0, sizeof *p);
    p->powered = 1;
    p->attn.isAGCOn = e_bds2AGC_ON;
    p->attn.resetDelayms = e_bds2ResetDelay10ms;
    p->avg.averageWindowSize = 1;
}

/* The instrument behind a valid, connected index, or NULL with the status in *rsp. */
static Instrument *connected(int index, int *rsp)
{
    if (index < 0 || index >= BDS2_MAX_CLIENTS) { *rsp = e_bds_bcerrInvalidHandle; return NULL; }
    if (!inst[index].connected) { *rsp = e_bds_bcerrNotConnected; return NULL; }
    *rsp = e_bds_bcerrSuccess;
    return &inst[index];
}

static void fill_version(VersionInfo *v, const char *name)
{
    memset(v, 0, sizeof *v);
    snprintf(v->name, sizeof v->name, "%s", name);
    v->major = 1;
    v->minor = 0;
    v->versionDate = SIM_VERSION_DATE;
}

int bds2dll_getDLLRevision(VersionInfo *v)
{
    fill_version(v, "BDS2 stand-in library");
    return e_bds_bcerrSuccess;
}

int bds2dll_finalize(void)
{
    memset(inst, 0, sizeof inst);
    return e_bds_bcerrSuccess;
}

int bds2dll_connectTCPIP(int index, char *host, int timeoutMillis)
{
    (void)timeoutMillis;
    if (index < 0 || index >= BDS2_MAX_CLIENTS) return e_bds_bcerrInvalidHandle;
    if (host == NULL || host[0] == '\0') return e_bds_bcerrInvalidArgument;
    Instrument *p = &inst[index];
    if (!p->powered) power_on(p);
    p->connected = 1;
    return e_bds_bcerrSuccess;
}

int bds2dll_disconnect(int index)
{
    int rsp;
    Instrument *p = connected(index, &rsp);
    if (p) p->connected = p->scanning = 0;
    return rsp;
}

int bds2dll_getBDS2Revision(int index, VersionInfo *v)
{
    int rsp;
    if (!connected(index, &rsp)) return rsp;
    fill_version(v, "BDS2 simulated instrument");
    return rsp;
}

int bds2dll_setSystemTime(int index, DateAndTime *t)
{
    int rsp;
    Instrument *p = connected(index, &rsp);
    if (!p) return rsp;
    struct tm tm = { .tm_year = t->year - 1900, .tm_mon = t->month - 1, .tm_mday = t->day,
                     .tm_hour = t->hours, .tm_min = t->minutes, .tm_sec = t->seconds };
    int64_t us = (int64_t)timegm(&tm) * 1000000 + t->millis * 1000 + t->usec;
    p->clockOffsetUs = us - utc_now_us();
    return rsp;
}

static void split_us(int64_t us, struct tm *tm, int *usInSecond)
{
    time_t s = (time_t)(us / 1000000);
    *usInSecond = (int)(us % 1000000);
    if (*usInSecond < 0) { *usInSecond += 1000000; s--; }
    gmtime_r(&s, tm);
}

int bds2dll_getSystemTime(int index, DateAndTime *t)
{
    int rsp, usec;
    struct tm tm;
    Instrument *p = connected(index, &rsp);
    if (!p) return rsp;
    split_us(utc_now_us() + p->clockOffsetUs, &tm, &usec);
    t->year = tm.tm_year + 1900;
    t->month = tm.tm_mon + 1;
    t->day = tm.tm_mday;
    t->hours = tm.tm_hour;
    t->minutes = tm.tm_min;
    t->seconds = tm.tm_sec;
    t->millis = usec / 1000;
    t->usec = usec % 1000;
    return rsp;
}

int bds2dll_getSystemInfo(int index, SystemInfo *info)
{
    int rsp;
    if (!connected(index, &rsp)) return rsp;
    memset(info, 0, sizeof *info);
    info->componentId = e_bds2_receiver;
    snprintf(info->componentName, sizeof info->componentName, "Simulated receiver");
    snprintf(info->model, sizeof info->model, "BDS2-SIM");
    snprintf(info->serialNumber, sizeof info->serialNumber, "SIM%06d", 1000 + index);
    return rsp;
}

int bds2dll_initAttenuation(int index, AttnConfig *a)
{
    int rsp;
    Instrument *p = connected(index, &rsp);
    if (!p) return rsp;
    a->isAGCOn = e_bds2AGC_ON;
    a->attnVdB = a->attnIdB = 0;
    a->resetDelayms = e_bds2ResetDelay10ms;
    p->attn = *a;
    return rsp;
}

static int is_attenuation(uint8_t dB)
{
    return dB <= e_bds2Attn30dB && dB % e_bds2Attn6dB == 0;
}

int bds2dll_setAttenuation(int index, AttnConfig *a)
{
    int rsp;
    Instrument *p = connected(index, &rsp);
    if (!p) return rsp;
    if (!is_attenuation(a->attnVdB)) return e_bds_bcerrInvalidAttenVdB;
    if (!is_attenuation(a->attnIdB)) return e_bds_bcerrInvalidAttenIdB;
    p->attn = *a;
    return rsp;
}

int bds2dll_getAttenuation(int index, AttnConfig *a)
{
    int rsp;
    Instrument *p = connected(index, &rsp);
    if (p) *a = p->attn;
    return rsp;
}

int bds2dll_setAvgConfig(int index, AvgConfig *c)
{
    int rsp;
    Instrument *p = connected(index, &rsp);
    if (!p) return rsp;
    if (c->isAverageEnabled && (c->averageWindowSize < 1 || c->averageWindowSize > BDS2_AVG_MAX_WIN_SIZE_SIMPLE))
        return e_bds_bcerrInvalidAverageWindowSize;
    p->avg = *c;
    return rsp;
}

int bds2dll_getAvgConfig(int index, AvgConfig *c)
{
    int rsp;
    Instrument *p = connected(index, &rsp);
    if (p) *c = p->avg;
    return rsp;
}

static int store_std_config(Instrument *p, StdConfig *cfg, Fundamentals *funds, MultiStates *states)
{
    p->std = *cfg;
    p->funds = *funds;
    p->states = *states;
    p->configured = 1;
    return e_bds_bcerrSuccess;
}

int bds2dll_initStdConfig(int index, StdConfig *cfg, Fundamentals *funds, MultiStates *states)
{
    int rsp;
    Instrument *p = connected(index, &rsp);
    if (!p) return rsp;
    memset(cfg, 0, sizeof *cfg);
    memset(funds, 0, sizeof *funds);
    memset(states, 0, sizeof *states);
    cfg->numFunds = 1;
    cfg->dataUpdateRate = SIM_DEFAULT_UPDATE_RATE;
    for (int i = 0; i < BDS2_MAX_FUNDAMENTALS; i++) {
        funds->fund[i].detFilter = e_bds2_10kHz;
        funds->fund[i].vNoiseLevel = BDS2_DEFAULT_V_NOISE_LVL;
        funds->fund[i].iNoiseLevel = BDS2_DEFAULT_I_NOISE_LVL;
    }
    funds->fund[0].freqHz = 13560000;
    return store_std_config(p, cfg, funds, states);
}

int bds2dll_setStdConfig(int index, StdConfig *cfg, Fundamentals *funds, MultiStates *states)
{
    int rsp;
    Instrument *p = connected(index, &rsp);
    if (!p) return rsp;
    if (cfg->numFunds < 1 || cfg->numFunds > BDS2_MAX_FUNDAMENTALS) return e_bds_bcerrInvalidNumFunds;
    for (uint32_t i = 0; i < cfg->numFunds; i++)
        if (funds->fund[i].freqHz < BDS2_STD_MIN_FREQ || funds->fund[i].freqHz > BDS2_STD_MAX_FREQ)
            return e_bds_bcerrFund1FreqOutofRange + (int)i;
    if (cfg->dataUpdateRate < BDS2_STD_MIN_DATA_UPDATE_RATE || cfg->dataUpdateRate > BDS2_STD_MAX_DATA_UPDATE_RATE)
        return e_bds_bcerrDataUpdateRateOutofRange;
    return store_std_config(p, cfg, funds, states);
}

int bds2dll_getStdConfig(int index, StdConfig *cfg, Fundamentals *funds, MultiStates *states)
{
    int rsp;
    Instrument *p = connected(index, &rsp);
    if (!p) return rsp;
    if (!p->configured) return e_bds_bcerrStdConfigNotInitialized;
    *cfg = p->std;
    *funds = p->funds;
    *states = p->states;
    return rsp;
}

int bds2dll_startScan(int index)
{
    int rsp;
    Instrument *p = connected(index, &rsp);
    if (!p) return rsp;
    if (!p->configured) return e_bds_bcerrStdConfigNotInitialized;
    p->scanning = 1;
    p->scanStartUs = utc_now_us();
    p->scanRate = p->std.dataUpdateRate;
    p->taken = 0;
    return rsp;
}

int bds2dll_stopScan(int index)
{
    int rsp;
    Instrument *p = connected(index, &rsp);
    if (p && p->scanning) {
        p->scanning = 0;
        p->scanStopUs = utc_now_us();
    }
    return rsp;
}

/* Datasets made since the scan started; the oldest beyond BDS2_MAX_NUM_DATA_SETS are lost. */
static int64_t waiting(Instrument *p)
{
    if (p->scanRate == 0) return 0;
    int64_t end = p->scanning ? utc_now_us() : p->scanStopUs;
    int64_t made = (end - p->scanStartUs) / ((int64_t)p->scanRate * 1000);
    if (made - p->taken > BDS2_MAX_NUM_DATA_SETS) p->taken = made - BDS2_MAX_NUM_DATA_SETS;
    return made - p->taken;
}

int bds2dll_getStdNumMeasurements(int index, int *num)
{
    int rsp;
    Instrument *p = connected(index, &rsp);
    if (p) *num = (int)waiting(p);
    return rsp;
}

int bds2dll_getStdSingleDataset(int index, StdDatasetHeader *h, VIMeas *m)
{
    int rsp, usec;
    struct tm tm;
    Instrument *p = connected(index, &rsp);
    if (!p) return rsp;
    if (waiting(p) == 0) return e_bds_bcerrDataNotAvailable;
    p->taken++;
    int64_t at = p->scanStartUs + p->taken * p->scanRate * 1000 + p->clockOffsetUs;

    memset(h, 0, sizeof *h);
    h->status = p->attn.isAGCOn ? e_bds2StatusIdle : e_bds2StatusAGCOff;
    h->numMeas = 1;
    split_us(at, &tm, &usec);
    h->timestamp.systemDate = (tm.tm_year + 1900) * 10000 + (tm.tm_mon + 1) * 100 + tm.tm_mday;
    h->timestamp.time = ((tm.tm_hour * 60 + tm.tm_min) * 60 + tm.tm_sec) * 1000 + usec / 1000;
    h->timestamp.hres = usec % 1000;
    for (uint32_t i = 0; i < p->std.numFunds && i < BDS2_MAX_FUNDAMENTALS; i++)
        h->numAvg[i] = p->avg.isAverageEnabled ? (uint8_t)p->avg.averageWindowSize : 1;

    double f = p->funds.fund[0].freqHz;
    double X = 2 * M_PI * f * SIM_LOAD_L;
    double Zmag = hypot(SIM_LOAD_R, X);
    double phase = atan2(X, SIM_LOAD_R);
    double V = SIM_CURRENT * Zmag;
    double del = V * SIM_CURRENT * cos(phase);
    /* |reflection coefficient|^2 of the load against 50 ohm */
    double g2 = (pow(SIM_LOAD_R - 50, 2) + X * X) / (pow(SIM_LOAD_R + 50, 2) + X * X);
    uint32_t rfl = (uint32_t)lround(del * g2 / (1 - g2));

    memset(m, 0, sizeof *m);
    m->fnum = 1;
    m->attnV = (char)p->attn.attnVdB;
    m->attnI = (char)p->attn.attnIdB;
    m->freq = p->funds.fund[0].freqHz;
    m->voltage = (float)V;
    m->current = (float)SIM_CURRENT;
    m->phase = (float)(phase * 180 / M_PI);
    m->Zmag = V / SIM_CURRENT;
    m->R = m->Zmag * cos(phase);
    m->X = m->Zmag * sin(phase);
    m->delPower = del;
    m->fwdPower = del + rfl;
    m->rflPower = rfl;
    return rsp;
}

static const struct { int code; const char *text; } messages[] = {
    { e_bds_bcerrSuccess, "Success" },
    { e_bds_bcerrNotConnected, "The instrument is not connected" },
    { e_bds_bcerrDataNotAvailable, "No dataset is available" },
    { e_bds_bcerrInvalidArgument, "Invalid argument" },
    { e_bds_bcerrInvalidHandle, "Invalid instrument index" },
    { e_bds_bcerrInvalidAttenIdB, "Invalid current attenuation" },
    { e_bds_bcerrInvalidAttenVdB, "Invalid voltage attenuation" },
    { e_bds_bcerrInvalidNumFunds, "Invalid number of fundamentals" },
    { e_bds_bcerrFund1FreqOutofRange, "Fundamental 1 frequency out of range" },
    { e_bds_bcerrFund2FreqOutofRange, "Fundamental 2 frequency out of range" },
    { e_bds_bcerrFund3FreqOutofRange, "Fundamental 3 frequency out of range" },
    { e_bds_bcerrDataUpdateRateOutofRange, "Data update rate out of range" },
    { e_bds_bcerrStdConfigNotInitialized, "Standard configuration not initialized" },
    { e_bds_bcerrInvalidAverageWindowSize, "Invalid average window size" },
};

int bds2dll_getLastError(ErrorData *e)
{
    for (size_t i = 0; i < sizeof messages / sizeof messages[0]; i++)
        if (messages[i].code == e->ErrorCode) {
            snprintf(e->ErrorMessage, sizeof e->ErrorMessage, "%s", messages[i].text);
            return e_bds_bcerrSuccess;
        }
    return -1;
}
