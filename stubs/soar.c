/* soar.c: a plain stand-in for soar.dll, the driver of the bus card, so that the library runs
   without hardware. It is NOT the real driver: it emulates one card with a few channels, loops
   what the A429/A717 transmitters, the 1553 bus controller and the RT emulator send back to the
   receive and bus-monitor "latest" calls, and records that traffic to a log file of its own
   simple binary format (a header, then AF_GNM records) that the log-file calls read back.
   Times are milliseconds. Built into libsoar.so by src/DorbeRen.vbproj. */
#include <stdint.h>
#include <stddef.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>

typedef int32_t BOOL32;
typedef struct { uint32_t handle; } AF_HANDLE;
typedef struct { char descr[64]; char serial[64]; int32_t status, id, version, reserved1;
                 int32_t reserved2[16], reserved3[16], reserved4[16]; } AF_DevInfo;
typedef struct { uint32_t age, count, last_interval, received_at; int32_t label, sdi, data, ssm, parity;
                 uint32_t raw; int32_t status; } AF_A429Word;
typedef struct { uint32_t age, count, last_interval, received_at;
                 uint16_t subframe, index, raw, status, func_ref; } AF_A717Word;
typedef struct { uint32_t cw_time; int32_t words; int16_t word[36]; int16_t status[36]; } AF_1553Message;
typedef struct { uint32_t time_ticks; int32_t type; int32_t channel; AF_A429Word a429; AF_A717Word a717;
                 int32_t ms1553_rt, ms1553_sa; BOOL32 ms1553_mode_dir; int32_t ms1553_mode_code;
                 AF_1553Message ms1553; int32_t funcno; } AF_GNM;
typedef struct { int32_t interword_gap, speed_control, channel_speed, output_amplitude, minor_cycle_period,
                 set_flags, new_set; BOOL32 parity_control; } AF_A429TxParams;
typedef struct { int32_t word_index, func_ref, func_operation, reserved3; } AF_A429TxSequenceEntry;
typedef struct { int32_t word_rate; BOOL32 external_clock; int32_t amplitude; } AF_A717TxParams;
typedef struct { uint16_t word_index, sync_pattern; } AF_A717TxSequenceEntry;
typedef struct { uint16_t barker_code1, barker_code2, barker_code3, barker_code4; int32_t word_rate;
                 BOOL32 sync_policy; } AF_A717RxParams;
typedef struct { uint32_t minor_cycle_period; uint16_t img; } AF_1553BCParams;
typedef struct { int32_t rt; BOOL32 txrx; int32_t subaddress; int32_t dataword_count; uint16_t raw; uint16_t status; } AF_1553CommandWord;
typedef struct { uint16_t word; int16_t status; } AF_1553DataWord;
typedef struct { BOOL32 rt2rt; uint32_t words; AF_1553CommandWord cw1, cw2; AF_1553DataWord dataword[32]; } AF_1553BCMsg;
typedef struct { BOOL32 clear; int32_t rt, message_error, instrumentation, service_request, reserved1, reserved2,
                 reserved3, broadcast_received, busy, subsystem_flag, dbc_acceptance, terminal_flag;
                 uint16_t raw, status; } AF_1553StatusWord;
typedef struct { uint32_t age, count, last_interval, received_at; int32_t rt, subaddress; AF_1553CommandWord command;
                 int32_t dataword_count; AF_1553DataWord dataword[32]; int32_t status_info; AF_1553StatusWord status;
                 int16_t message_status; } AF_1553Msg_Receive_Mod;
typedef struct { uint32_t age, count, last_interval, received_at; int32_t rt, subaddress; BOOL32 command_rx_valid;
                 AF_1553CommandWord command_rx, command_tx; AF_1553StatusWord status_tx; int32_t dataword_count;
                 AF_1553DataWord dataword[32]; int32_t status_rx_info; AF_1553StatusWord status_rx;
                 int16_t message_status; } AF_1553Msg_Transmit_Mod;
typedef struct { uint32_t age, count, last_interval, received_at; int32_t rt, mode_code; BOOL32 direction;
                 AF_1553CommandWord command; AF_1553DataWord dataword; int32_t status_info; AF_1553StatusWord status;
                 int16_t message_status; } AF_1553Msg_Mode;
typedef struct { uint32_t v[16]; } AF_1553RTInfo; /* per bus A then B: rx cmd, tx cmd, status clear, status error (count, age) */
typedef void (*A429WordNotify)(int32_t channel, uint32_t word, int32_t status);
typedef void (*FuncNotifyCb)(int16_t func, int32_t index, uint32_t data);

_Static_assert(sizeof(AF_GNM) == 256, "AF_GNM");
_Static_assert(sizeof(AF_1553Msg_Transmit_Mod) == 320, "Transmit_Mod");

#define EXPORT __attribute__((visibility("default")))
#define E_HANDLE   ((int)0x80000004)
#define E_ARGS     ((int)0x80000006)
#define E_NODATA   ((int)0x80000009)
#define E_FILE     ((int)0x8000000E)
#define E_FORMAT   ((int)0x80000010)
#define E_EOF      ((int)0x80000011)
#define E_KEY      ((int)0x80000014)
#define E_NODEVICE ((int)0x80000050)

/* The card: serial 80507001 is named "USB 429/1553" by Device.vb. */
#define SERIAL "80507001"
#define N_A429RX 2
#define N_A429TX 2
#define N_A717RX 1
#define N_A717TX 1
#define N_1553 1
#define DEV_HANDLE 0x50A1u
#define LOG_HANDLE 0x10000u
#define MAXLOG 8
#define MAXSET 16      /* A429 sets per channel */
#define MAXSET717 4
#define MAXW 512       /* A429 words per set */
#define MAXSEQ 2048
#define MAXBC 128      /* 1553 BC messages per slot */
#define MAXRTSET 4
#define W717 4096      /* most words in one A717 subframe */
#define NFUNC 16

enum { T_A429RX, T_A429TX, T_1553RX, T_1553TX, T_1553MODE, T_1553BAD, T_A717RX, T_A717TX, T_FUNC };
enum { W_CMD1, W_CMD2, W_STATUS, W_DATA };   /* low two bits of a 1553 word status */

/* ---- what the receivers / bus monitor have seen (kept for the device and for each open log) */
typedef struct { uint32_t count, at, interval, errors; } Cnt;
typedef struct { Cnt c; uint32_t raw; int32_t status; } S429;
typedef struct { Cnt c; uint16_t raw, status; } S717;
typedef struct { Cnt c; AF_1553Message m; } S1553;
typedef struct {
    S429 a429[2][2][256][4];              /* [rx/tx][channel][label][sdi] */
    S717 a717[2][1][4][W717];             /* [rx/tx][channel][subframe][word] */
    S1553 m1553[N_1553][3][32][32];       /* [channel][rx/tx/mode][rt][subaddress or mode code] */
    uint32_t rtinfo[N_1553][32][16];      /* counts at even indexes, times at odd ones */
    uint32_t chprop[N_1553][7];
    uint32_t msgs;
} Seen;

/* ---- what the transmitters were loaded with */
typedef struct { int on; uint32_t t0; uint64_t j; } Sched;
typedef struct { uint32_t words[MAXW]; int32_t seq[MAXSEQ]; int nseq, nminor; AF_A429TxParams p; } Set429;
typedef struct { Set429 set[MAXSET]; int enabled, active; Sched s; } Tx429;
typedef struct { uint16_t words[4 * W717]; AF_A717TxSequenceEntry seq[4 * W717]; int nseq; } Set717;
typedef struct { Set717 set[MAXSET717]; int enabled, active, rate; Sched s; } Tx717;
typedef struct { AF_1553BCMsg msg[MAXBC]; int nmsg; int32_t seq[MAXSEQ]; uint8_t busb[MAXSEQ]; int nseq, nminor;
                 AF_1553BCParams p; } Slot;
typedef struct { Slot slot[2]; int enabled, active, build; Sched s; } BC;
typedef struct { int bus, slot, has_sw; AF_1553StatusWord sw; AF_1553DataWord data[MAXRTSET][32][32];
                 AF_1553DataWord mode[MAXRTSET][32]; } RTE;
typedef struct { int mask, enabled, logged, n, idx; int32_t data[256]; } Func;

static struct {
    int open, running;
    struct timespec start;
    Seen seen;
    Tx429 tx429[N_A429TX];
    int rx429_on[N_A429RX], rx717_on[N_A717RX], bm_on[N_1553];
    Tx717 tx717[N_A717TX];
    BC bc[N_1553];
    RTE rte[N_1553][32];
    Func func[NFUNC];
    A429WordNotify rx_notify, tx_notify;
    FuncNotifyCb func_notify;
    FILE *log;
    uint32_t log_t0;
    int8_t f429[2][2][256], f717[2][1][4][W717], f1553[N_1553][3][32][32];
    int all429[2][2], all717[2][1], all1553[N_1553];
    int pumping;
} dev;

typedef struct { int used; AF_GNM *rec; int n, pos; uint32_t len, now; int32_t counts[5]; Seen *seen; } Log;
static Log logs[MAXLOG];

static const char MAGIC[8] = "SOARLOG1";
static const int32_t COUNTS[5] = { N_1553, N_A429RX, N_A429TX, N_A717RX, N_A717TX };

