/*
 * convert.c - replacement for the outside convert.dll (bit and value conversion), which cannot be
 * had here. Built into libconvert.so, which Mono loads for `Lib "convert.dll"` in
 * src/HW_DLLS/CONVERT.vb. Written from the library's callers (Data/Convert.vb, Helper.vb, the
 * A429/A717/M1553 transmit and receive code) and ARINC 429 / MIL-STD-1553 conventions.
 *
 * Words: bit n is 1 << (n-1). ARINC 429: label bits 1-8 (the label number as the library holds
 * it, e.g. octal 310 = 0xC8, stored as plain binary: the library reads the SDI back as
 * (raw >> 8) & 3 and compares labels by number), SDI bits 9-10, SSM bits 30-31 (bit 31 the high
 * one, as the library's own custom SSM encode uses), parity bit 32.
 *
 * Encode/Decode/GetRange: a field runs from msb_pos down `length` bits, sign bit at sign_pos
 * (0 = none), LSB weight = msb_weight / 2^(length-1) (msb_weight 0 gives LSB 1). Returns 0 on
 * success, else a CV_ERROR code (CONVERT.vb). Numbers use '.' whatever the locale.
 * Type specifics (fixed formats where the library clears weight/precision for the type):
 *   two's complement / signed binary (sign-magnitude) / unsigned binary: as above, `precision`
 *     decimals, sign shown as the negative / positive prefix ("-" when the negative one is empty);
 *   BCD: 4-bit digits from the field's low end (the top digit may be narrower), value =
 *     digits / 10^precision; "SSM sign": SSM 11 = minus, 00 = plus;
 *   discrete / enum: field value n <-> n-th text of enum_text split on ';';
 *   hex: upper case, zero padded, no prefix; decimal: unsigned integer; binary: '0'/'1' text;
 *   lat / long: two's complement, sign bit just above the field, MSB weight 90 degrees, shown
 *     as N/S or E/W and degrees; latitude limited to 90;
 *   "Bit 18 = 0.05" / "Bit 14 = 0.5": unsigned, that bit (absolute position) has that weight;
 *   +100: unsigned field holding value + 100 (value = field - 100);
 *   date: BCD DD/MM/YY (2+4, 1+4, 4+4 bits) from msb_pos; date/flight leg: that date then the
 *     rest of the field as the leg number, "DD/MM/YY L";
 *   BCD time: HH:MM:SS (2+4, 3+4, 3+4 bits), binary time: HH:MM:SS (5, 6, 6 bits); a field
 *     too short for seconds gives HH:MM.
 */
#include <ctype.h>
#include <math.h>
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>

typedef struct {
    int32_t sign_pos;
    int32_t msb_pos;
    double msb_weight;
    int32_t precision;
    int32_t length;
    const char *positive;
    const char *negative;
    const char *enum_text;
} CV_CONVERSION;

enum { CV_TWOSCOMP, CV_SIGNED_BIN, CV_UNSIGNED_BIN, CV_BCD_NO_SIGN, CV_BCD_SSM_SIGN, CV_DISCRETE,
       CV_ENUM, CV_HEX, CV_LAT, CV_LONG, CV_BIT18_0_05, CV_BIT14_0_5, CV_PLUS100, CV_DATE_FLT_LEG,
       CV_BCD_TIME, CV_BIN_TIME, CV_DATE, CV_DECIMAL, CV_BINARY };

enum { CV_OK, CV_ERROR_TYPE, CV_ERROR_FORMAT, CV_ERROR_RANGE, CV_ERROR_DEFINITION, CV_ERROR_SSM,
       CV_ERROR_DATA, CV_ERROR_SSM_AND_DATA, CV_INTERNAL_ERROR };

#define EXPORT __attribute__((visibility("default")))

/* ---------------------------------------------------------------- word bits */

EXPORT uint32_t Convert_SetLabel(uint32_t word, int32_t label)
{
    return (word & ~0xFFu) | ((uint32_t)label & 0xFFu);
}

EXPORT uint32_t Convert_SetSDI(uint32_t word, int32_t sdi)
{
    return (word & ~0x300u) | (((uint32_t)sdi & 3u) << 8);
}

EXPORT uint32_t Convert_SetSSM(uint32_t word, int32_t ssm)
{
    return (word & ~0x60000000u) | (((uint32_t)ssm & 3u) << 29);
}

