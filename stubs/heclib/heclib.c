/*
 * Stand-in for the native DSS library (HECLIB.dll) that DSSIO calls through DllImport.
 * It is not the real library and does not read or write real DSS files: it keeps the records
 * of one "DSS file" in its own simple binary format in the file at the path given to ZOPEN,
 * and implements only the entry points DSSIO calls, with the signatures its DllImports declare
 * (every argument by pointer, bool as a 4-byte int, strings as char pointers with their lengths
 * as trailing ints by value; output strings are blank-padded).
 * Built with gcc into libHECLIB.so, which Mono loads for "HECLIB.dll" (see DSSIO.csproj).
 */
#include <ctype.h>
#include <stdarg.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <time.h>

#define MISSING (-901.0)
#define PARTLEN 65
#define MAGIC "HECSTUB1"

/* ---------- records and their file ---------- */

typedef struct {
    char path[400];
    int type, n;            /* type: 100 RTS, 105 RTD, 110 ITS, 115 ITD, 200 PD, 205 PDD */
    long long start;        /* regular series: minutes (from day 0) of the first value */
    char units[72], dtype[72], supp[1024], tzname[72];
    int tzoff, ncoords, cdesc[6];
    double coords[3];
    int nord, ncurve, ihoriz, haslabel;
    char c1u[72], c1t[72], c2u[72], c2t[72], label[136];
    long long wtime;
    double *v;              /* values */
    long long *t;           /* irregular series: minutes (from day 0) of each value */
} Rec;

typedef struct { Rec *r; int n, cap; } Db;

static void db_free(Db *db) {
    for (int i = 0; i < db->n; i++) { free(db->r[i].v); free(db->r[i].t); }
    free(db->r);
    db->r = NULL; db->n = db->cap = 0;
}

static int is_irr(int type) { return type == 110 || type == 115; }

static int db_load(const char *fn, Db *db) {
    memset(db, 0, sizeof *db);
    FILE *f = fopen(fn, "rb");
    if (!f) return -1;
    char magic[8];
    int n = 0;
    if (fread(magic, 1, 8, f) != 8 || memcmp(magic, MAGIC, 8) != 0 || fread(&n, sizeof n, 1, f) != 1) {
        fclose(f);
        return -3;
    }
    db->r = calloc(n > 0 ? n : 1, sizeof(Rec));
    db->cap = n > 0 ? n : 1;
    for (int i = 0; i < n; i++) {
        Rec *r = &db->r[i];
        if (fread(r, sizeof(Rec), 1, f) != 1) break;
        r->v = calloc(r->n > 0 ? r->n : 1, sizeof(double));
        r->t = is_irr(r->type) ? calloc(r->n > 0 ? r->n : 1, sizeof(long long)) : NULL;
        if (fread(r->v, sizeof(double), r->n, f) != (size_t)r->n) break;
        if (r->t && fread(r->t, sizeof(long long), r->n, f) != (size_t)r->n) break;
        db->n++;
    }
    fclose(f);
    return 0;
}

static int db_save(const char *fn, Db *db) {
    FILE *f = fopen(fn, "wb");
    if (!f) return -1;
    fwrite(MAGIC, 1, 8, f);
    fwrite(&db->n, sizeof db->n, 1, f);
    for (int i = 0; i < db->n; i++) {
        Rec copy = db->r[i];
        copy.v = NULL; copy.t = NULL;
        fwrite(&copy, sizeof(Rec), 1, f);
        fwrite(db->r[i].v, sizeof(double), db->r[i].n, f);
        if (is_irr(db->r[i].type)) fwrite(db->r[i].t, sizeof(long long), db->r[i].n, f);
    }
    fclose(f);
    return 0;
}

static Rec *db_find(Db *db, const char *path) {
    for (int i = 0; i < db->n; i++)
        if (strcasecmp(db->r[i].path, path) == 0) return &db->r[i];
    return NULL;
}

static Rec *db_add(Db *db, const char *path, int type) {
    Rec *r = db_find(db, path);
    if (r) return r;
    if (db->n == db->cap) {
        db->cap = db->cap ? db->cap * 2 : 8;
        db->r = realloc(db->r, db->cap * sizeof(Rec));
    }
    r = &db->r[db->n++];
    memset(r, 0, sizeof *r);
    snprintf(r->path, sizeof r->path, "%s", path);
    r->type = type;
    return r;
}

/* ---------- open files, units and messages ---------- */

static struct { int unit; FILE *f; } units[64];
static int mlevel = 0, munit = 0;

static FILE *unit_file(int unit) {
    for (int i = 0; i < 64; i++)
        if (units[i].f && units[i].unit == unit) return units[i].f;
    return NULL;
}

static int unit_open(int unit, const char *fn, const char *mode) {
    for (int i = 0; i < 64; i++)
        if (units[i].f && units[i].unit == unit) { fclose(units[i].f); units[i].f = NULL; }
    for (int i = 0; i < 64; i++)
        if (!units[i].f) {
            units[i].f = fopen(fn, mode);
            units[i].unit = unit;
            return units[i].f ? 0 : -1;
        }
    return -1;
}

static int unit_close(int unit) {
    for (int i = 0; i < 64; i++)
        if (units[i].f && units[i].unit == unit) { fclose(units[i].f); units[i].f = NULL; return 0; }
    return -1;
}

static void msg(const char *fmt, ...) {
    FILE *f = mlevel > 0 ? unit_file(munit) : NULL;
    if (!f) return;
    va_list ap;
    va_start(ap, fmt);
    vfprintf(f, fmt, ap);
    va_end(ap);
    fputc('\n', f);
    fflush(f);
}

/* ---------- strings ---------- */

static void getstr(char *dst, size_t cap, const char *src, int len) {
    size_t n = 0;
    if (src && len > 0) {
        n = strnlen(src, (size_t)len);
        if (n >= cap) n = cap - 1;
        memcpy(dst, src, n);
    }
    dst[n] = 0;
    while (n > 0 && dst[n - 1] == ' ') dst[--n] = 0;
}

static void putstr(char *dst, int len, const char *src) {
    if (!dst || len <= 0) return;
    int n = (int)strlen(src);
    if (n > len) n = len;
    memcpy(dst, src, n);
    memset(dst + n, ' ', len - n);
}

static void filename(char *dst, size_t cap, const char *src, int len) {
    getstr(dst, cap, src, len);
    for (char *p = dst; *p; p++)
        if (*p == '\\') *p = '/';
}

/* ---------- pathnames ---------- */

static int split_path(const char *path, char parts[6][PARTLEN]) {
    size_t len = strlen(path);
    if (len < 7 || len > 391 || path[0] != '/' || path[len - 1] != '/') return -1;
    const char *p = path + 1;
    for (int i = 0; i < 6; i++) {
        const char *s = strchr(p, '/');
        if (!s || s - p >= PARTLEN) return -1;
        memcpy(parts[i], p, s - p);
        parts[i][s - p] = 0;
        p = s + 1;
    }
    return *p == 0 ? 0 : -1;
}