static int is_dev(AF_HANDLE h) { return dev.open && h.handle == DEV_HANDLE; }
static Log *get_log(AF_HANDLE h)
{
    uint32_t i = h.handle - LOG_HANDLE;
    return (h.handle >= LOG_HANDLE && i < MAXLOG && logs[i].used) ? &logs[i] : NULL;
}
static int ok(AF_HANDLE h) { return is_dev(h) || get_log(h) != NULL; }

static uint32_t now_ms(void)
{
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return (uint32_t)((t.tv_sec - dev.start.tv_sec) * 1000 + (t.tv_nsec - dev.start.tv_nsec) / 1000000);
}

/* Paths may come with backslashes (the library's Windows habit): use them as '/'. */
static FILE *open_path(const char *name, const char *mode)
{
    char p[1024];
    size_t i;
    if (!name || !*name) return NULL;
    for (i = 0; name[i] && i < sizeof p - 1; i++) p[i] = name[i] == '\\' ? '/' : name[i];
    p[i] = 0;
    return fopen(p, mode);
}

static int odd_parity(uint32_t w) { return __builtin_popcount(w) & 1; }
static int words_717(int rate)
{
    static const int n[] = { 64, 32, 64, 96, 128, 192, 256, 384, 512, 768, 1024, 1536, 2048, 3072, 4096 };
    return rate >= 0 && rate <= 14 ? n[rate] : 64;
}

/* ------------------------------------------------------------------ recording what was seen */

static void count(Cnt *c, uint32_t t) { if (c->count) c->interval = t - c->at; c->at = t; c->count++; }

/* One bus message changes the RT info and channel counters of the bus monitor. */
static void apply_1553(Seen *s, const AF_GNM *g)
{
    const AF_1553Message *m = &g->ms1553;
    int i, ch = g->channel, ncmd = 0, nst = 0, bad = 0, bcast = 0;
    uint32_t t = g->time_ticks;
    s->chprop[ch][0]++;
    if (g->type == T_1553BAD) { s->chprop[ch][5]++; return; }
    for (i = 0; i < m->words && i < 36; i++) {
        uint16_t raw = (uint16_t)m->word[i], st = (uint16_t)m->status[i];
        int rt = raw >> 11, bus = (st & 0x20) ? 8 : 0, k = -1;
        if (st & 0x18) bad = 1;
        if ((st & 3) == W_CMD1 || (st & 3) == W_CMD2) {
            k = bus + ((raw >> 10) & 1 ? 2 : 0);
            if (rt == 31) bcast = 1; else ncmd++;
        } else if ((st & 3) == W_STATUS) {
            k = bus + (((raw & 0x7FF) == 0 && !(st & 0x18)) ? 4 : 6);
            nst++;
        }
        if (k >= 0) { s->rtinfo[ch][rt][k]++; s->rtinfo[ch][rt][k + 1] = t; }
    }
    /* total, full ok, full error, missing ok, missing error, malformed, lost sync */
    if (nst < ncmd) s->chprop[ch][4]++;
    else if (bcast) s->chprop[ch][3]++;
    else s->chprop[ch][bad ? 2 : 1]++;
}

static void apply(Seen *s, const AF_GNM *g)
{
    int c = g->channel;
    s->msgs++;
    switch (g->type) {
    case T_A429RX: case T_A429TX: {
        S429 *e = &s->a429[g->type][c][g->a429.raw & 0xFF][(g->a429.raw >> 8) & 3];
        count(&e->c, g->time_ticks);
        if (g->a429.status & 1) e->c.errors++;
        e->raw = g->a429.raw;
        e->status = g->a429.status;
        break;
    }
    case T_A717RX: case T_A717TX: {
        S717 *e = &s->a717[g->type - T_A717RX][c][g->a717.subframe & 3][g->a717.index % W717];
        count(&e->c, g->time_ticks);
        e->raw = g->a717.raw;
        e->status = g->a717.status;
        break;
    }
    case T_1553RX: case T_1553TX: case T_1553MODE: {
        int key = g->type == T_1553MODE ? g->ms1553_mode_code : g->ms1553_sa;
        S1553 *e = &s->m1553[c][g->type - T_1553RX][g->ms1553_rt & 31][key & 31];
        count(&e->c, g->time_ticks);
        e->m = g->ms1553;
    }   /* fall through */
    case T_1553BAD:
        apply_1553(s, g);
        break;
    }
}

static int logged(const AF_GNM *g)
{
    int c = g->channel, f = -1, all = 0;
    switch (g->type) {
    case T_A429RX: case T_A429TX:
        f = dev.f429[g->type][c][g->a429.raw & 0xFF]; all = dev.all429[g->type][c]; break;
    case T_A717RX: case T_A717TX:
        f = dev.f717[g->type - T_A717RX][c][g->a717.subframe & 3][g->a717.index % W717];
        all = dev.all717[g->type - T_A717RX][c]; break;
    case T_1553RX: case T_1553TX: case T_1553MODE:
        f = dev.f1553[c][g->type - T_1553RX][g->ms1553_rt & 31]
                     [(g->type == T_1553MODE ? g->ms1553_mode_code : g->ms1553_sa) & 31];
        /* fall through */
    case T_1553BAD:
        all = dev.all1553[c]; break;
    case T_FUNC:
        return dev.func[g->funcno].logged;
    }
    return f >= 0 ? f : all != 2;    /* AF_LOG_DEFAULT and AF_LOG_ALL log, AF_LOG_NONE does not */
}

/* Everything the card sends or receives goes through here: seen, logged, notified. */
static void emit(AF_GNM *g)
{
    apply(&dev.seen, g);
    if (dev.log && logged(g)) {
        AF_GNM r = *g;
        r.time_ticks -= dev.log_t0;
        if (r.type <= T_1553BAD && r.type >= T_1553RX) r.ms1553.cw_time = r.time_ticks;
        fwrite(&r, sizeof r, 1, dev.log);
    }
    if (g->type == T_A429RX && dev.rx_notify) dev.rx_notify(g->channel, g->a429.raw, g->a429.status);
    if (g->type == T_A429TX && dev.tx_notify) dev.tx_notify(g->channel, g->a429.raw, g->a429.status);
}

static int log_start(const char *name)
{
    if (dev.log) return 0;
    dev.log = open_path(name, "wb");
    if (!dev.log) return E_FILE;
    fwrite(MAGIC, sizeof MAGIC, 1, dev.log);
    fwrite(COUNTS, sizeof COUNTS, 1, dev.log);
    dev.log_t0 = dev.running ? now_ms() : 0;
    return 0;
}

static void log_stop(void) { if (dev.log) fclose(dev.log); dev.log = NULL; }

/* ------------------------------------------------------------------ what the transmitters send */

static void send429(int ch, uint32_t raw, uint32_t t)
{
    Set429 *s = &dev.tx429[ch].set[dev.tx429[ch].active];
    AF_GNM g;
    uint32_t w = raw;
    int hs = s->p.channel_speed ? 0x40 : 0;
    memset(&g, 0, sizeof g);
    g.time_ticks = t;
    g.type = T_A429TX;
    g.channel = ch;
    g.a429.raw = raw;
    g.a429.label = raw & 0xFF;
    g.a429.sdi = (raw >> 8) & 3;
    g.a429.data = (raw >> 10) & 0x7FFFF;
    g.a429.ssm = (raw >> 29) & 3;
    g.a429.parity = raw >> 31;
    g.a429.status = hs | (odd_parity(raw) ? 0 : 1);
    emit(&g);
    /* Parity made by the card (parity_control 0): bit 32 of the loaded word asks for even parity. */
    if (!s->p.parity_control) {
        w = raw & 0x7FFFFFFF;
        if (odd_parity(w) == (int)(raw >> 31)) w |= 0x80000000u;
    }
    if (ch < N_A429RX && dev.rx429_on[ch]) {
        g.type = T_A429RX;
        g.a429.raw = w;
        g.a429.parity = w >> 31;
        g.a429.status = hs | (odd_parity(w) ? 0 : 1);
        emit(&g);
    }
}

static void send717(int ch, int pos, uint32_t t)
{
    Tx717 *x = &dev.tx717[ch];
    Set717 *s = &x->set[x->active];
    int size = words_717(x->rate), wi = s->nseq ? s->seq[pos].word_index : pos;
    AF_GNM g;
    memset(&g, 0, sizeof g);
    g.time_ticks = t;
    g.type = T_A717TX;
    g.channel = ch;
    g.a717.subframe = (uint16_t)(pos / size);
    g.a717.index = (uint16_t)(pos % size);
    g.a717.raw = s->words[wi % (4 * W717)] & 0xFFF;
    emit(&g);
    if (ch < N_A717RX && dev.rx717_on[ch]) {
        g.type = T_A717RX;
        emit(&g);
    }
}

static uint16_t cmd_raw(const AF_1553CommandWord *c)
{
    return (uint16_t)(((c->rt & 31) << 11) | (c->txrx ? 0x400 : 0) | ((c->subaddress & 31) << 5) | (c->dataword_count & 31));
}