static int ones31(uint32_t w)
{
    int n = 0;
    for (w &= 0x7FFFFFFFu; w; w &= w - 1) n++;
    return n;
}

/* Bit 32 makes the count of ones in the whole word odd. */
EXPORT uint32_t Convert_CalcOddParity(uint32_t word)
{
    word &= 0x7FFFFFFFu;
    return (ones31(word) & 1) ? word : word | 0x80000000u;
}

/* Bit 32 makes the count of ones in the whole word even. */
EXPORT uint32_t Convert_CalcEvenParity(uint32_t word)
{
    word &= 0x7FFFFFFFu;
    return (ones31(word) & 1) ? word | 0x80000000u : word;
}

/* ---------------------------------------------------------------- helpers */

static uint32_t mask(int n) { return n >= 32 ? 0xFFFFFFFFu : ((1u << n) - 1u); }

/* n bits whose top one is bit `top` (1-based). */
static uint32_t getb(uint32_t w, int top, int n) { return (w >> (top - n)) & mask(n); }

static uint32_t putb(uint32_t w, int top, int n, uint32_t v)
{
    uint32_t m = mask(n) << (top - n);
    return (w & ~m) | ((v << (top - n)) & m);
}

static int put(char *out, int len, const char *s)
{
    if (out && len > 0) snprintf(out, (size_t)len, "%s", s);
    return CV_OK;
}

static const char *str(const char *s) { return s ? s : ""; }

static const char *skipsp(const char *s)
{
    while (*s == ' ' || *s == '\t') s++;
    return s;
}

/* Unsigned decimal integer, digits only, whole text (spaces around allowed). */
static int parse_uint(const char **ps, long long *v)
{
    const char *s = skipsp(*ps);
    long long n = 0;
    if (!isdigit((unsigned char)*s)) return CV_ERROR_FORMAT;
    while (isdigit((unsigned char)*s)) {
        if (n > 100000000000LL) return CV_ERROR_RANGE;
        n = n * 10 + (*s++ - '0');
    }
    *ps = skipsp(s);
    *v = n;
    return CV_OK;
}

/* [+|-]digits[.digits] or .digits, '.' whatever the locale; the whole text must be used. */
static int parse_num(const char *s, double *v, int allow_sign)
{
    unsigned long long m = 0;
    int neg = 0, digits = 0, frac = 0, dot = 0, exp10 = 0;
    s = skipsp(s);
    if (allow_sign && (*s == '-' || *s == '+')) neg = (*s++ == '-');
    for (;; s++) {
        if (isdigit((unsigned char)*s)) {
            digits++;
            if (m < 100000000000000000ULL) { m = m * 10 + (unsigned)(*s - '0'); if (dot) frac++; }
            else if (!dot) exp10++;
        } else if (*s == '.' && !dot) dot = 1;
        else break;
    }
    if (!digits || *skipsp(s)) return CV_ERROR_FORMAT;
    *v = (double)m * pow(10.0, exp10 - frac);
    if (neg) *v = -*v;
    return CV_OK;
}

/* Text with a positive / negative prefix (either may be empty; "-" / "+" always accepted). */
static int parse_signed(const char *s, const char *pos, const char *neg, double *v)
{
    size_t np = strlen(pos), nn = strlen(neg);
    s = skipsp(s);
    if (nn && !strncasecmp(s, neg, nn)) {
        int r = parse_num(s + nn, v, 0);
        *v = -*v;
        return r;
    }
    if (np && !strncasecmp(s, pos, np)) return parse_num(s + np, v, 0);
    return parse_num(s, v, 1);
}

/* Fixed-point text, '.' as decimal point whatever the locale, with the sign as a prefix. */
static void fmt_num(char *buf, size_t n, double v, int dec, const char *pos, const char *neg)
{
    char t[352];
    int isneg = v < 0 && fabs(v) >= 0.5 * pow(10.0, -dec);
    snprintf(t, sizeof t, "%.*f", dec, fabs(v));
    for (char *p = t; *p; p++)
        if (!isdigit((unsigned char)*p)) *p = '.';
    snprintf(buf, n, "%s%s", isneg ? (*neg ? neg : "-") : pos, t);
}

/* n-th entry of a ';' list into buf; returns 0 when there is none. */
static int enum_item(const char *list, int idx, char *buf, size_t n)
{
    const char *e;
    if (!list || !*list) return 0;
    for (; idx > 0; idx--) {
        list = strchr(list, ';');
        if (!list) return 0;
        list++;
    }
    e = strchr(list, ';');
    if (!e) e = list + strlen(list);
    snprintf(buf, n, "%.*s", (int)(e - list), list);
    return 1;
}