static void join_path(char *out, size_t cap, char parts[6][PARTLEN], const char *dpart) {
    snprintf(out, cap, "/%s/%s/%s/%s/%s/%s/", parts[0], parts[1], parts[2], dpart ? dpart : parts[3], parts[4], parts[5]);
}

/* ---------- dates: day 0 is 31 Dec 1899, times are minutes from it ---------- */

static long days_from_civil(long y, int m, int d) {
    y -= m <= 2;
    long era = (y >= 0 ? y : y - 399) / 400;
    long yoe = y - era * 400;
    long doy = (153 * (m > 2 ? m - 3 : m + 9) + 2) / 5 + d - 1;
    long doe = yoe * 365 + yoe / 4 - yoe / 100 + doy;
    return era * 146097 + doe - 719468;
}

static void civil_from_days(long z, int *y, int *m, int *d) {
    z += 719468;
    long era = (z >= 0 ? z : z - 146096) / 146097;
    long doe = z - era * 146097;
    long yoe = (doe - doe / 1460 + doe / 36524 - doe / 146096) / 365;
    long doy = doe - (365 * yoe + yoe / 4 - yoe / 100);
    long mp = (5 * doy + 2) / 153;
    *d = (int)(doy - (153 * mp + 2) / 5 + 1);
    *m = (int)(mp < 10 ? mp + 3 : mp - 9);
    *y = (int)(yoe + era * 400 + (*m <= 2));
}

static long julian(int y, int m, int d) { return days_from_civil(y, m, d) - days_from_civil(1899, 12, 31); }

static long long floordiv(long long a, long long b) { return a >= 0 ? a / b : -((-a + b - 1) / b); }

static void ymd_of(long long minutes, int *y, int *m, int *d) {
    civil_from_days(floordiv(minutes, 1440) + days_from_civil(1899, 12, 31), y, m, d);
}

static const char *MONTHS[] = {"JAN", "FEB", "MAR", "APR", "MAY", "JUN", "JUL", "AUG", "SEP", "OCT", "NOV", "DEC"};

static int parse_date(const char *s, long *jul) {
    char buf[16];
    int n = 0;
    while (*s == ' ') s++;
    while (s[n] && s[n] != ' ' && n < 15) { buf[n] = (char)toupper((unsigned char)s[n]); n++; }
    buf[n] = 0;
    if (n != 9 || !isdigit((unsigned char)buf[0]) || !isdigit((unsigned char)buf[1])) return -1;
    int mon = 0;
    for (int i = 0; i < 12; i++)
        if (strncmp(buf + 2, MONTHS[i], 3) == 0) mon = i + 1;
    if (!mon) return -1;
    for (int i = 5; i < 9; i++)
        if (!isdigit((unsigned char)buf[i])) return -1;
    int day = (buf[0] - '0') * 10 + buf[1] - '0', year = atoi(buf + 5);
    if (day < 1 || day > 31) return -1;
    *jul = julian(year, mon, day);
    return 0;
}

static int parse_time(const char *s, int *minutes) {
    if (strlen(s) != 4) return -1;
    for (int i = 0; i < 4; i++)
        if (!isdigit((unsigned char)s[i])) return -1;
    int h = (s[0] - '0') * 10 + s[1] - '0', m = (s[2] - '0') * 10 + s[3] - '0';
    if (h > 24 || m > 59) return -1;
    *minutes = h * 60 + m;
    return 0;
}

static void format_date(long long minutes, char *out) {
    int y, m, d;
    ymd_of(minutes, &y, &m, &d);
    sprintf(out, "%02d%s%04d", d, MONTHS[m - 1], y);
}

/* ---------- intervals and blocks ---------- */

enum { B_DAY, B_MONTH, B_YEAR, B_DECADE, B_CENTURY };

static const struct { const char *e; int minutes, months, block; } IVL[] = {
    {"1MIN", 1, 0, B_DAY}, {"2MIN", 2, 0, B_DAY}, {"3MIN", 3, 0, B_DAY}, {"4MIN", 4, 0, B_DAY},
    {"5MIN", 5, 0, B_DAY}, {"6MIN", 6, 0, B_DAY}, {"10MIN", 10, 0, B_DAY},
    {"12MIN", 12, 0, B_MONTH}, {"15MIN", 15, 0, B_MONTH}, {"20MIN", 20, 0, B_MONTH}, {"30MIN", 30, 0, B_MONTH},
    {"1HOUR", 60, 0, B_MONTH}, {"2HOUR", 120, 0, B_MONTH}, {"3HOUR", 180, 0, B_MONTH}, {"4HOUR", 240, 0, B_MONTH},
    {"6HOUR", 360, 0, B_MONTH}, {"8HOUR", 480, 0, B_MONTH}, {"12HOUR", 720, 0, B_MONTH},
    {"1DAY", 1440, 0, B_YEAR}, {"1WEEK", 10080, 0, B_DECADE}, {"1MON", 0, 1, B_DECADE}, {"1YEAR", 0, 12, B_CENTURY},
    {"IR-DAY", -1, 0, B_DAY}, {"IR-MONTH", -1, 0, B_MONTH}, {"IR-YEAR", -1, 0, B_YEAR}, {"IR-DECADE", -1, 0, B_DECADE},
};

static int interval(const char *epart) {
    for (int i = 0; i < (int)(sizeof IVL / sizeof IVL[0]); i++)
        if (strcasecmp(IVL[i].e, epart) == 0) return i;
    return -1;
}

static long long block_start(long long t, int block) {
    int y, m, d;
    ymd_of(t, &y, &m, &d);
    switch (block) {
    case B_DAY: return floordiv(t, 1440) * 1440;
    case B_MONTH: return julian(y, m, 1) * 1440LL;
    case B_YEAR: return julian(y, 1, 1) * 1440LL;
    case B_DECADE: return julian(y - ((y % 10) + 10) % 10, 1, 1) * 1440LL;
    default: return julian(y - ((y % 100) + 100) % 100, 1, 1) * 1440LL;
    }
}

static long long block_next(long long start, int block) {
    int y, m, d;
    ymd_of(start, &y, &m, &d);
    switch (block) {
    case B_DAY: return start + 1440;
    case B_MONTH: return (m == 12 ? julian(y + 1, 1, 1) : julian(y, m + 1, 1)) * 1440LL;
    case B_YEAR: return julian(y + 1, 1, 1) * 1440LL;
    case B_DECADE: return julian(y + 10, 1, 1) * 1440LL;
    default: return julian(y + 100, 1, 1) * 1440LL;
    }
}

static long long add_months(long long t, long long k) {
    int y, m, d;
    ymd_of(t, &y, &m, &d);
    long long mi = (long long)y * 12 + (m - 1) + k;
    return julian((int)floordiv(mi, 12), (int)(mi - floordiv(mi, 12) * 12) + 1, 1) * 1440LL;
}

/* time of the i-th value of a regular series that starts on a boundary */
static long long step(long long start, int iv, long long i) {
    return IVL[iv].minutes > 0 ? start + i * IVL[iv].minutes : add_months(start, i * IVL[iv].months);
}