static uint16_t status_raw(const AF_1553StatusWord *s)
{
    return (uint16_t)(((s->rt & 31) << 11) | (s->message_error ? 0x400 : 0) | (s->instrumentation ? 0x200 : 0) |
        (s->service_request ? 0x100 : 0) | (s->reserved1 ? 0x80 : 0) | (s->reserved2 ? 0x40 : 0) |
        (s->reserved3 ? 0x20 : 0) | (s->broadcast_received ? 0x10 : 0) | (s->busy ? 8 : 0) |
        (s->subsystem_flag ? 4 : 0) | (s->dbc_acceptance ? 2 : 0) | (s->terminal_flag ? 1 : 0));
}

static void put(AF_1553Message *m, uint16_t raw, int st)
{
    if (m->words < 36) { m->word[m->words] = (int16_t)raw; m->status[m->words++] = (int16_t)st; }
}

/* The emulated RT answers with its status word, if it is enabled on this bus half. */
static int rt_status(int ch, int rt, int busb, AF_1553Message *m)
{
    RTE *r = &dev.rte[ch][rt & 31];
    if (rt == 31 || !(r->bus & (busb ? 2 : 1))) return 0;
    put(m, r->has_sw ? status_raw(&r->sw) : (uint16_t)(rt << 11), W_STATUS | (r->sw.status & 0x18) | (busb ? 0x20 : 0));
    return 1;
}

static void rt_data(int ch, int rt, int sa, int n, int busb, AF_1553Message *m)
{
    RTE *r = &dev.rte[ch][rt & 31];
    int i;
    for (i = 0; i < n; i++) {
        AF_1553DataWord *d = &r->data[r->slot][sa & 31][i];
        put(m, d->word, W_DATA | (d->status & 0x18) | (busb ? 0x20 : 0));
    }
}

/* One bus controller message on the bus, as the bus monitor sees it. */
static void send1553(int ch, const AF_1553BCMsg *b, int busb, uint32_t t)
{
    AF_GNM g;
    AF_1553Message *m = &g.ms1553;
    const AF_1553CommandWord *c = &b->cw1;
    int bb = busb ? 0x20 : 0, i, n = c->dataword_count & 31 ? c->dataword_count & 31 : 32;
    memset(&g, 0, sizeof g);
    g.time_ticks = t;
    g.channel = ch;
    m->cw_time = t;
    put(m, cmd_raw(c), W_CMD1 | (c->status & 0x18) | bb);
    g.ms1553_rt = c->rt & 31;
    g.ms1553_sa = c->subaddress & 31;
    if (c->status & 8) {
        g.type = T_1553BAD;                 /* a command word with bad parity: nothing decodes it */
    } else if (b->rt2rt) {
        const AF_1553CommandWord *tx = &b->cw2;
        n = tx->dataword_count & 31 ? tx->dataword_count & 31 : 32;
        g.type = T_1553TX;
        g.ms1553_rt = tx->rt & 31;
        g.ms1553_sa = tx->subaddress & 31;
        put(m, cmd_raw(tx), W_CMD2 | (tx->status & 0x18) | bb);
        if (rt_status(ch, tx->rt, busb, m)) {
            rt_data(ch, tx->rt, tx->subaddress, n, busb, m);
            rt_status(ch, c->rt, busb, m);
        }
    } else if (g.ms1553_sa == 0 || g.ms1553_sa == 31) {
        int code = c->dataword_count & 31;
        g.type = T_1553MODE;
        g.ms1553_mode_code = code;
        g.ms1553_mode_dir = c->txrx ? 1 : 0;
        if (code >= 16 && !c->txrx) put(m, b->dataword[0].word, W_DATA | (b->dataword[0].status & 0x18) | bb);
        if (rt_status(ch, c->rt, busb, m) && code >= 16 && c->txrx) {
            AF_1553DataWord *d = &dev.rte[ch][c->rt & 31].mode[dev.rte[ch][c->rt & 31].slot][code];
            put(m, d->word, W_DATA | (d->status & 0x18) | bb);
        }
    } else if (c->txrx) {
        g.type = T_1553TX;
        if (rt_status(ch, c->rt, busb, m)) rt_data(ch, c->rt, c->subaddress, n, busb, m);
    } else {
        g.type = T_1553RX;
        n = b->words > 0 && b->words <= 32 ? (int)b->words : n;
        for (i = 0; i < n; i++) put(m, b->dataword[i].word, W_DATA | (b->dataword[i].status & 0x18) | bb);
        rt_status(ch, c->rt, busb, m);
    }
    if (dev.bm_on[ch]) emit(&g);
}

/* ------------------------------------------------------------------ timing of the transmitters */
/* Each transmitter (A429 Tx channel, A717 Tx channel, 1553 bus controller) sends minor cycle
   j % M at t0 + max(0, j - M + 1) * P: the whole schedule once as soon as it starts, then one
   minor cycle every period. A717 sends one subframe (M = 4) per second. */
enum { K429, K717, KBC };
static const int NTX[3] = { N_A429TX, N_A717TX, N_1553 };

static Sched *shape(int k, int ch, int *M, uint32_t *P)
{
    if (k == K429) {
        Set429 *s = &dev.tx429[ch].set[dev.tx429[ch].active];
        *M = s->nminor;
        *P = s->p.minor_cycle_period > 0 ? (uint32_t)s->p.minor_cycle_period : 1;
        return &dev.tx429[ch].s;
    }
    if (k == K717) {
        *M = 4;
        *P = 1000;
        return &dev.tx717[ch].s;
    }
    *M = dev.bc[ch].slot[dev.bc[ch].active].nminor;
    *P = dev.bc[ch].slot[dev.bc[ch].active].p.minor_cycle_period;
    if (!*P) *P = 1;
    return &dev.bc[ch].s;
}

/* Index in seq[] of the first entry of minor cycle k (-1 ends each minor cycle). */
static int minor_start(const int32_t *seq, int nseq, int k)
{
    int i = 0;
    while (k > 0 && i < nseq) if (seq[i++] < 0) k--;
    return i;
}

static void send_cycle(int k, int ch, int cyc, uint32_t t)
{
    int i;
    if (k == K429) {
        Set429 *s = &dev.tx429[ch].set[dev.tx429[ch].active];
        for (i = minor_start(s->seq, s->nseq, cyc); i < s->nseq && s->seq[i] >= 0; i++)
            send429(ch, s->words[s->seq[i] % MAXW], t);
    } else if (k == K717) {
        Tx717 *x = &dev.tx717[ch];
        int size = words_717(x->rate), n = x->set[x->active].nseq ? x->set[x->active].nseq : 4 * size;
        for (i = cyc * size; i < (cyc + 1) * size && i < n; i++) send717(ch, i, t);
    } else {
        Slot *s = &dev.bc[ch].slot[dev.bc[ch].active];
        for (i = minor_start(s->seq, s->nseq, cyc); i < s->nseq && s->seq[i] >= 0; i++)
            send1553(ch, &dev.bc[ch].slot[(s->seq[i] / MAXBC) & 1].msg[s->seq[i] % MAXBC], s->busb[i], t);
    }
}

/* Send everything that is due by now, oldest first, so the log stays in time order. */
static void pump(void)
{
    uint32_t now, t, best_t, P;
    int k, ch, M, bk, bch;
    Sched *s;
    if (!dev.running || dev.pumping) return;
    dev.pumping = 1;
    now = now_ms();
    for (;;) {
        bk = -1; bch = 0; best_t = 0;
        for (k = 0; k < 3; k++) for (ch = 0; ch < NTX[k]; ch++) {
            s = shape(k, ch, &M, &P);
            if (!s->on || M <= 0) continue;
            if (s->j >= (uint64_t)M && (now - s->t0) / P > s->j + 1000)   /* long gap: skip ahead */
                s->j = (now - s->t0) / P - 1000;
            t = s->t0 + (s->j < (uint64_t)M ? 0 : (uint32_t)(s->j - M + 1) * P);
            if (t <= now && (bk < 0 || t < best_t)) { bk = k; bch = ch; best_t = t; }
        }
        if (bk < 0) break;
        s = shape(bk, bch, &M, &P);
        send_cycle(bk, bch, (int)(s->j % M), best_t);
        s->j++;
    }
    if (dev.log) fflush(dev.log);
    dev.pumping = 0;
}

static void restart(Sched *s, int on)
{
    pump();
    s->on = on;
    s->t0 = dev.running ? now_ms() : 0;
    s->j = 0;
}

/* A changed word goes out at once (the card sends it in its next slot; here there is no wait). */
static void kick429(int ch, int set, int wi)
{
    Tx429 *x = &dev.tx429[ch];
    Set429 *s = &x->set[set];
    int i;
    if (!dev.running || !x->s.on || set != x->active) return;
    pump();
    for (i = 0; i < s->nseq; i++)
        if (s->seq[i] == wi) { send429(ch, s->words[wi], now_ms()); break; }
}

static void kick717(int ch, int set, int wi)
{
    Tx717 *x = &dev.tx717[ch];
    Set717 *s = &x->set[set];
    int i, n = s->nseq ? s->nseq : 4 * words_717(x->rate);
    if (!dev.running || !x->s.on || set != x->active) return;
    pump();
    for (i = 0; i < n; i++)
        if ((s->nseq ? s->seq[i].word_index : i) == wi) send717(ch, i, now_ms());
}

/* Bus controller messages of the running schedule that touch rt (and sa, or any sa if sa < 0),
   or the one message ref if ref >= 0, are sent again at once. */