/* ---------------------------------------------------------------- field definition */

static int field_ok(const CV_CONVERSION *c)
{
    if (c->length < 1 || c->length > 32 || c->msb_pos < 1 || c->msb_pos > 32) return 0;
    if (c->msb_pos - c->length < 0 || c->sign_pos < 0 || c->sign_pos > 32) return 0;
    if (c->sign_pos && c->sign_pos <= c->msb_pos && c->sign_pos > c->msb_pos - c->length) return 0;
    return 1;
}

static uint32_t fget(uint32_t w, const CV_CONVERSION *c) { return getb(w, c->msb_pos, c->length); }

static uint32_t fput(uint32_t w, const CV_CONVERSION *c, uint32_t v)
{
    return putb(w, c->msb_pos, c->length, v);
}

/* ---------------------------------------------------------------- numeric types */

enum { K_UNS, K_TWOS, K_SMAG, K_BCD };

typedef struct {
    int kind, sbit, ssm, dec;
    double lsb, off, lim;
    long long nmin, nmax;
    const char *pos, *neg;
} NUM;

static int auto_dec(double lsb)
{
    int d;
    for (d = 0; d < 9; d++) {
        double x = lsb * pow(10.0, d);
        if (fabs(x - floor(x + 0.5)) < 1e-9 * (x > 1 ? x : 1)) break;
    }
    return d;
}

/* Sets up m for a numeric type; returns -1 for the other types. */
static int num_setup(int type, const CV_CONVERSION *c, NUM *m)
{
    long long full;
    int lsbpos = c->msb_pos - c->length + 1;
    memset(m, 0, sizeof *m);
    m->pos = "";
    m->neg = "";
    switch (type) {
    case CV_TWOSCOMP: case CV_SIGNED_BIN: case CV_UNSIGNED_BIN:
        m->kind = type == CV_TWOSCOMP ? K_TWOS : type == CV_SIGNED_BIN ? K_SMAG : K_UNS;
        m->sbit = type == CV_UNSIGNED_BIN ? 0 : c->sign_pos;
        if (!m->sbit) m->kind = K_UNS;
        m->lsb = c->msb_weight == 0 ? 1.0 : c->msb_weight / ldexp(1.0, c->length - 1);
        m->dec = c->precision;
        m->pos = str(c->positive);
        m->neg = str(c->negative);
        if (!(m->lsb > 0) || !isfinite(m->lsb)) return CV_ERROR_DEFINITION;
        break;
    case CV_BCD_NO_SIGN: case CV_BCD_SSM_SIGN:
        m->kind = K_BCD;
        m->ssm = type == CV_BCD_SSM_SIGN;
        m->dec = c->precision;
        m->lsb = pow(10.0, -c->precision);
        if (m->ssm) { m->pos = str(c->positive); m->neg = str(c->negative); }
        break;
    case CV_LAT: case CV_LONG:
        m->kind = K_TWOS;
        m->sbit = c->msb_pos + 1;
        m->lsb = 90.0 / ldexp(1.0, c->length - 1);
        m->dec = c->precision > 0 ? c->precision : 6;
        m->lim = type == CV_LAT ? 90.0 : 0;
        m->pos = type == CV_LAT ? "N" : "E";
        m->neg = type == CV_LAT ? "S" : "W";
        if (m->sbit > 32) return CV_ERROR_DEFINITION;
        break;
    case CV_BIT18_0_05: case CV_BIT14_0_5:
        m->kind = K_UNS;
        m->lsb = type == CV_BIT18_0_05 ? 0.05 * ldexp(1.0, lsbpos - 18) : 0.5 * ldexp(1.0, lsbpos - 14);
        m->dec = auto_dec(m->lsb);
        break;
    case CV_PLUS100: case CV_DECIMAL:
        m->kind = K_UNS;
        m->lsb = 1.0;
        m->off = type == CV_PLUS100 ? -100.0 : 0;
        break;
    default:
        return -1;
    }
    if (m->dec < 0 || m->dec > 15) return CV_ERROR_DEFINITION;
    full = (long long)mask(c->length);
    if (m->kind == K_BCD) {
        int top = c->length % 4 ? c->length % 4 : 4;
        long long p = 1;
        for (int i = 0; i < (c->length - 1) / 4; i++) p *= 10;
        m->nmax = (long long)((1 << top) - 1 > 9 ? 9 : (1 << top) - 1) * p + (p - 1);
        m->nmin = m->ssm ? -m->nmax : 0;
    } else {
        m->nmax = full;
        m->nmin = m->kind == K_TWOS ? -full - 1 : m->kind == K_SMAG ? -full : 0;
    }
    return CV_OK;
}