/* the first interval boundary at or after t; boundaries are counted from midnight */
static long long align_up(long long t, int iv) {
    if (IVL[iv].minutes > 0) return -floordiv(-t, IVL[iv].minutes) * IVL[iv].minutes;
    long long b = block_start(t, IVL[iv].months == 12 ? B_YEAR : B_MONTH);
    return b == t ? t : add_months(b, IVL[iv].months);
}

static long long index_of(long long start, int iv, long long t) {
    if (IVL[iv].minutes > 0) return (t - start) / IVL[iv].minutes;
    int y1, m1, d1, y2, m2, d2;
    ymd_of(start, &y1, &m1, &d1);
    ymd_of(t, &y2, &m2, &d2);
    return ((y2 - y1) * 12LL + (m2 - m1)) / IVL[iv].months;
}

/* ---------- opening the file an IFLTAB names ---------- */

/* The caller's IFLTAB array (1200 ints) holds the open file: a mark, then its name. */
#define IFL_OPEN 0x53534448
static const char *ifl_file(int *ifltab) {
    return (ifltab && ifltab[0] == IFL_OPEN) ? (const char *)(ifltab + 1) : NULL;
}

static int ifl_load(int *ifltab, Db *db) {
    const char *fn = ifl_file(ifltab);
    if (!fn) { memset(db, 0, sizeof *db); return -1; }
    return db_load(fn, db);
}

static void ifl_save(int *ifltab, Db *db) {
    const char *fn = ifl_file(ifltab);
    if (fn) db_save(fn, db);
}

/* ---------- regular series: storing and reading across blocks ---------- */

/* A regular value stands for the interval that ends at its time, so a value on a block's first
   midnight belongs to the block before (midnight is 2400 of the day before). */
static Rec *regular_block(Db *db, char parts[6][PARTLEN], long long t, int iv, int type) {
    char d[16], path[400];
    format_date(block_start(t - 1, IVL[iv].block), d);
    join_path(path, sizeof path, parts, d);
    return type ? db_add(db, path, type) : db_find(db, path);
}

static void regular_put(Rec *r, int iv, long long t, double v) {
    if (r->n == 0) {
        r->start = t;
        r->n = 1;
        r->v = realloc(r->v, sizeof(double));
        r->v[0] = v;
        return;
    }
    if (t < r->start) {
        long long k = index_of(t, iv, r->start);
        r->v = realloc(r->v, (r->n + k) * sizeof(double));
        memmove(r->v + k, r->v, r->n * sizeof(double));
        for (long long i = 0; i < k; i++) r->v[i] = MISSING;
        r->n += (int)k;
        r->start = t;
    }
    long long i = index_of(r->start, iv, t);
    if (i >= r->n) {
        r->v = realloc(r->v, (i + 1) * sizeof(double));
        for (long long j = r->n; j <= i; j++) r->v[j] = MISSING;
        r->n = (int)i + 1;
    }
    r->v[i] = v;
}

typedef struct {
    const char *units, *dtype, *supp, *tzname;
    int tzoff, ncoords, ncdesc;
    const double *coords;
    const int *cdesc;
} Meta;

static void set_meta(Rec *r, const Meta *m) {
    snprintf(r->units, sizeof r->units, "%s", m->units);
    snprintf(r->dtype, sizeof r->dtype, "%s", m->dtype);
    if (m->supp) snprintf(r->supp, sizeof r->supp, "%s", m->supp);
    if (m->tzname) snprintf(r->tzname, sizeof r->tzname, "%s", m->tzname);
    r->tzoff = m->tzoff;
    r->ncoords = m->ncoords > 3 ? 3 : (m->ncoords < 0 ? 0 : m->ncoords);
    for (int i = 0; i < r->ncoords; i++) r->coords[i] = m->coords[i];
    for (int i = 0; i < 6 && i < m->ncdesc; i++) r->cdesc[i] = m->cdesc[i];
    r->wtime = (long long)time(NULL);
}

static int store_regular(int *ifltab, const char *cpath, const char *cdate, const char *ctime, int nvals,
                         const float *fv, const double *dv, const Meta *meta) {
    char parts[6][PARTLEN];
    if (split_path(cpath, parts) != 0) return 24;
    int iv = interval(parts[4]);
    if (iv < 0 || IVL[iv].minutes < 0) return 12;
    if (nvals < 1) return 11;
    long jul;
    int mins;
    if (parse_date(cdate, &jul) != 0 || parse_time(ctime, &mins) != 0) return 15;
    int any = 0;
    for (int i = 0; i < nvals; i++)
        if ((dv ? dv[i] : fv[i]) != MISSING) any = 1;
    if (!any) return 4;
    Db db;
    if (ifl_load(ifltab, &db) != 0) return 10;
    long long t0 = align_up(jul * 1440LL + mins, iv);
    int type = dv ? 105 : 100;
    Rec *r = NULL;
    long long bend = 0;
    for (int i = 0; i < nvals; i++) {
        long long t = step(t0, iv, i);
        if (!r || t > bend) {
            r = regular_block(&db, parts, t, iv, type);
            r->type = type;
            set_meta(r, meta);
            bend = block_next(block_start(t - 1, IVL[iv].block), IVL[iv].block);
        }
        regular_put(r, iv, t, dv ? dv[i] : fv[i]);
    }
    ifl_save(ifltab, &db);
    db_free(&db);
    msg(" -----DSS---ZWRITE  %s", cpath);
    return 0;
}

/* Reads nvals values from the start time (or, when the date is blank, from the first value of the
   block the D part names: the end of its first interval) into fv or dv; fills meta from the
   first record found. */
static int read_regular(int *ifltab, const char *cpath, const char *cdate, const char *ctime, int nvals,
                        float *fv, double *dv, Rec *first) {
    char parts[6][PARTLEN];
    if (split_path(cpath, parts) != 0) return 24;
    int iv = interval(parts[4]);
    if (iv < 0 || IVL[iv].minutes < 0) return 12;
    if (nvals < 1) return 11;
    long jul;
    int mins = 0;
    long long t0;
    if (cdate[0] == 0 && ctime[0] == 0) {
        if (parse_date(parts[3], &jul) != 0) return 15;
        t0 = step(block_start(jul * 1440LL, IVL[iv].block), iv, 1);
    } else {
        if (parse_date(cdate, &jul) != 0 || (ctime[0] && parse_time(ctime, &mins) != 0)) return 15;
        t0 = align_up(jul * 1440LL + mins, iv);
    }
    Db db;
    if (ifl_load(ifltab, &db) != 0) return 10;
    int found = 0, misrec = 0, misdata = 0, got = 0, wrongtype = 0;
    for (int i = 0; i < nvals; i++) {
        long long t = step(t0, iv, i);
        Rec *r = regular_block(&db, parts, t, iv, 0);
        double v = MISSING;
        if (r && (r->type == 100 || r->type == 105)) {
            if (!found) *first = *r;
            found = 1;
            long long k = t >= r->start ? index_of(r->start, iv, t) : -1;
            if (k >= 0 && k < r->n) v = r->v[k];
            if (v == MISSING) misdata++; else got++;
        } else {
            if (r) wrongtype = 1;
            misrec++;
        }
        if (dv) dv[i] = v; else fv[i] = (float)v;
    }
    first->v = NULL; first->t = NULL;
    db_free(&db);
    msg(" -----DSS--- ZREAD  %s", cpath);
    if (wrongtype && !found) return 20;
    if (!found) return 5;
    if (!got) return 4;
    if (misrec && misdata) return 3;
    if (misrec) return 2;
    if (misdata) return 1;
    return 0;
}