static void kick1553(int ch, int ref, int rt, int sa)
{
    BC *b = &dev.bc[ch];
    Slot *s = &b->slot[b->active];
    uint8_t done[2 * MAXBC];
    int i;
    if (!dev.running || !b->s.on) return;
    pump();
    memset(done, 0, sizeof done);
    for (i = 0; i < s->nseq; i++) {
        int r = s->seq[i];
        AF_1553BCMsg *m;
        if (r < 0 || r >= 2 * MAXBC || done[r]) continue;
        m = &b->slot[r / MAXBC].msg[r % MAXBC];
        if (ref >= 0 ? r == ref : ((m->cw1.rt == rt && (sa < 0 || m->cw1.subaddress == sa)) ||
                                   (m->rt2rt && m->cw2.rt == rt && (sa < 0 || m->cw2.subaddress == sa)))) {
            done[r] = 1;
            send1553(ch, m, s->busb[i], now_ms());
        }
    }
}

/* ------------------------------------------------------------------ device and test control */

static void reset_device(void)
{
    int i;
    log_stop();
    memset(&dev, 0, sizeof dev);
    memset(dev.f429, -1, sizeof dev.f429);
    memset(dev.f717, -1, sizeof dev.f717);
    memset(dev.f1553, -1, sizeof dev.f1553);
    for (i = 0; i < N_A717TX; i++) dev.tx717[i].rate = 2;
    clock_gettime(CLOCK_MONOTONIC, &dev.start);
}

EXPORT int AF_EnumDevices(void *devs, int32_t *count)
{
    AF_DevInfo *d = devs;
    if (!count) return E_ARGS;
    if (d && *count > 0) {
        memset(d, 0, sizeof *d);
        strcpy(d->descr, "Stand-in card (no hardware)");
        strcpy(d->serial, SERIAL);
        d->status = 0;              /* AF_DEVICE_STATUS_OPERATIONAL */
        d->id = 1;
        d->version = 0x0203;        /* shown as 2.03 */
    }
    *count = 1;
    return 0;
}

EXPORT int AF_OpenDevice(AF_HANDLE *handle, const char *serial)
{
    if (!handle || !serial || strcmp(serial, SERIAL) != 0) return E_NODEVICE;
    if (!dev.open && !dev.running) reset_device();      /* a test left running is reconnected to */
    dev.open = 1;
    handle->handle = DEV_HANDLE;
    return 0;
}

EXPORT int AF_CloseHandle(AF_HANDLE handle)
{
    Log *l = get_log(handle);
    if (l) {
        free(l->rec);
        free(l->seen);
        memset(l, 0, sizeof *l);
        return 0;
    }
    if (!is_dev(handle)) return E_HANDLE;
    pump();
    log_stop();
    dev.open = 0;
    return 0;
}

EXPORT int AF_ResetDevice(AF_HANDLE handle)
{
    if (!is_dev(handle)) return E_HANDLE;
    reset_device();
    dev.open = 1;
    return 0;
}

EXPORT int AF_UpdateFirmware(const char *serial, const char *filename)
{
    FILE *f;
    if (!serial || strcmp(serial, SERIAL) != 0) return E_NODEVICE;
    if (!(f = open_path(filename, "rb"))) return E_FILE;
    fclose(f);
    return 0;
}

EXPORT int AF_Debug(const char *filename) { return 0; }

EXPORT int AF_StartTest(AF_HANDLE handle, const char *logfile, BOOL32 initial_logging)
{
    int i, r = 0;
    if (!is_dev(handle)) return E_HANDLE;
    log_stop();
    memset(&dev.seen, 0, sizeof dev.seen);
    clock_gettime(CLOCK_MONOTONIC, &dev.start);
    dev.running = 1;
    if (initial_logging && logfile && *logfile) r = log_start(logfile);
    /* nothing is sent before the next call, so the log filters set right after this apply */
    for (i = 0; i < N_A429TX; i++) dev.tx429[i].s = (Sched){ dev.tx429[i].enabled, 0, 0 };
    for (i = 0; i < N_A717TX; i++) dev.tx717[i].s = (Sched){ dev.tx717[i].enabled, 0, 0 };
    for (i = 0; i < N_1553; i++) dev.bc[i].s = (Sched){ dev.bc[i].enabled, 0, 0 };
    if (r) dev.running = 0;
    return r;
}

EXPORT int AF_StopTest(AF_HANDLE handle)
{
    int i;
    if (!is_dev(handle)) return E_HANDLE;
    pump();
    dev.running = 0;
    log_stop();
    for (i = 0; i < N_A429TX; i++) dev.tx429[i].s.on = 0;
    for (i = 0; i < N_A717TX; i++) dev.tx717[i].s.on = 0;
    for (i = 0; i < N_1553; i++) dev.bc[i].s.on = 0;
    return 0;
}

/* Disconnecting leaves the test running on the card; reconnecting finds it still running. */
EXPORT int AF_DisconnectTest(AF_HANDLE handle) { return is_dev(handle) ? 0 : E_HANDLE; }

EXPORT int AF_ReconnectTest(AF_HANDLE handle, uint32_t *running)
{
    if (!is_dev(handle)) return E_HANDLE;
    if (running) *running = dev.running;
    return 0;
}

EXPORT int AF_TestRunStatus(AF_HANDLE handle, uint32_t *running) { return AF_ReconnectTest(handle, running); }

EXPORT int AF_LogControl(AF_HANDLE handle, const char *logfile, BOOL32 logging)
{
    if (!is_dev(handle)) return E_HANDLE;
    pump();
    if (!logging) { log_stop(); return 0; }
    return log_start(logfile);
}

EXPORT int AF_LatestBegin(AF_HANDLE handle) { pump(); return ok(handle) ? 0 : E_HANDLE; }
EXPORT int AF_LatestEnd(AF_HANDLE handle) { return ok(handle) ? 0 : E_HANDLE; }

EXPORT int AF_ReadCounters(AF_HANDLE handle, uint32_t *ticks, uint32_t *errors, uint32_t *panics, uint32_t *msgs)
{
    if (!is_dev(handle) || !ticks || !errors || !panics || !msgs) return is_dev(handle) ? E_ARGS : E_HANDLE;
    pump();
    *ticks = dev.running ? now_ms() : 0;
    *errors = *panics = 0;
    *msgs = dev.seen.msgs;
    return 0;
}

/* USB writes (extended commands) and timer resolution: accepted, nothing to do here. */
EXPORT int AF_USB_WriteLocked(AF_HANDLE handle, void *buf, int32_t length) { return is_dev(handle) ? 0 : E_HANDLE; }
EXPORT int AF_USB_WriteBuffered(AF_HANDLE handle, void *buf, int32_t length) { return is_dev(handle) ? 0 : E_HANDLE; }
EXPORT int AF_USB_WriteFlush(AF_HANDLE handle) { return is_dev(handle) ? 0 : E_HANDLE; }
EXPORT int AF_EXT_SetTimerResolution(AF_HANDLE handle, double granularity, uint8_t tickdivide) { return is_dev(handle) ? 0 : E_HANDLE; }
EXPORT int AF_EXT_SetARINCRxHiSpeed(AF_HANDLE handle, int32_t channel, int16_t mode)
{
    if (!is_dev(handle)) return E_HANDLE;
    return channel >= 0 && channel < N_A429RX ? 0 : E_ARGS;
}
EXPORT int AF_EXT_SetARINCTxHiSpeed(AF_HANDLE handle, int32_t channel, int16_t mode)
{
    if (!is_dev(handle)) return E_HANDLE;
    if (channel < 0 || channel >= N_A429TX) return E_ARGS;
    dev.tx429[channel].set[dev.tx429[channel].active].p.channel_speed = mode ? 1 : 0;
    return 0;
}

/* ------------------------------------------------------------------ properties */

static Seen *seen_of(AF_HANDLE h, uint32_t *now)
{
    Log *l = get_log(h);
    if (l) { *now = l->now; return l->seen; }
    if (!is_dev(h)) return NULL;
    pump();
    *now = dev.running ? now_ms() : 0;
    return &dev.seen;
}

/* Only the error counters are asked for: "A429RX(c)\Label(n)\Total Errors" and the A717 ones. */
EXPORT int AF_PropValue(AF_HANDLE handle, const char *key, int32_t type, void *Value, int32_t *Size)
{
    char flow[3];
    int c, n, i, rx;
    uint32_t now, e = 0;
    Seen *s = seen_of(handle, &now);
    if (!s) return E_HANDLE;
    if (!key) return E_KEY;
    if (sscanf(key, "A429%2[RTX](%d)\\Label(%d)", flow, &c, &n) == 3) {
        rx = flow[0] == 'R';
        if (c < 0 || c >= (rx ? N_A429RX : N_A429TX)) return E_ARGS;
        for (i = 0; i < 4; i++) e += s->a429[rx ? 0 : 1][c][n & 0xFF][i].c.errors;
    } else if (sscanf(key, "A717%2[RTX](%d)\\Word(%d)", flow, &c, &n) == 3) {
        e = 0;                      /* A717 words carry no parity: no errors to count */
    } else {
        return E_KEY;
    }
    if ((type & 0xFF) == 2 || (type & 0xFF) == 5) { if (Value) *(uint32_t *)Value = e; }
    else if ((type & 0xFF) == 3) { if (Value) *(double *)Value = e; }
    else return E_ARGS;
    if (Size) *Size = 4;
    return 0;
}