static uint32_t to_bcd(long long n)
{
    uint32_t r = 0;
    for (int sh = 0; n && sh < 32; sh += 4, n /= 10) r |= (uint32_t)(n % 10) << sh;
    return r;
}

/* Field integer of the word; CV_ERROR_DATA for a BCD digit above 9. */
static int num_get(uint32_t w, const CV_CONVERSION *c, const NUM *m, long long *n)
{
    uint32_t f = fget(w, c);
    int s = m->sbit ? (int)getb(w, m->sbit, 1) : 0;
    switch (m->kind) {
    case K_TWOS: *n = (long long)f - (s ? (long long)mask(c->length) + 1 : 0); break;
    case K_SMAG: *n = s ? -(long long)f : (long long)f; break;
    case K_BCD:
        *n = 0;
        for (int sh = (c->length - 1) / 4 * 4; sh >= 0; sh -= 4) {
            uint32_t d = (f >> sh) & 15u;
            if (d > 9) return CV_ERROR_DATA;
            *n = *n * 10 + d;
        }
        if (m->ssm && getb(w, 31, 2) == 3) *n = -*n;
        break;
    default: *n = f;
    }
    return CV_OK;
}

static uint32_t num_put(uint32_t w, const CV_CONVERSION *c, const NUM *m, long long n)
{
    switch (m->kind) {
    case K_TWOS:
        w = putb(w, m->sbit, 1, n < 0);
        return fput(w, c, (uint32_t)(n < 0 ? n + (long long)mask(c->length) + 1 : n));
    case K_SMAG:
        w = putb(w, m->sbit, 1, n < 0);
        return fput(w, c, (uint32_t)(n < 0 ? -n : n));
    case K_BCD:
        if (m->ssm) w = putb(w, 31, 2, n < 0 ? 3u : 0u);
        return fput(w, c, to_bcd(n < 0 ? -n : n));
    default:
        return fput(w, c, (uint32_t)n);
    }
}

static double num_val(const NUM *m, long long n)
{
    double v = (double)n * m->lsb + m->off;
    if (m->lim && v > m->lim) v = m->lim;
    if (m->lim && v < -m->lim) v = -m->lim;
    return v;
}

/* ---------------------------------------------------------------- dates and times */

typedef struct { int bcd, bits, min, max; } PART;   /* bcd: `bits` tens bits + 4 units bits */
static const PART P_DATE[3] = { {1, 2, 1, 31}, {1, 1, 1, 12}, {1, 4, 0, 99} };
static const PART P_BCDT[3] = { {1, 2, 0, 23}, {1, 3, 0, 59}, {1, 3, 0, 59} };
static const PART P_BINT[3] = { {0, 5, 0, 23}, {0, 6, 0, 59}, {0, 6, 0, 59} };

typedef struct { const PART *p; int np, used, legbits; char sep; } DT;

static int dt_setup(int type, const CV_CONVERSION *c, DT *d)
{
    int w = 0;
    memset(d, 0, sizeof *d);
    d->p = type == CV_BCD_TIME ? P_BCDT : type == CV_BIN_TIME ? P_BINT : P_DATE;
    d->sep = (type == CV_BCD_TIME || type == CV_BIN_TIME) ? ':' : '/';
    for (d->np = 0; d->np < 3; d->np++) {
        int pw = d->p[d->np].bits + (d->p[d->np].bcd ? 4 : 0);
        if (w + pw > c->length) break;
        w += pw;
    }
    d->used = w;
    if (d->np < (d->sep == '/' ? 3 : 2)) return CV_ERROR_DEFINITION;
    if (type == CV_DATE_FLT_LEG) d->legbits = c->length - w;
    return CV_OK;
}