/* ---------- irregular series ---------- */

static int cmp_ll(const void *a, const void *b) {
    long long x = *(const long long *)a, y = *(const long long *)b;
    return x < y ? -1 : x > y;
}

static int store_irregular(int *ifltab, const char *cpath, const int *times, int base, int nvals,
                           const float *fv, const double *dv, const Meta *meta) {
    char parts[6][PARTLEN];
    if (split_path(cpath, parts) != 0) return 24;
    int iv = interval(parts[4]);
    if (iv < 0 || IVL[iv].minutes >= 0) return 24;
    if (nvals < 1) return 4;
    for (int i = 1; i < nvals; i++)
        if (times[i] <= times[i - 1]) return 30;
    Db db;
    if (ifl_load(ifltab, &db) != 0) return 10;
    int type = dv ? 115 : 110;
    int i = 0;
    while (i < nvals) {
        long long t = base * 1440LL + times[i];
        long long bs = block_start(t, IVL[iv].block), be = block_next(bs, IVL[iv].block);
        int j = i;
        while (j < nvals && base * 1440LL + times[j] < be) j++;
        char d[16], path[400];
        format_date(bs, d);
        join_path(path, sizeof path, parts, d);
        Rec *r = db_add(&db, path, type);
        r->type = type;
        set_meta(r, meta);
        long long lo = t, hi = base * 1440LL + times[j - 1];
        /* the new values replace the stored ones in the time window they cover */
        int n = 0;
        long long *nt = malloc((r->n + j - i) * sizeof(long long));
        double *nv = malloc((r->n + j - i) * sizeof(double));
        for (int k = 0; k < r->n; k++)
            if (r->t[k] < lo || r->t[k] > hi) { nt[n] = r->t[k]; nv[n++] = r->v[k]; }
        for (int k = i; k < j; k++) { nt[n] = base * 1440LL + times[k]; nv[n++] = dv ? dv[k] : fv[k]; }
        /* sort by time, values following their times */
        long long *idx = malloc(n * 2 * sizeof(long long));
        for (int k = 0; k < n; k++) { idx[2 * k] = nt[k]; idx[2 * k + 1] = k; }
        qsort(idx, n, 2 * sizeof(long long), cmp_ll);
        free(r->t); free(r->v);
        r->t = malloc(n * sizeof(long long));
        r->v = malloc(n * sizeof(double));
        for (int k = 0; k < n; k++) { r->t[k] = idx[2 * k]; r->v[k] = nv[idx[2 * k + 1]]; }
        r->n = n;
        free(idx); free(nt); free(nv);
        i = j;
    }
    ifl_save(ifltab, &db);
    db_free(&db);
    msg(" -----DSS---ZWRITE  %s", cpath);
    return 0;
}

/* Reads the values between start and end (minutes, inclusive) from every block they cross, or,
   when whole is set, every value of the record the path names. Times come back as minutes from
   *base (a day number); when base_set is 0, *base becomes the day of the first value. */
static int read_irregular(int *ifltab, const char *cpath, long long start, long long end, int whole, int kvals,
                          int *times, float *fv, double *dv, int *nread, int *base, int base_set, Rec *first) {
    char parts[6][PARTLEN];
    *nread = 0;
    if (split_path(cpath, parts) != 0) return 24;
    int iv = interval(parts[4]);
    if (iv < 0 || IVL[iv].minutes >= 0) return 24;
    Db db;
    if (ifl_load(ifltab, &db) != 0) return 10;
    int found = 0, n = 0;
    long long bs, be;
    if (whole) {
        Rec *r = db_find(&db, cpath);
        bs = 0; be = 0;
        if (r && is_irr(r->type)) {
            start = r->n ? r->t[0] : 0;
            end = r->n ? r->t[r->n - 1] : 0;
            bs = block_start(start, IVL[iv].block);
            be = block_next(bs, IVL[iv].block);
        }
    } else {
        bs = block_start(start, IVL[iv].block);
        be = block_next(block_start(end, IVL[iv].block), IVL[iv].block);
    }
    if (!base_set) *base = (int)floordiv(start, 1440);
    for (long long b = bs; b < be; b = block_next(b, IVL[iv].block)) {
        char d[16], path[400];
        format_date(b, d);
        join_path(path, sizeof path, parts, d);
        Rec *r = db_find(&db, path);
        if (!r || !is_irr(r->type)) continue;
        if (!found) { *first = *r; first->v = NULL; first->t = NULL; }
        found = 1;
        for (int k = 0; k < r->n && n < kvals; k++) {
            if (r->t[k] < start || r->t[k] > end) continue;
            times[n] = (int)(r->t[k] - *base * 1440LL);
            if (dv) dv[n] = r->v[k]; else fv[n] = (float)r->v[k];
            n++;
        }
    }
    db_free(&db);
    *nread = n;
    msg(" -----DSS--- ZREAD  %s", cpath);
    if (!found) return 5;
    return n == 0 ? 4 : 0;
}

static void out_meta(const Rec *r, char *cunits, int lu, char *ctype, int lt) {
    putstr(cunits, lu, r->units);
    putstr(ctype, lt, r->dtype);
}

/* ---------- catalogs ---------- */

static int cmp_parts(const void *a, const void *b) {
    char pa[6][PARTLEN], pb[6][PARTLEN];
    const char *x = ((const Rec *)a)->path, *y = ((const Rec *)b)->path;
    if (split_path(x, pa) || split_path(y, pb)) return strcasecmp(x, y);
    static const int order[] = {0, 1, 2, 5, 4};
    for (int i = 0; i < 5; i++) {
        int c = strcasecmp(pa[order[i]], pb[order[i]]);
        if (c) return c;
    }
    long ja, jb;
    if (parse_date(pa[3], &ja) == 0 && parse_date(pb[3], &jb) == 0 && ja != jb) return ja < jb ? -1 : 1;
    return strcasecmp(pa[3], pb[3]);
}

static const char *type_name(int type) {
    switch (type) {
    case 100: return "RTS";
    case 105: return "RTD";
    case 110: return "ITS";
    case 115: return "ITD";
    case 200: return "PD";
    default: return "PDD";
    }
}

static int block_of(const char *epart) {
    int iv = interval(epart);
    return iv < 0 ? -1 : IVL[iv].block;
}