EXPORT int AF_PropArraySize(AF_HANDLE handle, const char *key, int32_t *Size)
{
    static const char *names[5] = { "M1553", "A429Rx", "A429Tx", "A717Rx", "A717Tx" };
    Log *l = get_log(handle);
    int i;
    if (!l && !is_dev(handle)) return E_HANDLE;
    for (i = 0; i < 5; i++)
        if (key && strcmp(key, names[i]) == 0) {
            if (Size) *Size = l ? l->counts[i] : COUNTS[i];
            return 0;
        }
    return E_KEY;
}

/* ------------------------------------------------------------------ log files */

EXPORT int AF_OpenLogfile(AF_HANDLE *handle, void *fn)
{
    FILE *f;
    Log *l = NULL;
    char magic[8];
    long size;
    int i;
    for (i = 0; i < MAXLOG && !l; i++) if (!logs[i].used) l = &logs[i];
    if (!handle || !l) return E_ARGS;
    if (!(f = open_path(fn, "rb"))) return E_FILE;
    if (fread(magic, 8, 1, f) != 1 || memcmp(magic, MAGIC, 8) != 0 || fread(l->counts, sizeof l->counts, 1, f) != 1) {
        fclose(f);
        return E_FORMAT;
    }
    fseek(f, 0, SEEK_END);
    size = ftell(f) - (long)(8 + sizeof l->counts);
    fseek(f, 8 + sizeof l->counts, SEEK_SET);
    l->rec = malloc(size > 0 ? (size_t)size : 1);
    l->seen = calloc(1, sizeof(Seen));
    l->n = (int)fread(l->rec, sizeof(AF_GNM), (size_t)size / sizeof(AF_GNM), f);
    fclose(f);
    l->used = 1;
    l->pos = 0;
    l->now = 0;
    l->len = l->n ? l->rec[l->n - 1].time_ticks : 0;
    handle->handle = LOG_HANDLE + (uint32_t)(l - logs);
    return 0;
}

EXPORT int AF_LogfileLength(AF_HANDLE handle, uint32_t *len)
{
    Log *l = get_log(handle);
    if (!l) return E_HANDLE;
    if (len) *len = l->len;
    return 0;
}

/* The position moves to time_ticks: every record before it has been seen, the next message is
   the first at or after it. Past the end of the log gives end of file. */
EXPORT int AF_LogfileGoto(AF_HANDLE handle, uint32_t time_ticks)
{
    Log *l = get_log(handle);
    if (!l) return E_HANDLE;
    if (time_ticks < l->now || l->pos == 0) {
        memset(l->seen, 0, sizeof(Seen));
        l->pos = 0;
    }
    while (l->pos < l->n && l->rec[l->pos].time_ticks < time_ticks) apply(l->seen, &l->rec[l->pos++]);
    l->now = time_ticks;
    return time_ticks > l->len ? E_EOF : 0;
}

EXPORT int AF_GetNextMessage(AF_HANDLE handle, AF_GNM *gnm)
{
    Log *l = get_log(handle);
    if (!l) return is_dev(handle) ? E_NODATA : E_HANDLE;
    if (l->pos >= l->n) return E_EOF;
    if (gnm) *gnm = l->rec[l->pos];
    apply(l->seen, &l->rec[l->pos]);
    l->now = l->rec[l->pos++].time_ticks;
    return 0;
}

/* ------------------------------------------------------------------ ARINC 429 */

#define CH429TX(ch, set) \
    if (!ok(handle)) return E_HANDLE; \
    if ((ch) < 0 || (ch) >= N_A429TX || (set) < 0 || (set) >= MAXSET) return E_ARGS
#define CHK(ch, n) \
    if (!ok(handle)) return E_HANDLE; \
    if ((ch) < 0 || (ch) >= (n)) return E_ARGS

EXPORT int AF_A429TxSetWords(AF_HANDLE handle, int32_t channel, int32_t timingset, void *word_array, BOOL32 use_raw, int32_t word_count)
{
    AF_A429Word *w = word_array;
    Set429 *s;
    int i;
    CH429TX(channel, timingset);
    if (word_count < 0 || word_count > MAXW || (word_count && !w)) return E_ARGS;
    pump();
    s = &dev.tx429[channel].set[timingset];
    memset(s->words, 0, sizeof s->words);
    for (i = 0; i < word_count; i++)
        s->words[i] = use_raw ? w[i].raw : (uint32_t)((w[i].label & 0xFF) | (w[i].sdi & 3) << 8 |
                      (w[i].data & 0x7FFFF) << 10 | (w[i].ssm & 3) << 29 | (uint32_t)(w[i].parity & 1) << 31);
    return 0;
}

EXPORT int AF_A429TxUpdateWord(AF_HANDLE handle, int32_t channel, int32_t timingset, int32_t word_index, AF_A429Word *word, BOOL32 use_raw)
{
    CH429TX(channel, timingset);
    if (word_index < 0 || word_index >= MAXW || !word) return E_ARGS;
    pump();
    dev.tx429[channel].set[timingset].words[word_index] = word->raw;
    kick429(channel, timingset, word_index);
    return 0;
}

EXPORT int AF_A429TxSetSequenceBegin(AF_HANDLE handle, int32_t channel, int32_t timingset)
{
    CH429TX(channel, timingset);
    pump();
    dev.tx429[channel].set[timingset].nseq = 0;
    dev.tx429[channel].set[timingset].nminor = 0;
    return 0;
}

EXPORT int AF_A429TxSetSequenceAdd(AF_HANDLE handle, int32_t channel, int32_t timingset, AF_A429TxSequenceEntry *entry)
{
    Set429 *s;
    CH429TX(channel, timingset);
    s = &dev.tx429[channel].set[timingset];
    if (!entry || entry->word_index < 0 || entry->word_index >= MAXW) return E_ARGS;
    if (s->nseq >= MAXSEQ - 1) return (int)0x8000000D;      /* sequence full */
    s->seq[s->nseq++] = entry->word_index;
    return 0;
}

EXPORT int AF_A429TxSetSequenceEndMinor(AF_HANDLE handle, int32_t channel, int32_t timingset)
{
    Set429 *s;
    CH429TX(channel, timingset);
    s = &dev.tx429[channel].set[timingset];
    if (s->nseq >= MAXSEQ) return (int)0x8000000D;
    s->seq[s->nseq++] = -1;
    s->nminor++;
    return 0;
}

EXPORT int AF_A429TxSetSequenceEnd(AF_HANDLE handle, int32_t channel, int32_t timingset)
{
    Set429 *s;
    CH429TX(channel, timingset);
    s = &dev.tx429[channel].set[timingset];
    if (s->nseq > 0 && s->seq[s->nseq - 1] >= 0) AF_A429TxSetSequenceEndMinor(handle, channel, timingset);
    if (dev.running && dev.tx429[channel].s.on && timingset == dev.tx429[channel].active)
        restart(&dev.tx429[channel].s, 1);
    return 0;
}

EXPORT int AF_A429TxSetParams(AF_HANDLE handle, int32_t channel, int32_t timingset, AF_A429TxParams *params)
{
    CH429TX(channel, timingset);
    if (!params) return E_ARGS;
    pump();
    dev.tx429[channel].set[timingset].p = *params;
    return 0;
}

EXPORT int AF_A429TxForceSet(AF_HANDLE handle, int32_t channel, int32_t timingset)
{
    CH429TX(channel, timingset);
    pump();
    dev.tx429[channel].active = timingset;
    if (dev.running && dev.tx429[channel].enabled) restart(&dev.tx429[channel].s, 1);
    return 0;
}

EXPORT int AF_A429TxEnable(AF_HANDLE handle, int32_t channel, BOOL32 enable, int32_t timingset)
{
    CH429TX(channel, timingset);
    pump();
    dev.tx429[channel].enabled = enable != 0;
    dev.tx429[channel].active = timingset;
    if (dev.running) restart(&dev.tx429[channel].s, enable != 0);
    return 0;
}

EXPORT int AF_A429TxSetOutput(AF_HANDLE handle, int32_t channel, BOOL32 one) { CHK(channel, N_A429TX); return 0; }
EXPORT int AF_A429TxOutputsReset(AF_HANDLE handle, int32_t channel) { CHK(channel, N_A429TX); return 0; }
EXPORT int AF_A429RxPolicy(AF_HANDLE handle, int32_t channel, int32_t log_errors, int32_t latest_errors)
{
    CHK(channel, N_A429RX);
    return 0;
}

EXPORT int AF_A429RxEnable(AF_HANDLE handle, int32_t channel, BOOL32 enable)
{
    CHK(channel, N_A429RX);
    pump();
    dev.rx429_on[channel] = enable != 0;
    return 0;
}

EXPORT int AF_A429RxNotify(AF_HANDLE handle, A429WordNotify notify_func)
{
    if (!is_dev(handle)) return E_HANDLE;
    dev.rx_notify = notify_func;
    return 0;
}

EXPORT int AF_A429TxNotify(AF_HANDLE handle, A429WordNotify notify_func)
{
    if (!is_dev(handle)) return E_HANDLE;
    dev.tx_notify = notify_func;
    return 0;
}