static int dt_decode(uint32_t word, const CV_CONVERSION *c, const DT *d, char *buf, size_t n)
{
    int top = c->msb_pos, len = 0;
    for (int i = 0; i < d->np; i++) {
        const PART *p = &d->p[i];
        int v;
        if (p->bcd) {
            int u = (int)getb(word, top - p->bits, 4);
            if (u > 9) return CV_ERROR_DATA;
            v = (int)getb(word, top, p->bits) * 10 + u;
            top -= p->bits + 4;
        } else {
            v = (int)getb(word, top, p->bits);
            top -= p->bits;
        }
        if (v < p->min || v > p->max) return CV_ERROR_DATA;
        len += snprintf(buf + len, n - (size_t)len, "%.*s%02d", i ? 1 : 0, &d->sep, v);
    }
    if (d->legbits) snprintf(buf + len, n - (size_t)len, " %u", getb(word, top, d->legbits));
    return CV_OK;
}

static int dt_encode(const char *s, uint32_t *word, const CV_CONVERSION *c, const DT *d)
{
    uint32_t w = *word;
    int top = c->msb_pos, r;
    long long v;
    for (int i = 0; i < d->np; i++) {
        const PART *p = &d->p[i];
        if (i) {
            if (*s != d->sep) return CV_ERROR_FORMAT;
            s++;
        }
        if ((r = parse_uint(&s, &v))) return r;
        if (v < p->min || v > p->max) return CV_ERROR_RANGE;
        if (p->bcd) {
            w = putb(w, top, p->bits, (uint32_t)(v / 10));
            w = putb(w, top - p->bits, 4, (uint32_t)(v % 10));
            top -= p->bits + 4;
        } else {
            w = putb(w, top, p->bits, (uint32_t)v);
            top -= p->bits;
        }
    }
    if (d->legbits) {
        if ((r = parse_uint(&s, &v))) return r;
        if (v > (long long)mask(d->legbits)) return CV_ERROR_RANGE;
        w = putb(w, top, d->legbits, (uint32_t)v);
    }
    if (*s) return CV_ERROR_FORMAT;
    *word = w;
    return CV_OK;
}

static void dt_limit(const DT *d, int hi, char *buf, size_t n)
{
    int len = 0;
    for (int i = 0; i < d->np; i++)
        len += snprintf(buf + len, n - (size_t)len, "%.*s%02d", i ? 1 : 0, &d->sep,
                        hi ? d->p[i].max : d->p[i].min);
    if (d->legbits) snprintf(buf + len, n - (size_t)len, " %u", hi ? mask(d->legbits) : 0u);
}

/* ---------------------------------------------------------------- entry points */

static int is_dt(int type)
{
    return type == CV_DATE || type == CV_DATE_FLT_LEG || type == CV_BCD_TIME || type == CV_BIN_TIME;
}

static int enum_count(const CV_CONVERSION *c)
{
    char t[256];
    int n = 0;
    while (enum_item(c->enum_text, n, t, sizeof t)) n++;
    return n;
}

static int check(int type, const CV_CONVERSION *c)
{
    if (!c) return CV_INTERNAL_ERROR;
    if (type < CV_TWOSCOMP || type > CV_BINARY) return CV_ERROR_TYPE;
    if (!field_ok(c)) return CV_ERROR_DEFINITION;
    if ((type == CV_ENUM || type == CV_DISCRETE) && !enum_count(c)) return CV_ERROR_DEFINITION;
    return CV_OK;
}