static void write_catalogs(Db *db, const char *dssname, FILE *dsc, FILE *dsd) {
    qsort(db->r, db->n, sizeof(Rec), cmp_parts);
    time_t now = time(NULL);
    char stamp[32];
    strftime(stamp, sizeof stamp, "%d%b%Y  %H:%M", localtime(&now));
    if (dsc) {
        fprintf(dsc, " HECDSS Complete Catalog of Record Pathnames in File %s\n\n", dssname);
        fprintf(dsc, " Catalog Date: %s    Number of Records: %d\n", stamp, db->n);
        fprintf(dsc, " Sort Order: ABCFED\n\n");
        fprintf(dsc, " Number Tag     Program  Date    Time Type Vers  Data   Record Pathname\n");
        fprintf(dsc, "\n");
        for (int i = 0; i < db->n; i++) {
            Rec *r = &db->r[i];
            char prefix[128], wd[16], wt[8];
            time_t w = (time_t)r->wtime;
            strftime(wd, sizeof wd, "%d%b%y", localtime(&w));
            strftime(wt, sizeof wt, "%H%M", localtime(&w));
            snprintf(prefix, sizeof prefix, "%6d  T%-6d DSSIO   %-8s %-4s %-3s %3d %6d", i + 1, i + 1, wd, wt,
                     type_name(r->type), 1, r->n);
            fprintf(dsc, "%-56.56s%s\n", prefix, r->path);
        }
    }
    if (dsd) {
        /* consecutive blocks of one series are joined into one "first - last" D part */
        int cap = db->n > 0 ? db->n : 1, m = 0;
        char (*rows)[6][PARTLEN * 2] = calloc(cap, sizeof *rows);
        size_t w[6] = {6, 6, 6, 6, 6, 6};
        for (int i = 0; i < db->n; i++) {
            char p[6][PARTLEN], q[6][PARTLEN];
            if (split_path(db->r[i].path, p)) continue;
            int block = (db->r[i].type < 200) ? block_of(p[4]) : -1;
            long jd;
            int j = i;
            if (block >= 0 && parse_date(p[3], &jd) == 0) {
                long long next = block_next(jd * 1440LL, block);
                while (j + 1 < db->n && split_path(db->r[j + 1].path, q) == 0 && db->r[j + 1].type < 200) {
                    long jq;
                    int same = 1;
                    for (int k = 0; k < 6; k++)
                        if (k != 3 && strcasecmp(p[k], q[k])) same = 0;
                    if (!same || parse_date(q[3], &jq) || jq * 1440LL != next) break;
                    j++;
                    next = block_next(next, block);
                }
            }
            /* an empty part is written "(null)": a blank one would read as a repeat of the row above */
            for (int k = 0; k < 6; k++) snprintf(rows[m][k], PARTLEN * 2, "%s", p[k][0] ? p[k] : "(null)");
            if (j > i) {
                char last[6][PARTLEN];
                split_path(db->r[j].path, last);
                snprintf(rows[m][3], PARTLEN * 2, "%s - %s", p[3], last[3]);
            }
            for (int k = 0; k < 6; k++)
                if (strlen(rows[m][k]) > w[k]) w[k] = strlen(rows[m][k]);
            m++;
            i = j;
        }
        fprintf(dsd, " HECDSS Condensed Catalog of Record Pathnames in File %s\n\n", dssname);
        fprintf(dsd, " Catalog Date: %s    Number of Records: %d\n", stamp, db->n);
        fprintf(dsd, " Sort Order: ABCFED\n\n\n\n");
        fprintf(dsd, " Ref.  %-*s %-*s %-*s %-*s %-*s %s\n", (int)w[0] + 1, "A Part", (int)w[1] + 1, "B Part",
                (int)w[2] + 1, "C Part", (int)w[5] + 1, "F Part", (int)w[4] + 1, "E Part", "D Part");
        fprintf(dsd, "\n");
        for (int i = 0; i < m; i++)
            fprintf(dsd, " %-5d %-*s %-*s %-*s %-*s %-*s %s\n", i + 1, (int)w[0] + 1, rows[i][0], (int)w[1] + 1,
                    rows[i][1], (int)w[2] + 1, rows[i][2], (int)w[5] + 1, rows[i][5], (int)w[4] + 1, rows[i][4],
                    rows[i][3]);
        free(rows);
    }
}

/* ---------- matching instructions: blank, or "WHERE A=x AND C=y" ---------- */

static int matches(const char *path, const char *instr) {
    char parts[6][PARTLEN], buf[512];
    if (split_path(path, parts)) return 0;
    snprintf(buf, sizeof buf, "%s", instr);
    for (char *p = buf; *p; p++) *p = (char)toupper((unsigned char)*p);
    char *s = buf;
    while (*s == ' ') s++;
    if (strncmp(s, "WHERE", 5) == 0) s += 5;
    while (*s) {
        char *and = strstr(s, " AND ");
        if (and) *and = 0;
        char *eq = strchr(s, '=');
        if (eq) {
            char *k = s;
            while (*k == ' ' || *k == '(') k++;
            int part = *k - 'A';
            char *v = eq + 1, *e;
            while (*v == ' ') v++;
            e = v + strlen(v);
            while (e > v && e[-1] == ' ') *--e = 0;
            if (part < 0 || part > 5 || strcasecmp(parts[part], v) != 0) return 0;
        }
        if (!and) break;
        s = and + 5;
    }
    return 1;
}

/* ---------- entry points ---------- */

void ZCHKPN_(char *cpath, int *npath, int *istat, int len) {
    char path[512], parts[6][PARTLEN];
    getstr(path, sizeof path, cpath, len);
    (void)npath;
    *istat = split_path(path, parts) == 0 ? 0 : -1;
}

int FORTRANOPEN_(char *cname, int *iunit, int len) {
    char fn[1024];
    filename(fn, sizeof fn, cname, len);
    return unit_open(*iunit, fn, "a");
}

int FORTRANCLOSE_(int *iunit) {
    if (*iunit == munit) munit = 0;
    return unit_close(*iunit);
}

void ZSET_(char *citem, char *cval, int *num, int len_item, int len_val) {
    char item[32], val[256];
    getstr(item, sizeof item, citem, len_item);
    getstr(val, sizeof val, cval, len_val);
    for (char *p = item; *p; p++) *p = (char)toupper((unsigned char)*p);
    if (strncmp(item, "MLEV", 4) == 0) mlevel = *num;
    else if (strncmp(item, "MUNI", 4) == 0) munit = *num;
}

void ZOPEN_(int *ifltab, char *cname, int *istat, int len) {
    char fn[1024];
    filename(fn, sizeof fn, cname, len);
    ifltab[0] = 0;
    if (fn[0] == 0) { *istat = -10; return; }
    Db db;
    int rc = db_load(fn, &db);
    db_free(&db);
    if (rc == -3) { *istat = -3; return; }
    if (rc == -1) {
        Db empty = {0};
        if (db_save(fn, &empty) != 0) { *istat = -1; return; }
    }
    if (strlen(fn) >= 4000) { *istat = -2; return; }
    strcpy((char *)(ifltab + 1), fn);
    ifltab[0] = IFL_OPEN;
    *istat = 0;
    msg(" -----DSS---ZOPEN  Existing File Opened,  File: %s", fn);
}