static int latest429(AF_HANDLE handle, int flow, int channel, AF_A429Word *w)
{
    uint32_t now, n = 0;
    Seen *sn = seen_of(handle, &now);
    S429 *e = NULL, *c;
    int i, label;
    if (!sn) return E_HANDLE;
    if (channel < 0 || channel >= (flow ? N_A429TX : N_A429RX) || !w || w->sdi < 0 || w->sdi > 4) return E_ARGS;
    label = w->label & 0xFF;
    for (i = 0; i < 4; i++) {
        c = &sn->a429[flow][channel][label][i];
        if ((w->sdi == 4 || w->sdi == i) && c->c.count) {
            n += c->c.count;
            if (!e || c->c.at >= e->c.at) e = c;
        }
    }
    if (!e) {
        memset(w, 0, offsetof(AF_A429Word, label));
        w->data = w->ssm = w->parity = w->status = 0;
        w->raw = 0;
        return E_NODATA;
    }
    w->age = now - e->c.at;
    w->count = n;
    w->last_interval = e->c.interval;
    w->received_at = e->c.at;
    w->raw = e->raw;
    w->sdi = (e->raw >> 8) & 3;
    w->data = (e->raw >> 10) & 0x7FFFF;
    w->ssm = (e->raw >> 29) & 3;
    w->parity = e->raw >> 31;
    w->status = e->status;
    return 0;
}

EXPORT int AF_A429RxLatestWord(AF_HANDLE handle, int32_t channel, AF_A429Word *word) { return latest429(handle, 0, channel, word); }
EXPORT int AF_A429TxLatestWord(AF_HANDLE handle, int32_t channel, AF_A429Word *word) { return latest429(handle, 1, channel, word); }

static int filter429(AF_HANDLE handle, int flow, int channel, AF_A429Word *word, int log)
{
    CHK(channel, flow ? N_A429TX : N_A429RX);
    if (!word) return E_ARGS;
    dev.f429[flow][channel][word->label & 0xFF] = log != 0;
    return 0;
}
static int filter429all(AF_HANDLE handle, int flow, int channel, int log)
{
    CHK(channel, flow ? N_A429TX : N_A429RX);
    dev.all429[flow][channel] = log;
    memset(dev.f429[flow][channel], -1, sizeof dev.f429[flow][channel]);
    return 0;
}
EXPORT int AF_A429RxLogFilterWord(AF_HANDLE handle, int32_t channel, AF_A429Word *word, BOOL32 log) { return filter429(handle, 0, channel, word, log); }
EXPORT int AF_A429TxLogFilterWord(AF_HANDLE handle, int32_t channel, AF_A429Word *word, int32_t log) { return filter429(handle, 1, channel, word, log); }
EXPORT int AF_A429RxLogFilterAll(AF_HANDLE handle, int32_t channel, int32_t log) { return filter429all(handle, 0, channel, log); }
EXPORT int AF_A429TxLogFilterAll(AF_HANDLE handle, int32_t channel, int32_t log) { return filter429all(handle, 1, channel, log); }

/* ------------------------------------------------------------------ ARINC 717 */

#define CH717TX(ch, set) \
    if (!ok(handle)) return E_HANDLE; \
    if ((ch) < 0 || (ch) >= N_A717TX || (set) < 0 || (set) >= MAXSET717) return E_ARGS

EXPORT int AF_A717TxSetWords(AF_HANDLE handle, int32_t channel, int32_t timingset, void *word_array, BOOL32 use_raw, int32_t word_count)
{
    AF_A717Word *w = word_array;
    Set717 *s;
    int i;
    CH717TX(channel, timingset);
    if (word_count < 0 || word_count > 4 * W717 || (word_count && !w)) return E_ARGS;
    pump();
    s = &dev.tx717[channel].set[timingset];
    memset(s->words, 0, sizeof s->words);
    for (i = 0; i < word_count; i++) s->words[i] = w[i].raw & 0xFFF;
    return 0;
}

EXPORT int AF_A717TxSetSequence(AF_HANDLE handle, int32_t channel, int32_t timingset, void *sequence_array, int32_t seq_count)
{
    Set717 *s;
    CH717TX(channel, timingset);
    if (seq_count < 0 || seq_count > 4 * W717 || (seq_count && !sequence_array)) return E_ARGS;
    pump();
    s = &dev.tx717[channel].set[timingset];
    memcpy(s->seq, sequence_array, (size_t)seq_count * sizeof(AF_A717TxSequenceEntry));
    s->nseq = seq_count;
    if (dev.running && dev.tx717[channel].s.on && timingset == dev.tx717[channel].active)
        restart(&dev.tx717[channel].s, 1);
    return 0;
}

EXPORT int AF_A717TxUpdateWord(AF_HANDLE handle, int32_t channel, int32_t timingset, int32_t word_index, AF_A717Word *word, BOOL32 use_raw)
{
    CH717TX(channel, timingset);
    if (word_index < 0 || word_index >= 4 * W717 || !word) return E_ARGS;
    pump();
    dev.tx717[channel].set[timingset].words[word_index] = word->raw & 0xFFF;
    kick717(channel, timingset, word_index);
    return 0;
}

EXPORT int AF_A717TxForceSet(AF_HANDLE handle, int32_t channel, int32_t timingset)
{
    CH717TX(channel, timingset);
    pump();
    dev.tx717[channel].active = timingset;
    if (dev.running && dev.tx717[channel].enabled) restart(&dev.tx717[channel].s, 1);
    return 0;
}

EXPORT int AF_A717TxEnable(AF_HANDLE handle, int32_t channel, BOOL32 enable, int32_t timingset)
{
    CH717TX(channel, timingset);
    pump();
    dev.tx717[channel].enabled = enable != 0;
    dev.tx717[channel].active = timingset;
    if (dev.running) restart(&dev.tx717[channel].s, enable != 0);
    return 0;
}

EXPORT int AF_A717TxChannelParams(AF_HANDLE handle, int32_t channel, AF_A717TxParams *params)
{
    CHK(channel, N_A717TX);
    if (!params) return E_ARGS;
    if (is_dev(handle)) { pump(); dev.tx717[channel].rate = params->word_rate; }
    return 0;
}

EXPORT int AF_A717RxChannelParams(AF_HANDLE handle, int32_t channel, AF_A717RxParams *params)
{
    CHK(channel, N_A717RX);
    return params ? 0 : E_ARGS;
}

EXPORT int AF_A717TxSetOutput(AF_HANDLE handle, int32_t channel, int32_t state) { CHK(channel, N_A717TX); return 0; }

EXPORT int AF_A717RxEnable(AF_HANDLE handle, int32_t channel, BOOL32 enable)
{
    CHK(channel, N_A717RX);
    pump();
    dev.rx717_on[channel] = enable != 0;
    return 0;
}

static int latest717(AF_HANDLE handle, int flow, int channel, AF_A717Word *w)
{
    uint32_t now;
    Seen *sn = seen_of(handle, &now);
    S717 *e;
    if (!sn) return E_HANDLE;
    if (channel < 0 || channel >= (flow ? N_A717TX : N_A717RX) || !w) return E_ARGS;
    e = &sn->a717[flow][channel][w->subframe & 3][w->index % W717];
    w->count = e->c.count;
    w->age = e->c.count ? now - e->c.at : 0;
    w->last_interval = e->c.interval;
    w->received_at = e->c.at;
    w->raw = e->raw;
    w->status = e->status;
    return e->c.count ? 0 : E_NODATA;
}

EXPORT int AF_A717RxLatestWord(AF_HANDLE handle, int32_t channel, AF_A717Word *word) { return latest717(handle, 0, channel, word); }
EXPORT int AF_A717TxLatestWord(AF_HANDLE handle, int32_t channel, AF_A717Word *word) { return latest717(handle, 1, channel, word); }

static int filter717(AF_HANDLE handle, int flow, int channel, AF_A717Word *word, int log)
{
    CHK(channel, flow ? N_A717TX : N_A717RX);
    if (!word) return E_ARGS;
    dev.f717[flow][channel][word->subframe & 3][word->index % W717] = log != 0;
    return 0;
}
static int filter717all(AF_HANDLE handle, int flow, int channel, int log)
{
    CHK(channel, flow ? N_A717TX : N_A717RX);
    dev.all717[flow][channel] = log;
    memset(dev.f717[flow][channel], -1, sizeof dev.f717[flow][channel]);
    return 0;
}
EXPORT int AF_A717RxLogFilterWord(AF_HANDLE handle, int32_t channel, AF_A717Word *word, BOOL32 log) { return filter717(handle, 0, channel, word, log); }
EXPORT int AF_A717TxLogFilterWord(AF_HANDLE handle, int32_t channel, AF_A717Word *word, int32_t log) { return filter717(handle, 1, channel, word, log); }
EXPORT int AF_A717RxLogFilterAll(AF_HANDLE handle, int32_t channel, int32_t log) { return filter717all(handle, 0, channel, log); }
EXPORT int AF_A717TxLogFilterAll(AF_HANDLE handle, int32_t channel, int32_t log) { return filter717all(handle, 1, channel, log); }

/* ------------------------------------------------------------------ MIL-STD-1553 bus controller */