/* Only *word changes; the text buffer (strlen+1 bytes) is left as it is. */
EXPORT int32_t Convert_Encode(int32_t type, const CV_CONVERSION *conv, const char *value,
                              int32_t length, uint32_t *word)
{
    NUM m;
    DT d;
    int r;
    (void)length;
    if ((r = check(type, conv))) return r;
    if (!value || !word) return CV_INTERNAL_ERROR;
    if ((r = num_setup(type, conv, &m)) >= 0) {
        double v, x;
        long long n;
        if (r) return r;
        if ((r = parse_signed(value, m.pos, m.neg, &v))) return r;
        if (m.lim && fabs(v) > m.lim) return CV_ERROR_RANGE;
        x = floor((v - m.off) / m.lsb + 0.5);
        if (!(fabs(x) < 9e15)) return CV_ERROR_RANGE;
        n = (long long)x;
        if (n < m.nmin || n > m.nmax) return CV_ERROR_RANGE;
        *word = num_put(*word, conv, &m, n);
        return CV_OK;
    }
    if (is_dt(type)) {
        if ((r = dt_setup(type, conv, &d))) return r;
        return dt_encode(skipsp(value), word, conv, &d);
    }
    if (type == CV_ENUM || type == CV_DISCRETE) {
        char t[256];
        for (int i = 0; enum_item(conv->enum_text, i, t, sizeof t); i++)
            if (!strcmp(t, value)) {
                if ((uint32_t)i > mask(conv->length)) return CV_ERROR_RANGE;
                *word = fput(*word, conv, (uint32_t)i);
                return CV_OK;
            }
        return CV_ERROR_FORMAT;
    }
    {   /* hex, binary */
        int base = type == CV_HEX ? 16 : 2, digits = 0;
        unsigned long long n = 0;
        const char *s = skipsp(value);
        for (; *s; s++, digits++) {
            int dv = isdigit((unsigned char)*s) ? *s - '0'
                   : isxdigit((unsigned char)*s) ? toupper((unsigned char)*s) - 'A' + 10 : 99;
            if (dv >= base) break;
            n = n * (unsigned)base + (unsigned)dv;
            if (n > 0xFFFFFFFFull) return CV_ERROR_RANGE;
        }
        if (!digits || *skipsp(s)) return CV_ERROR_FORMAT;
        if (n > mask(conv->length)) return CV_ERROR_RANGE;
        *word = fput(*word, conv, (uint32_t)n);
        return CV_OK;
    }
}

EXPORT int32_t Convert_Decode(int32_t type, const CV_CONVERSION *conv, char *value,
                              int32_t length, uint32_t word)
{
    char buf[400];
    NUM m;
    DT d;
    int r;
    if (!value || length <= 0) return CV_INTERNAL_ERROR;
    value[0] = 0;
    if ((r = check(type, conv))) return r;
    buf[0] = 0;
    if ((r = num_setup(type, conv, &m)) >= 0) {
        long long n;
        if (r || (r = num_get(word, conv, &m, &n))) return r;
        fmt_num(buf, sizeof buf, num_val(&m, n), m.dec, m.pos, m.neg);
    } else if (is_dt(type)) {
        if ((r = dt_setup(type, conv, &d)) || (r = dt_decode(word, conv, &d, buf, sizeof buf)))
            return r;
    } else if (type == CV_ENUM || type == CV_DISCRETE) {
        if (!enum_item(conv->enum_text, (int)fget(word, conv), buf, sizeof buf)) return CV_ERROR_DATA;
    } else if (type == CV_HEX) {
        snprintf(buf, sizeof buf, "%0*X", (conv->length + 3) / 4, fget(word, conv));
    } else {   /* binary */
        uint32_t f = fget(word, conv);
        for (int i = 0; i < conv->length; i++) buf[i] = (char)('0' + ((f >> (conv->length - 1 - i)) & 1));
        buf[conv->length] = 0;
    }
    return put(value, length, buf);
}

EXPORT int32_t Convert_GetRange(int32_t type, const CV_CONVERSION *conv, char *min, char *max,
                                int32_t length)
{
    char lo[400], hi[400];
    NUM m;
    DT d;
    int r;
    if (!min || !max || length <= 0) return CV_INTERNAL_ERROR;
    min[0] = max[0] = 0;
    if ((r = check(type, conv))) return r;
    if ((r = num_setup(type, conv, &m)) >= 0) {
        if (r) return r;
        fmt_num(lo, sizeof lo, num_val(&m, m.nmin), m.dec, m.pos, m.neg);
        fmt_num(hi, sizeof hi, num_val(&m, m.nmax), m.dec, m.pos, m.neg);
    } else if (is_dt(type)) {
        if ((r = dt_setup(type, conv, &d))) return r;
        dt_limit(&d, 0, lo, sizeof lo);
        dt_limit(&d, 1, hi, sizeof hi);
    } else if (type == CV_ENUM || type == CV_DISCRETE) {
        int n = enum_count(conv);
        if ((uint32_t)(n - 1) > mask(conv->length)) n = (int)mask(conv->length) + 1;
        enum_item(conv->enum_text, 0, lo, sizeof lo);
        enum_item(conv->enum_text, n - 1, hi, sizeof hi);
    } else {
        uint32_t z = 0, f = mask(conv->length);
        CV_CONVERSION c = *conv;
        c.msb_pos = conv->length;
        Convert_Decode(type, &c, lo, sizeof lo, z);
        Convert_Decode(type, &c, hi, sizeof hi, f);
    }
    put(min, length, lo);
    return put(max, length, hi);
}