void ZCLOSE_(int *ifltab) {
    const char *fn = ifl_file(ifltab);
    if (!fn) return;
    msg(" -----DSS---ZCLOSE  File: %s", fn);
    ifltab[0] = 0;
}

void ZDTYPE_(int *ifltab, char *cpath, int *nsize, int *lexist, char *cdtype, int *idtype, int len_path, int len_cdtype) {
    char path[512], parts[6][PARTLEN];
    getstr(path, sizeof path, cpath, len_path);
    Db db;
    ifl_load(ifltab, &db);
    Rec *r = db_find(&db, path);
    *nsize = 0; *lexist = 0; *idtype = 0;
    putstr(cdtype, len_cdtype, "");
    if (r) {
        *lexist = 1;
        *idtype = r->type;
        *nsize = (r->type % 10) ? 2 * r->n : r->n;
        char name[4];
        snprintf(name, sizeof name, "%-3s", type_name(r->type));
        putstr(cdtype, len_cdtype, name);
    } else if (split_path(path, parts) == 0 && interval(parts[4]) >= 0 && IVL[interval(parts[4])].minutes < 0) {
        /* an irregular path whose D part is not its block's start: the block's record answers,
           with no values of its own */
        long jd;
        if (parse_date(parts[3], &jd) == 0) {
            char d[16], bpath[400];
            format_date(block_start(jd * 1440LL, IVL[interval(parts[4])].block), d);
            join_path(bpath, sizeof bpath, parts, d);
            Rec *b = db_find(&db, bpath);
            if (b) {
                *idtype = b->type;
                putstr(cdtype, len_cdtype, type_name(b->type));
            }
        }
    }
    db_free(&db);
}

void ZOPNCA_(char *cdssfi, int *icunit, int *lgenca, int *lopnca, int *lcatlg, int *icdunt, int *lgencd,
             int *lopncd, int *lcatcd, int *nrecs, int len) {
    char fn[1024], base[1024];
    (void)lgenca; (void)lgencd;
    filename(fn, sizeof fn, cdssfi, len);
    snprintf(base, sizeof base, "%s", fn);
    char *dot = strrchr(base, '.'), *slash = strrchr(base, '/');
    if (dot && (!slash || dot > slash)) *dot = 0;
    char name[1100];
    Db db;
    *nrecs = db_load(fn, &db) == 0 ? db.n : 0;
    db_free(&db);
    snprintf(name, sizeof name, "%s.dsc", base);
    *lopnca = unit_open(*icunit, name, "w") == 0;
    *lcatlg = *lopnca;
    snprintf(name, sizeof name, "%s.dsd", base);
    *lopncd = unit_open(*icdunt, name, "w") == 0;
    *lcatcd = *lopncd;
}

void ZCAT_(int *ifltab, int *icunit, int *icdunt, int *inunit, char *cinstr, int *labrev, int *ldosrt, int *lcdcat,
           int *norecs, int len_instr) {
    (void)inunit; (void)cinstr; (void)labrev; (void)ldosrt; (void)len_instr;
    Db db;
    ifl_load(ifltab, &db);
    *norecs = db.n;
    FILE *dsc = unit_file(*icunit), *dsd = *lcdcat ? unit_file(*icdunt) : NULL;
    const char *fn = ifl_file(ifltab);
    if (dsc || dsd) write_catalogs(&db, fn ? fn : "", dsc, dsd);
    if (dsc) fflush(dsc);
    if (dsd) fflush(dsd);
    db_free(&db);
}

void ZPLIST_(int *ifltab, char *cinstr, int *ifpos, char *cpath, int *npath, int *istat, int len_instr, int len_path) {
    char instr[512];
    getstr(instr, sizeof instr, cinstr, len_instr);
    Db db;
    ifl_load(ifltab, &db);
    qsort(db.r, db.n, sizeof(Rec), cmp_parts);
    int i = *ifpos < 0 ? 0 : *ifpos;
    while (i < db.n && !matches(db.r[i].path, instr)) i++;
    putstr(cpath, len_path, "");
    *npath = 0;
    if (i < db.n) {
        putstr(cpath, len_path, db.r[i].path);
        *npath = (int)strlen(db.r[i].path);
        i++;
    }
    int more = i;
    while (more < db.n && !matches(db.r[more].path, instr)) more++;
    /* status 1 comes with the last pathname (or with none when nothing matches) */
    *istat = more < db.n ? 0 : 1;
    *ifpos = i;
    db_free(&db);
}

static void read_pd(int *ifltab, char *cpath, int *nord, int *ncurve, int *ihoriz, char *c1unit, char *c1type,
                    char *c2unit, char *c2type, float *fv, double *dv, int *kvals, int *nvals, char *clabel,
                    int *label, int *nheadu, int *istat, int lp, int l1u, int l1t, int l2u, int l2t, int ll) {
    char path[512];
    getstr(path, sizeof path, cpath, lp);
    Db db;
    ifl_load(ifltab, &db);
    Rec *r = db_find(&db, path);
    *nord = 0; *ncurve = 0; *nvals = 0; *nheadu = 0;
    if (!r) *istat = -1;
    else if (r->type != 200 && r->type != 205) *istat = 20;
    else {
        *nord = r->nord; *ncurve = r->ncurve; *ihoriz = r->ihoriz; *label = r->haslabel;
        int n = r->n < *kvals ? r->n : *kvals;
        for (int i = 0; i < n; i++) {
            if (dv) dv[i] = r->v[i]; else fv[i] = (float)r->v[i];
        }
        *nvals = n;
        *istat = n < r->n ? 1 : 0;
        putstr(c1unit, l1u, r->c1u); putstr(c1type, l1t, r->c1t);
        putstr(c2unit, l2u, r->c2u); putstr(c2type, l2t, r->c2t);
        putstr(clabel, ll, r->label);
        msg(" -----DSS--- ZREAD  %s", path);
    }
    db_free(&db);
}

void ZRPD_(int *ifltab, char *cpath, int *nord, int *ncurve, int *ihoriz, char *c1unit, char *c1type, char *c2unit,
           char *c2type, float *values, int *kvals, int *nvals, char *clabel, int *klabel, int *label, int *headu,
           int *kheadu, int *nheadu, int *istat, int lp, int l1u, int l1t, int l2u, int l2t, int ll) {
    (void)klabel; (void)headu; (void)kheadu;
    read_pd(ifltab, cpath, nord, ncurve, ihoriz, c1unit, c1type, c2unit, c2type, values, NULL, kvals, nvals, clabel,
            label, nheadu, istat, lp, l1u, l1t, l2u, l2t, ll);
}

void ZRPDD_(int *ifltab, char *cpath, int *nord, int *ncurve, int *ihoriz, char *c1unit, char *c1type, char *c2unit,
            char *c2type, double *values, int *kvals, int *nvals, char *clabel, int *klabel, int *label, int *headu,
            int *kheadu, int *nheadu, int *istat, int lp, int l1u, int l1t, int l2u, int l2t, int ll) {
    (void)klabel; (void)headu; (void)kheadu;
    read_pd(ifltab, cpath, nord, ncurve, ihoriz, c1unit, c1type, c2unit, c2type, NULL, values, kvals, nvals, clabel,
            label, nheadu, istat, lp, l1u, l1t, l2u, l2t, ll);
}