#define CHBC(ch, set) \
    if (!ok(handle)) return E_HANDLE; \
    if ((ch) < 0 || (ch) >= N_1553 || (set) < 0 || (set) > 1) return E_ARGS

EXPORT int AF_1553BCEnable(AF_HANDLE handle, int32_t channel, BOOL32 enable, int32_t set)
{
    CHBC(channel, set);
    pump();
    dev.bc[channel].enabled = enable != 0;
    dev.bc[channel].active = set;
    if (dev.running) restart(&dev.bc[channel].s, enable != 0);
    return 0;
}

EXPORT int AF_1553BCSet(AF_HANDLE handle, int32_t channel, int32_t set)
{
    CHBC(channel, set);
    pump();
    dev.bc[channel].active = set;
    if (dev.running && dev.bc[channel].enabled) restart(&dev.bc[channel].s, 1);
    return 0;
}

EXPORT int AF_1553BCClearMessages(AF_HANDLE handle, int32_t channel, int32_t set)
{
    CHBC(channel, set);
    pump();
    dev.bc[channel].slot[set].nmsg = 0;
    return 0;
}

EXPORT int AF_1553BCCreateMessage(AF_HANDLE handle, int32_t channel, int32_t set, AF_1553BCMsg *msg, int32_t *reference)
{
    Slot *s;
    CHBC(channel, set);
    s = &dev.bc[channel].slot[set];
    if (!msg || !reference) return E_ARGS;
    if (s->nmsg >= MAXBC) return (int)0x80000002;           /* insufficient space */
    s->msg[s->nmsg] = *msg;
    *reference = set * MAXBC + s->nmsg++;
    return 0;
}

EXPORT int AF_1553BCSetParams(AF_HANDLE handle, int32_t channel, int32_t set, AF_1553BCParams *params)
{
    CHBC(channel, set);
    if (!params) return E_ARGS;
    pump();
    dev.bc[channel].slot[set].p = *params;
    return 0;
}

EXPORT int AF_1553BCSequenceBegin(AF_HANDLE handle, int32_t channel, int32_t set)
{
    CHBC(channel, set);
    pump();
    dev.bc[channel].build = set;
    dev.bc[channel].slot[set].nseq = 0;
    dev.bc[channel].slot[set].nminor = 0;
    return 0;
}

EXPORT int AF_1553BCSequenceAdd(AF_HANDLE handle, int32_t channel, int32_t msg_ref, BOOL32 bus_b)
{
    Slot *s;
    CHBC(channel, 0);
    s = &dev.bc[channel].slot[dev.bc[channel].build];
    if (msg_ref < 0 || msg_ref >= 2 * MAXBC || msg_ref % MAXBC >= dev.bc[channel].slot[msg_ref / MAXBC].nmsg) return E_ARGS;
    if (s->nseq >= MAXSEQ - 1) return (int)0x8000000D;
    s->busb[s->nseq] = bus_b != 0;
    s->seq[s->nseq++] = msg_ref;
    return 0;
}

EXPORT int AF_1553BCSequenceEndMinor(AF_HANDLE handle, int32_t channel)
{
    Slot *s;
    CHBC(channel, 0);
    s = &dev.bc[channel].slot[dev.bc[channel].build];
    if (s->nseq >= MAXSEQ) return (int)0x8000000D;
    s->seq[s->nseq++] = -1;
    s->nminor++;
    return 0;
}

EXPORT int AF_1553BCSequenceEnd(AF_HANDLE handle, int32_t channel)
{
    BC *b;
    CHBC(channel, 0);
    b = &dev.bc[channel];
    if (b->slot[b->build].nseq > 0 && b->slot[b->build].seq[b->slot[b->build].nseq - 1] >= 0)
        AF_1553BCSequenceEndMinor(handle, channel);
    if (dev.running && b->s.on && b->build == b->active) restart(&b->s, 1);
    return 0;
}

static int bc_word(AF_HANDLE handle, int channel, int reference, int index, const AF_1553DataWord *dw, int n)
{
    AF_1553BCMsg *m;
    CHBC(channel, 0);
    if (reference < 0 || reference >= 2 * MAXBC || index < 0 || index + n > 32 || !dw) return E_ARGS;
    pump();
    m = &dev.bc[channel].slot[reference / MAXBC].msg[reference % MAXBC];
    memcpy(&m->dataword[index], dw, (size_t)n * sizeof *dw);
    kick1553(channel, reference, -1, -1);
    return 0;
}
EXPORT int AF_1553BCUpdateWord(AF_HANDLE handle, int32_t channel, int32_t reference, int32_t index, AF_1553DataWord *dw)
{
    return bc_word(handle, channel, reference, index, dw, 1);
}
EXPORT int AF_1553BCUpdateDoubleWord(AF_HANDLE handle, int32_t channel, int32_t reference, int32_t index, void *dw)
{
    return bc_word(handle, channel, reference, index, dw, 2);
}

/* ------------------------------------------------------------------ bus monitor */

static void cw_decode(uint16_t raw, uint16_t st, AF_1553CommandWord *c)
{
    c->rt = raw >> 11;
    c->txrx = (raw >> 10) & 1;
    c->subaddress = (raw >> 5) & 31;
    c->dataword_count = raw & 31;
    c->raw = raw;
    c->status = st & ~3;
}

static void sw_decode(uint16_t raw, uint16_t st, AF_1553StatusWord *s)
{
    s->clear = (raw & 0x7FF) == 0;
    s->rt = raw >> 11;
    s->message_error = (raw >> 10) & 1;
    s->instrumentation = (raw >> 9) & 1;
    s->service_request = (raw >> 8) & 1;
    s->reserved1 = (raw >> 7) & 1;
    s->reserved2 = (raw >> 6) & 1;
    s->reserved3 = (raw >> 5) & 1;
    s->broadcast_received = (raw >> 4) & 1;
    s->busy = (raw >> 3) & 1;
    s->subsystem_flag = (raw >> 2) & 1;
    s->dbc_acceptance = (raw >> 1) & 1;
    s->terminal_flag = raw & 1;
    s->raw = raw;
    s->status = st & ~3;
}

/* The latest message is rebuilt from the words seen on the bus. */
EXPORT int AF_1553BMLatestMessage(AF_HANDLE handle, int32_t channel, int32_t type, void *message)
{
    AF_1553Msg_Receive_Mod *rx = message;
    AF_1553Msg_Transmit_Mod *tx = message;
    AF_1553Msg_Mode *md = message;
    uint32_t now;
    Seen *sn = seen_of(handle, &now);
    S1553 *e;
    AF_1553Message *m;
    int i, rt, key, ncmd = 0, nst = 0, nd = 0, ms = 0, rt2;
    if (!sn) return E_HANDLE;
    if (channel < 0 || channel >= N_1553 || type < 0 || type > 2 || !message) return E_ARGS;
    rt = rx->rt & 31;                               /* rt is at the same place in all three */
    key = (type == 2 ? md->mode_code : rx->subaddress) & 31;
    e = &sn->m1553[channel][type][rt][key];
    m = &e->m;
    memset(message, 0, type == 0 ? sizeof *rx : type == 1 ? sizeof *tx : sizeof *md);
    rx->rt = rt;
    rx->subaddress = key;
    if (!e->c.count) return E_NODATA;
    rx->age = now - e->c.at;
    rx->count = e->c.count;
    rx->last_interval = e->c.interval;
    rx->received_at = e->c.at;
    rt2 = m->words > 1 && (m->status[1] & 3) == W_CMD2;
    for (i = 0; i < m->words; i++) {
        uint16_t raw = (uint16_t)m->word[i], st = (uint16_t)m->status[i];
        ms |= st & 0x38;
        switch (st & 3) {
        case W_CMD1: case W_CMD2:
            if (type == 0) cw_decode(raw, st, &rx->command);
            else if (type == 2) cw_decode(raw, st, &md->command);
            else cw_decode(raw, st, (rt2 && ncmd == 0) ? &tx->command_rx : &tx->command_tx);
            ncmd++;
            break;
        case W_STATUS:
            if (type == 0) sw_decode(raw, st, &rx->status);
            else if (type == 2) sw_decode(raw, st, &md->status);
            else sw_decode(raw, st, nst == 0 ? &tx->status_tx : &tx->status_rx);
            nst++;
            break;
        default:
            if (type == 0 && nd < 32) { rx->dataword[nd].word = raw; rx->dataword[nd].status = (int16_t)(st & ~3); }
            if (type == 1 && nd < 32) { tx->dataword[nd].word = raw; tx->dataword[nd].status = (int16_t)(st & ~3); }
            if (type == 2 && nd == 0) { md->dataword.word = raw; md->dataword.status = (int16_t)(st & ~3); }
            nd++;
        }
    }
    /* status_info: 0 present, 1 not applicable (broadcast), 2 missing */
    if (type == 0) {
        rx->dataword_count = nd;
        rx->status_info = nst ? 0 : rt == 31 ? 1 : 2;
        rx->message_status = (int16_t)ms;
    } else if (type == 1) {
        tx->dataword_count = nd;
        tx->command_rx_valid = rt2;
        tx->status_rx_info = !rt2 ? 1 : nst > 1 ? 0 : tx->command_rx.rt == 31 ? 1 : 2;
        tx->message_status = (int16_t)ms;
    } else {
        md->direction = md->command.txrx;
        md->status_info = nst ? 0 : rt == 31 ? 1 : 2;
        md->message_status = (int16_t)ms;
    }
    return 0;
}