void ZSPD_(int *ifltab, char *cpath, int *nord, int *ncurve, int *ihoriz, char *c1unit, char *c1type, char *c2unit,
           char *c2type, float *values, char *clabel, int *label, int *headu, int *nheadu, int *iplan, int *istat,
           int lp, int l1u, int l1t, int l2u, int l2t, int ll) {
    char path[512], parts[6][PARTLEN];
    (void)headu; (void)nheadu; (void)iplan;
    getstr(path, sizeof path, cpath, lp);
    if (split_path(path, parts)) { *istat = -10; return; }
    if (*nord < 1) { *istat = -4; return; }
    if (*ncurve < 1 || *ncurve > 50) { *istat = -5; return; }
    Db db;
    if (ifl_load(ifltab, &db) != 0) { *istat = -10; return; }
    Rec *r = db_add(&db, path, 200);
    r->type = 200;
    r->nord = *nord; r->ncurve = *ncurve; r->ihoriz = *ihoriz; r->haslabel = *label;
    r->n = *nord * (*ncurve + 1);
    free(r->v);
    r->v = malloc(r->n * sizeof(double));
    for (int i = 0; i < r->n; i++) r->v[i] = values[i];
    getstr(r->c1u, sizeof r->c1u, c1unit, l1u); getstr(r->c1t, sizeof r->c1t, c1type, l1t);
    getstr(r->c2u, sizeof r->c2u, c2unit, l2u); getstr(r->c2t, sizeof r->c2t, c2type, l2t);
    if (*label) getstr(r->label, sizeof r->label, clabel, ll); else r->label[0] = 0;
    r->wtime = (long long)time(NULL);
    ifl_save(ifltab, &db);
    db_free(&db);
    msg(" -----DSS---ZWRITE  %s", path);
    *istat = 0;
}

void ZTSINFO_(int *ifltab, char *cpath, int *juls, int *istime, int *jule, int *ietime, char *cunits, char *ctype,
              int *lqual, int *ldouble, int *lfound, int lp, int lu, int lt) {
    char path[512], parts[6][PARTLEN];
    getstr(path, sizeof path, cpath, lp);
    Db db;
    ifl_load(ifltab, &db);
    Rec *r = db_find(&db, path);
    *lfound = 0; *lqual = 0; *ldouble = 0;
    putstr(cunits, lu, ""); putstr(ctype, lt, "");
    if (r && r->type < 200 && r->n > 0 && split_path(path, parts) == 0) {
        long long first, last;
        if (is_irr(r->type)) { first = r->t[0]; last = r->t[r->n - 1]; }
        else {
            int iv = interval(parts[4]);
            first = r->start;
            last = iv >= 0 ? step(r->start, iv, r->n - 1) : r->start;
        }
        *juls = (int)floordiv(first, 1440); *istime = (int)(first - *juls * 1440LL);
        *jule = (int)floordiv(last, 1440); *ietime = (int)(last - *jule * 1440LL);
        *ldouble = r->type % 10 != 0;
        *lfound = 1;
        out_meta(r, cunits, lu, ctype, lt);
    }
    db_free(&db);
}

void ZSRTS_(int *ifltab, char *cpath, char *cdate, char *ctime, int *nvals, float *values, char *cunits, char *ctype,
            int *iplan, int *istat, int lp, int ld, int ltm, int lu, int lt) {
    char path[512], date[32], tm[32], u[72], t[72];
    (void)iplan;
    getstr(path, sizeof path, cpath, lp); getstr(date, sizeof date, cdate, ld); getstr(tm, sizeof tm, ctime, ltm);
    getstr(u, sizeof u, cunits, lu); getstr(t, sizeof t, ctype, lt);
    Meta m = {u, t, NULL, NULL, 0, 0, 0, NULL, NULL};
    *istat = store_regular(ifltab, path, date, tm, *nvals, values, NULL, &m);
}

void ZSRTSC_(int *ifltab, char *cpath, char *cdate, char *ctime, int *nvals, int *usedouble, float *fvalues,
             double *dvalues, int *flags, int *useflags, char *cunits, char *ctype, double *coords, int *ncoords,
             int *cdesc, int *ncdesc, char *csupp, int *itzone, char *ctzone, int *iplan, int *jcomp, float *basev,
             int *lbasev, int *ldhigh, int *nprec, int *istat, int lp, int ld, int ltm, int lu, int lt, int ls, int lz) {
    char path[512], date[32], tm[32], u[72], t[72], s[1024], z[72];
    (void)flags; (void)useflags; (void)iplan; (void)jcomp; (void)basev; (void)lbasev; (void)ldhigh; (void)nprec;
    getstr(path, sizeof path, cpath, lp); getstr(date, sizeof date, cdate, ld); getstr(tm, sizeof tm, ctime, ltm);
    getstr(u, sizeof u, cunits, lu); getstr(t, sizeof t, ctype, lt);
    getstr(s, sizeof s, csupp, ls); getstr(z, sizeof z, ctzone, lz);
    Meta m = {u, t, s, z, *itzone, *ncoords, *ncdesc, coords, cdesc};
    *istat = store_regular(ifltab, path, date, tm, *nvals, *usedouble ? NULL : fvalues, *usedouble ? dvalues : NULL, &m);
}

void ZRRTS_(int *ifltab, char *cpath, char *cdate, char *ctime, int *nvals, float *values, char *cunits, char *ctype,
            int *iofset, int *istat, int lp, int ld, int ltm, int lu, int lt) {
    char path[512], date[32], tm[32];
    getstr(path, sizeof path, cpath, lp); getstr(date, sizeof date, cdate, ld); getstr(tm, sizeof tm, ctime, ltm);
    Rec first;
    memset(&first, 0, sizeof first);
    *iofset = 0;
    *istat = read_regular(ifltab, path, date, tm, *nvals, values, NULL, &first);
    out_meta(&first, cunits, lu, ctype, lt);
}

void ZRRTSC_(int *ifltab, char *cpath, char *cdate, char *ctime, int *kvals, int *nvals, int *lgetdob, int *lfildob,
             float *svalues, double *dvalues, int *jqual, int *lqual, int *lqread, char *cunits, char *ctype,
             char *csupp, int *iofset, int *jcomp, int *itzone, char *ctzone, double *coords, int *icdesc,
             int *lcoords, int *istat, int lp, int ld, int ltm, int lu, int lt, int ls, int lz) {
    char path[512], date[32], tm[32];
    (void)jqual; (void)lqual;
    getstr(path, sizeof path, cpath, lp); getstr(date, sizeof date, cdate, ld); getstr(tm, sizeof tm, ctime, ltm);
    Rec first;
    memset(&first, 0, sizeof first);
    *istat = read_regular(ifltab, path, date, tm, *kvals, *lgetdob ? NULL : svalues, *lgetdob ? dvalues : NULL, &first);
    *nvals = *istat <= 5 ? *kvals : 0;
    *lfildob = first.type == 105;
    *lqread = 0; *iofset = 0; *jcomp = 0;
    *itzone = first.tzoff;
    out_meta(&first, cunits, lu, ctype, lt);
    putstr(csupp, ls, first.supp);
    putstr(ctzone, lz, first.tzname);
    for (int i = 0; i < 3; i++) coords[i] = i < first.ncoords ? first.coords[i] : 0;
    for (int i = 0; i < 6; i++) icdesc[i] = first.cdesc[i];
    *lcoords = first.ncoords > 0;
}

void ZSITS_(int *ifltab, char *cpath, int *itimes, float *values, int *nvals, int *ibdate, char *cunits, char *ctype,
            int *inflag, int *istat, int lp, int lu, int lt) {
    char path[512], u[72], t[72];
    (void)inflag;
    getstr(path, sizeof path, cpath, lp); getstr(u, sizeof u, cunits, lu); getstr(t, sizeof t, ctype, lt);
    Meta m = {u, t, NULL, NULL, 0, 0, 0, NULL, NULL};
    *istat = store_irregular(ifltab, path, itimes, *ibdate, *nvals, values, NULL, &m);
}

void ZSITSC_(int *ifltab, char *cpath, int *times, float *fvalues, double *dvalues, int *usedouble, int *nvals,
             int *startdate, int *flags, int *useflags, char *cunits, char *ctype, double *coords, int *ncoords,
             int *cdesc, int *ncdesc, char *csupp, int *tzoff, char *ctzone, int *inflag, int *istat, int lp, int lu,
             int lt, int ls, int lz) {
    char path[512], u[72], t[72], s[1024], z[72];
    (void)flags; (void)useflags; (void)inflag;
    getstr(path, sizeof path, cpath, lp); getstr(u, sizeof u, cunits, lu); getstr(t, sizeof t, ctype, lt);
    getstr(s, sizeof s, csupp, ls); getstr(z, sizeof z, ctzone, lz);
    Meta m = {u, t, s, z, *tzoff, *ncoords, *ncdesc, coords, cdesc};
    *istat = store_irregular(ifltab, path, times, *startdate, *nvals, *usedouble ? NULL : fvalues,
                             *usedouble ? dvalues : NULL, &m);
}

void ZRITS_(int *ifltab, char *cpath, int *juls, int *istime, int *jule, int *ietime, int *itimes, float *values,
            int *kvals, int *nvals, int *ibdate, char *cunits, char *ctype, int *istat, int lp, int lu, int lt) {
    char path[512];
    getstr(path, sizeof path, cpath, lp);
    Rec first;
    memset(&first, 0, sizeof first);
    int whole = *istime == -2;
    *istat = read_irregular(ifltab, path, *juls * 1440LL + *istime, *jule * 1440LL + *ietime, whole, *kvals, itimes,
                            values, NULL, nvals, ibdate, 0, &first);
    out_meta(&first, cunits, lu, ctype, lt);
}

void ZRITSC_(int *ifltab, char *cpath, int *juls, int *istime, int *jule, int *ietime, int *getdoubles,
             int *readdoubles, int *times, float *svalues, double *dvalues, int *kvals, int *nread, int *beginjulian,
             int *flags, int *useflags, int *flagsread, char *cunits, char *ctype, char *csupp, int *tzoff,
             char *ctzone, double *coords, int *cdesc, int *getcdesc, int *inflag, int *istat, int lp, int lu, int lt,
             int ls, int lz) {
    char path[512];
    (void)beginjulian; (void)flags; (void)useflags; (void)getcdesc; (void)inflag;
    getstr(path, sizeof path, cpath, lp);
    Rec first;
    memset(&first, 0, sizeof first);
    int base = *juls;
    *istat = read_irregular(ifltab, path, *juls * 1440LL + *istime, *jule * 1440LL + *ietime, 0, *kvals, times,
                            *getdoubles ? NULL : svalues, *getdoubles ? dvalues : NULL, nread, &base, 1, &first);
    *readdoubles = first.type == 115;
    *flagsread = 0;
    *tzoff = first.tzoff;
    out_meta(&first, cunits, lu, ctype, lt);
    putstr(csupp, ls, first.supp);
    putstr(ctzone, lz, first.tzname);
    for (int i = 0; i < 3; i++) coords[i] = i < first.ncoords ? first.coords[i] : 0;
    for (int i = 0; i < 6; i++) cdesc[i] = first.cdesc[i];
}

void ZINQIR_(int *ifltab, char *citem, char *cstring, int *inumb, int len_item, int len_string) {
    char item[32];
    getstr(item, sizeof item, citem, len_item);
    for (char *p = item; *p; p++) *p = (char)toupper((unsigned char)*p);
    putstr(cstring, len_string, "");
    *inumb = 0;
    if (strncmp(item, "NREC", 4) == 0) {
        Db db;
        ifl_load(ifltab, &db);
        *inumb = db.n;
        db_free(&db);
    } else if (strncmp(item, "NAME", 4) == 0) {
        const char *fn = ifl_file(ifltab);
        putstr(cstring, len_string, fn ? fn : "");
        *inumb = fn ? (int)strlen(fn) : 0;
    } else if (strncmp(item, "MLEV", 4) == 0) {
        *inumb = mlevel;
    } else if (strncmp(item, "MUNI", 4) == 0) {
        *inumb = munit;
    }
}

void ZTSRANGE_(int *ifltab, char *cpath, int *isearch, char *cfirst, char *clast, int *nfound, int lp, int lf,
               int ll) {
    char path[512], want[6][PARTLEN], have[6][PARTLEN];
    getstr(path, sizeof path, cpath, lp);
    putstr(cfirst, lf, ""); putstr(clast, ll, "");
    if (split_path(path, want) || *isearch < 1 || *isearch > 6) { *nfound = -1; return; }
    /* which parts must match, in the order A B C D E F, for each search length */
    static const int use[6][6] = {
        {1, 1, 0, 0, 0, 0}, {1, 1, 0, 0, 0, 1}, {1, 1, 1, 0, 0, 1},
        {1, 1, 1, 0, 1, 1}, {1, 1, 1, 1, 1, 1}, {1, 1, 1, 0, 0, 0},
    };
    Db db;
    ifl_load(ifltab, &db);
    qsort(db.r, db.n, sizeof(Rec), cmp_parts);
    int n = 0;
    long long firstd = 0, lastd = 0;
    for (int i = 0; i < db.n; i++) {
        if (split_path(db.r[i].path, have)) continue;
        int ok = 1;
        for (int k = 0; k < 6; k++)
            if (use[*isearch - 1][k] && strcasecmp(want[k], have[k])) ok = 0;
        if (!ok) continue;
        long jd;
        long long d = parse_date(have[3], &jd) == 0 ? jd : 0;
        if (n == 0 || d < firstd) { firstd = d; putstr(cfirst, lf, db.r[i].path); }
        if (n == 0 || d >= lastd) { lastd = d; putstr(clast, ll, db.r[i].path); }
        n++;
    }
    *nfound = n;
    db_free(&db);
}