EXPORT int AF_1553BMEnable(AF_HANDLE handle, int32_t channel, BOOL32 enable)
{
    CHK(channel, N_1553);
    pump();
    dev.bm_on[channel] = enable != 0;
    return 0;
}

EXPORT int AF_1553BMLogFilterAll(AF_HANDLE handle, int32_t channel, int32_t log)
{
    CHK(channel, N_1553);
    dev.all1553[channel] = log;
    memset(dev.f1553[channel], -1, sizeof dev.f1553[channel]);
    return 0;
}

EXPORT int AF_1553BMLogFilterMessage(AF_HANDLE handle, int32_t channel, int32_t type, void *message, BOOL32 log)
{
    AF_1553Msg_Mode *m = message;      /* rt, then subaddress or mode code, at the same place in all three */
    CHK(channel, N_1553);
    if (type < 0 || type > 2 || !m) return E_ARGS;
    dev.f1553[channel][type][m->rt & 31][m->mode_code & 31] = log != 0;
    return 0;
}

EXPORT int AF_1553BMLatestRTInfo(AF_HANDLE handle, int32_t channel, int32_t rt, AF_1553RTInfo *rt_info)
{
    uint32_t now;
    Seen *sn = seen_of(handle, &now);
    int i;
    if (!sn) return E_HANDLE;
    if (channel < 0 || channel >= N_1553 || rt < 0 || rt > 31 || !rt_info) return E_ARGS;
    for (i = 0; i < 16; i += 2) {
        rt_info->v[i] = sn->rtinfo[channel][rt][i];
        rt_info->v[i + 1] = rt_info->v[i] ? now - sn->rtinfo[channel][rt][i + 1] : 0;
    }
    return 0;
}

/* 0 total, 1 full ok, 2 full error, 3 missing ok, 4 missing error, 5 malformed, 6 lost sync */
EXPORT int AF_1553GetChannelProperty(AF_HANDLE handle, int32_t channel, int32_t prop, uint32_t *value)
{
    uint32_t now;
    Seen *sn = seen_of(handle, &now);
    if (!sn) return E_HANDLE;
    if (channel < 0 || channel >= N_1553 || prop < 0 || prop > 6 || !value) return E_ARGS;
    *value = sn->chprop[channel][prop];
    return 0;
}

/* ------------------------------------------------------------------ RT emulator */

#define CHRT(ch, rt) \
    if (!is_dev(handle)) return E_HANDLE; \
    if ((ch) < 0 || (ch) >= N_1553 || (rt) < 0 || (rt) > 31) return E_ARGS

EXPORT int AF_1553RTResponseTime(AF_HANDLE handle, int32_t channel, double resp_time) { CHRT(channel, 0); return 0; }

EXPORT int AF_1553RTParams(AF_HANDLE handle, int32_t channel, int32_t rt, int32_t subaddress, BOOL32 willacceptDBC)
{
    CHRT(channel, rt);
    return 0;
}

EXPORT int AF_1553RTSet(AF_HANDLE handle, int32_t channel, int32_t rt, int32_t set)
{
    CHRT(channel, rt);
    if (set < 0 || set >= MAXRTSET) return E_ARGS;
    pump();
    dev.rte[channel][rt].slot = set;
    kick1553(channel, -1, rt, -1);
    return 0;
}

EXPORT int AF_1553RTEnable(AF_HANDLE handle, int32_t channel, int32_t rt, BOOL32 bus_a, BOOL32 bus_b)
{
    CHRT(channel, rt);
    pump();
    dev.rte[channel][rt].bus = (bus_a ? 1 : 0) | (bus_b ? 2 : 0);
    return 0;
}

EXPORT int AF_1553RTDisableAll(AF_HANDLE handle, int32_t channel)
{
    int rt;
    CHRT(channel, 0);
    pump();
    for (rt = 0; rt < 32; rt++) dev.rte[channel][rt].bus = 0;
    return 0;
}

/* The status word names its RT in sw->rt. */
EXPORT int AF_1553RTStatus(AF_HANDLE handle, int32_t channel, AF_1553StatusWord *sw)
{
    CHRT(channel, 0);
    if (!sw || sw->rt < 0 || sw->rt > 31) return E_ARGS;
    pump();
    dev.rte[channel][sw->rt].sw = *sw;
    dev.rte[channel][sw->rt].has_sw = 1;
    kick1553(channel, -1, sw->rt, -1);
    return 0;
}

/* sa 0 and 31 are mode-code subaddresses: then words is the mode code and dw holds one word. */
EXPORT int AF_1553RTData(AF_HANDLE handle, int32_t channel, int32_t rt, int32_t set, int32_t sa, int32_t words, void *dw)
{
    RTE *r;
    CHRT(channel, rt);
    if (set < 0 || set >= MAXRTSET || sa < 0 || sa > 31 || !dw) return E_ARGS;
    pump();
    r = &dev.rte[channel][rt];
    if (sa == 0 || sa == 31) r->mode[set][words & 31] = *(AF_1553DataWord *)dw;
    else memcpy(r->data[set][sa], dw, (size_t)(words < 0 ? 0 : words > 32 ? 32 : words) * sizeof(AF_1553DataWord));
    kick1553(channel, -1, rt, sa);
    return 0;
}

EXPORT int AF_1553RTClearData(AF_HANDLE handle, int32_t channel, int32_t rt, int32_t set)
{
    CHRT(channel, rt);
    if (set < 0 || set >= MAXRTSET) return E_ARGS;
    pump();
    memset(dev.rte[channel][rt].data[set], 0, sizeof dev.rte[channel][rt].data[set]);
    memset(dev.rte[channel][rt].mode[set], 0, sizeof dev.rte[channel][rt].mode[set]);
    return 0;
}

static int rt_word(AF_HANDLE handle, int channel, int rt, int set, int sa, int index, const AF_1553DataWord *dw, int n)
{
    RTE *r;
    CHRT(channel, rt);
    if (set < 0 || set >= MAXRTSET || sa < 0 || sa > 31 || index < 0 || index + n > 32 || !dw) return E_ARGS;
    pump();
    r = &dev.rte[channel][rt];
    if (sa == 0 || sa == 31) memcpy(&r->mode[set][index], dw, (size_t)n * sizeof *dw);
    else memcpy(&r->data[set][sa][index], dw, (size_t)n * sizeof *dw);
    kick1553(channel, -1, rt, sa);
    return 0;
}
EXPORT int AF_1553RTUpdateWord(AF_HANDLE handle, int32_t channel, int32_t rt, int32_t set, int32_t sa, int32_t index, AF_1553DataWord *dw)
{
    return rt_word(handle, channel, rt, set, sa, index, dw, 1);
}
EXPORT int AF_1553RTUpdateDoubleWord(AF_HANDLE handle, int32_t channel, int32_t rt, int32_t set, int32_t sa, int32_t index, void *dw)
{
    return rt_word(handle, channel, rt, set, sa, index, dw, 2);
}

/* ------------------------------------------------------------------ device functions */

#define CHF(f) \
    if (!is_dev(handle)) return E_HANDLE; \
    if ((f) < 0 || (f) >= NFUNC) return E_ARGS

EXPORT int AF_FuncParameters(AF_HANDLE handle, int32_t func_no, int32_t mask, BOOL32 enabled, BOOL32 Logged)
{
    CHF(func_no);
    dev.func[func_no].mask = mask;
    dev.func[func_no].enabled = enabled != 0;
    dev.func[func_no].logged = Logged != 0;
    return 0;
}

EXPORT int AF_FuncData(AF_HANDLE handle, int32_t func_no, void *data_array, int32_t length)
{
    CHF(func_no);
    if (length < 0 || length > 256 || (length && !data_array)) return E_ARGS;
    memcpy(dev.func[func_no].data, data_array, (size_t)length * sizeof(int32_t));
    dev.func[func_no].n = length;
    dev.func[func_no].idx = -1;
    return 0;
}

EXPORT int AF_ClearFuncData(AF_HANDLE handle, int32_t func_no)
{
    CHF(func_no);
    dev.func[func_no].n = 0;
    dev.func[func_no].idx = -1;
    return 0;
}

/* A nudge makes the function step at once to its next data value: notified, and logged. */
EXPORT int AF_FuncNudge(AF_HANDLE handle, int32_t func_no, int32_t func_repetition)
{
    Func *f;
    AF_GNM g;
    CHF(func_no);
    f = &dev.func[func_no];
    if (!f->n) return (int)0x8000000B;                        /* no trigger function */
    pump();
    f->idx = (f->idx + 1) % f->n;
    memset(&g, 0, sizeof g);
    g.time_ticks = dev.running ? now_ms() : 0;
    g.type = T_FUNC;
    g.funcno = func_no;
    if (dev.running) emit(&g);
    if (dev.func_notify) dev.func_notify((int16_t)func_no, f->idx, (uint32_t)f->data[f->idx]);
    return 0;
}

EXPORT int AF_FuncNotify(AF_HANDLE handle, FuncNotifyCb notify_func)
{
    if (!is_dev(handle)) return E_HANDLE;
    dev.func_notify = notify_func;
    return 0;
}
