/*
 * dnetc.c - a STAND-IN for the distributed.net "dnetc" client; NOT the real client.
 * Written only from the callers in this project (001_dnetc2html, 002_DnetcCtrlService,
 * 003_DnetCSerCtrl) and shared/DNETC-STANDIN.md, so the controller can be run here. It has no
 * crunching cores: it moves packets from its in buffer to its out buffer, one per PACKET_SECS of
 * unpaused time, and logs that in the layout both log parsers read; times and rates are real.
 * Build: gcc -O2 -o <outdir>/dnetc.exe stubs/dnetc/dnetc.c
 *
 * All files are in the working directory (the client folder); <name> = argv[0]'s base name
 * without ".exe". <name>.ini: [logging] log-file, [buffers] buffer-file-basename and
 * output-file-basename, [rc5-72]/[ogr-ng] core. <name>.log (or log-file): appended.
 * <name>.pid: the running client's pid, flock()ed while it runs; -pause/-unpause/-restart/
 * -shutdown send it SIGUSR1/SIGUSR2/SIGHUP/SIGTERM. Buffers <basename>.r72 (.og2): 32-byte
 * header "DNB1", u32 packets, u64 stats units (little-endian); then 176 bytes a packet
 * (u64 stats units, u64 id, zeros).
 */
#define _GNU_SOURCE
#include <errno.h>
#include <fcntl.h>
#include <limits.h>
#include <signal.h>
#include <stdarg.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/file.h>
#include <time.h>
#include <unistd.h>

#define VERSION "2.9112-521-CTR-11012417"
#define HDR 32               /* buffer header bytes */
#define REC 176              /* bytes per packet record */
#define PACKET_SECS 5.0      /* unpaused time it takes to "crunch" one packet */
#define FETCH_PACKETS 8      /* packets added by -fetch ... */
#define PACKET_SU 16         /* ... of this many stats units each */
#define TWO32 4294967296.0   /* keys in one stats unit */

typedef struct { uint32_t n; uint64_t su; } hdr_t;   /* buffer header */
typedef struct { uint64_t su, id; } pkt_t;           /* one packet record */

static char name[64], inipath[PATH_MAX], logpath[PATH_MAX], pidpath[PATH_MAX];
static char inbase[1024], outbase[1024], inpath[PATH_MAX], outpath[PATH_MAX];
static const char *proj = "RC5-72", *unit = "keys";
static int ogr, core;
/* Core names as 002's DnetcLogParser.CoreName lists them for CPUs. */
static const char *rc5cores[] = {"SNJL 3-pipe", "KBE-64 3-pipe", "GO 2-pipe c", "GO 2-pipe d", "YK AVX2", "KS SPMD"};
static const char *ogrcores[] = {"FLEGE-64 2.0", "cj-asm-generic", "cj-asm-sse2", "cj-asm-sse2-lzcnt"};

/* ------------------------------------------------------------------ helpers */

static char *trim(char *s) {
    while (*s == ' ' || *s == '\t') s++;
    size_t n = strlen(s);
    while (n && strchr(" \t\r\n", s[n - 1])) s[--n] = 0;
    return s;
}

static char *slot(void) { static char b[8][64]; static int i; return b[i++ & 7]; }  /* for G/T/ID */

static const char *G(uint64_t v)                  /* 1234567 -> "1,234,567" */
{
    char t[32], *o = slot();
    int n = snprintf(t, sizeof t, "%llu", (unsigned long long)v), k = 0;
    for (int i = 0; i < n; i++) {
        if (i && (n - i) % 3 == 0) o[k++] = ',';
        o[k++] = t[i];
    }
    o[k] = 0;
    return o;
}

static const char *T(double s)                    /* seconds -> "d.hh:mm:ss.cc" */
{
    uint64_t c = (uint64_t)(s * 100 + 0.5), sec = c / 100;
    char *o = slot();
    snprintf(o, 64, "%llu.%02u:%02u:%02u.%02u", (unsigned long long)(sec / 86400), (unsigned)(sec / 3600 % 24),
             (unsigned)(sec / 60 % 60), (unsigned)(sec % 60), (unsigned)(c % 100));
    return o;
}

static const char *ID(const pkt_t *p)             /* "#a:6F:1A2B3C4D:00000000:16*2^32" */
{
    char *o = slot();
    snprintf(o, 64, "#a:%02X:%08X:00000000", (unsigned)(p->id >> 32 & 0xFF), (unsigned)(uint32_t)p->id);
    if (!ogr) snprintf(o + strlen(o), 24, ":%llu*2^32", (unsigned long long)p->su);
    return o;
}

static double mono(void) {
    struct timespec t;
    clock_gettime(CLOCK_MONOTONIC, &t);
    return t.tv_sec + t.tv_nsec / 1e9;
}

/* ------------------------------------------------------------------ ini, config */

/* First value of [sec] key; sections and keys match ignoring case, values are trimmed. */
static int ini_get(const char *sec, const char *key, char *out, size_t n) {
    FILE *f = fopen(inipath, "r");
    char line[1024], cur[128] = "", *s, *eq;
    int found = 0;
    while (f && !found && fgets(line, sizeof line, f)) {
        s = trim(line);
        if (!strncmp(s, "\xEF\xBB\xBF", 3)) s = trim(s + 3);          /* UTF-8 BOM */
        if (*s == '[') {
            if ((eq = strchr(s, ']'))) *eq = 0;
            snprintf(cur, sizeof cur, "%s", trim(s + 1));
        } else if (*s != ';' && *s != '#' && (eq = strchr(s, '='))) {
            *eq = 0;
            if ((found = !strcasecmp(cur, sec) && !strcasecmp(trim(s), key))) snprintf(out, n, "%s", trim(eq + 1));
        }
    }
    if (f) fclose(f);
    return found;
}

static void ini_path(const char *sec, const char *key, const char *def, char *out, size_t n) {
    if (!ini_get(sec, key, out, n) || !*out) snprintf(out, n, "%s", def);
    for (char *p = out; *p; p++)
        if (*p == '\\') *p = '/';                                     /* a Windows-style ini */
}

static void config(void) {
    char v[PATH_MAX];
    snprintf(inipath, sizeof inipath, "%s.ini", name);
    snprintf(pidpath, sizeof pidpath, "%s.pid", name);
    snprintf(v, sizeof v, "%s.log", name);
    ini_path("logging", "log-file", v, logpath, sizeof logpath);
    ini_path("buffers", "buffer-file-basename", "buff-in", inbase, sizeof inbase);
    ini_path("buffers", "output-file-basename", "buff-out", outbase, sizeof outbase);
    /* OGR-NG only when there is no RC5-72 in buffer but there is an OGR-NG one. */
    snprintf(inpath, sizeof inpath, "%s.r72", inbase);
    snprintf(v, sizeof v, "%s.og2", inbase);
    ogr = access(inpath, F_OK) != 0 && access(v, F_OK) == 0;
    proj = ogr ? "OGR-NG" : "RC5-72";
    unit = ogr ? "nodes" : "keys";
    snprintf(inpath, sizeof inpath, "%s%s", inbase, ogr ? ".og2" : ".r72");
    snprintf(outpath, sizeof outpath, "%s%s", outbase, ogr ? ".og2" : ".r72");
    core = ini_get(ogr ? "ogr-ng" : "rc5-72", "core", v, sizeof v) ? atoi(v) : -1;
    if (core < 0 || core > (ogr ? 3 : 5)) core = 3;                   /* -1 = "auto select" */
}

static const char *core_name(void) { return ogr ? ogrcores[core] : rc5cores[core]; }

static const char *cpu_name(void)                 /* /proc/cpuinfo "model name", tidied */
{
    static char n[256];
    char l[512], *s, *d;
    FILE *f = fopen("/proc/cpuinfo", "r");
    while (f && !*n && fgets(l, sizeof l, f))
        if (!strncmp(l, "model name", 10) && (s = strchr(l, ':'))) snprintf(n, sizeof n, "%s", trim(s + 1));
    if (f) fclose(f);
    for (s = d = n; *s; s++)                                          /* collapse spaces */
        if (*s != ' ' || (d > n && d[-1] != ' ')) *d++ = *s;
    *d = 0;
    size_t k = strlen(n);
    if (k > 10 && !strcasecmp(n + k - 10, " processor")) n[k - 10] = 0;
    return *n ? n : "unknown";
}

/* ------------------------------------------------------------------ log */

static char lbuf[8192];
static size_t llen;

/* Queue one line, stamped "[Feb 04 12:30:00 UTC] " (UTC, C locale) or indented as wide. */
static void add(int stamped, const char *fmt, ...) {
    char line[1024];
    time_t t = time(NULL);
    struct tm tm;
    size_t k = stamped ? strftime(line, sizeof line, "[%b %d %H:%M:%S UTC] ", gmtime_r(&t, &tm))
                       : (size_t)snprintf(line, sizeof line, "%22s", "");
    va_list ap;
    va_start(ap, fmt);
    vsnprintf(line + k, sizeof line - k, fmt, ap);
    va_end(ap);
    if (llen + (k = strlen(line)) + 1 < sizeof lbuf) {
        memcpy(lbuf + llen, line, k);
        llen += k;
        lbuf[llen++] = '\n';
    }
}

/* Append the queued lines with one open/write/close (readers see whole blocks); echo them. */
static void flushlog(void) {
    int fd = open(logpath, O_WRONLY | O_APPEND | O_CREAT, 0644);
    if (fd < 0 || write(fd, lbuf, llen) != (ssize_t)llen)
        fprintf(stderr, "%s: cannot append to %s: %s\n", name, logpath, strerror(errno));
    if (fd >= 0) close(fd);
    fwrite(lbuf, 1, llen, stdout);
    fflush(stdout);
    llen = 0;
}

/* ------------------------------------------------------------------ buffers */

/* Open a buffer and read its header, under a shared flock (mode 0: read only) or an exclusive
 * one (1: read/write, 2: create if missing; an empty file then gets a header).
 * Returns the fd, -1 when missing, -2 when it is not a DNB1 buffer. */
static int bopen(const char *path, int mode, hdr_t *h) {
    unsigned char b[HDR] = "DNB1";
    int fd = open(path, mode ? O_RDWR | (mode > 1 ? O_CREAT : 0) : O_RDONLY, 0644);
    if (fd < 0) return -1;
    flock(fd, mode ? LOCK_EX : LOCK_SH);
    ssize_t n = pread(fd, b, HDR, 0);
    if (n == 0 && mode && pwrite(fd, b, HDR, 0) == HDR) n = HDR;
    if (n != HDR || memcmp(b, "DNB1", 4)) {
        if (mode) fprintf(stderr, "%s: %s is not a DNB1 buffer file; leaving it alone\n", name, path);
        close(fd);
        return -2;
    }
    memcpy(&h->n, b + 4, 4);
    memcpy(&h->su, b + 8, 8);
    return fd;
}

static void bput(int fd, const hdr_t *h) {
    unsigned char b[HDR] = "DNB1";
    memcpy(b + 4, &h->n, 4);
    memcpy(b + 8, &h->su, 8);
    if (pwrite(fd, b, HDR, 0) != HDR) perror("buffer header");
}

static void rget(int fd, uint32_t i, pkt_t *p) {
    unsigned char r[16] = {0};
    if (pread(fd, r, 16, HDR + (off_t)i * REC) != 16) memset(r, 0, 16);
    memcpy(&p->su, r, 8);
    memcpy(&p->id, r + 8, 8);
}

/* Add k packets at the end: the records first, then the header. */
static void append(int fd, hdr_t *h, const pkt_t *p, int k) {
    for (int i = 0; i < k; i++) {
        unsigned char r[REC] = {0};
        memcpy(r, &p[i].su, 8);
        memcpy(r + 8, &p[i].id, 8);
        if (pwrite(fd, r, REC, HDR + (off_t)(h->n + i) * REC) != REC) perror("buffer record");
        h->su += p[i].su;
    }
    h->n += k;
    bput(fd, h);
}

/* Remove the first packet: the header first (a file longer than its count is fine for the
 * reader, a shorter one is not), then shift the other records down and cut the tail. */
static void take_first(int fd, hdr_t *h, pkt_t *p) {
    size_t rest = (size_t)(h->n - 1) * REC;
    unsigned char *b = malloc(rest + 1);
    rget(fd, 0, p);
    if (pread(fd, b, rest, HDR + REC) < 0) perror("buffer read");
    h->n--;
    h->su -= p->su < h->su ? p->su : h->su;
    bput(fd, h);
    if (pwrite(fd, b, rest, HDR) < 0 || ftruncate(fd, HDR + rest)) perror("buffer write");
    free(b);
}

/* The in buffer's header (and first record, if asked), under a shared flock; missing = empty. */
static hdr_t peek(pkt_t *first) {
    hdr_t h = {0, 0};
    int fd = bopen(inpath, 0, &h);
    if (fd >= 0 && first && h.n) rget(fd, 0, first);
    if (fd >= 0) close(fd);
    return h;
}

/* ------------------------------------------------------------------ helper switches */

/* Transfer lines say "Sent 4 packets", not "Sent 4 RC5-72 packets": with the project name
 * between, 002 reads the "72" as the count and 001 reads no count at all. */
static int do_fetch(void) {
    hdr_t h;
    pkt_t p[FETCH_PACKETS];
    uint64_t base = ((uint64_t)time(NULL) << 8) & 0xFFFFFFFFFFull;  /* 8-bit hi : 32-bit mid */
    int fd = bopen(inpath, 2, &h);
    if (fd < 0) return 1;
    for (int i = 0; i < FETCH_PACKETS; i++) p[i] = (pkt_t){PACKET_SU, base + (uint64_t)i * PACKET_SU};
    append(fd, &h, p, FETCH_PACKETS);
    close(fd);
    add(1, "%s: Retrieved %d packets (%s.00 stats units) from server.", proj, FETCH_PACKETS, G(FETCH_PACKETS * PACKET_SU));
    flushlog();
    return 0;
}

static int do_flush(void) {
    hdr_t h, zero = {0, 0};
    int fd = bopen(outpath, 1, &h);
    if (fd == -2) return 1;
    if (fd >= 0 && h.n == 0) close(fd);
    if (fd < 0 || h.n == 0) return printf("%s: nothing to send, %s is empty.\n", proj, outpath) < 0;
    bput(fd, &zero);
    if (ftruncate(fd, HDR)) perror("buffer truncate");
    close(fd);
    add(1, "%s: Sent %s packets (%s.00 stats units) to server.", proj, G(h.n), G(h.su));
    flushlog();
    return 0;
}

/* -pause/-unpause/-restart/-shutdown: signal the client holding the pid file's lock. */
static int signal_client(int sig, const char *what) {
    char b[32] = "";
    long pid = 0;
    int fd = open(pidpath, O_RDWR);
    /* If we get the lock, no client holds it: the file is stale. */
    if (fd >= 0 && flock(fd, LOCK_EX | LOCK_NB) != 0 && pread(fd, b, sizeof b - 1, 0) > 0) pid = atol(b);
    if (fd >= 0) close(fd);
    if (pid <= 0 || kill((pid_t)pid, sig) != 0) {
        fprintf(stderr, "%s: no running client found in this folder (%s); cannot %s.\n", name, pidpath, what);
        return 1;
    }
    printf("%s: asked the running client (pid %ld) to %s.\n", name, pid, what);
    return 0;
}

/* ------------------------------------------------------------------ the running client */

static volatile sig_atomic_t want_pause, want_resume, want_quit, want_restart;
static void on_signal(int s) {
    if (s == SIGUSR1) want_pause = 1;
    else if (s == SIGUSR2) want_resume = 1;
    else if (s == SIGHUP) want_restart = 1;
    else want_quit = 1;
}

static uint64_t done_n, done_su;                  /* packets done since this (re)start */
static double done_secs;

static void startup(void) {
    const char *cpu = cpu_name();
    long c = sysconf(_SC_NPROCESSORS_ONLN);
    pkt_t p;
    c = c < 1 ? 1 : c > 9 ? 9 : c;                /* 001 reads one digit */
    done_n = done_su = 0, done_secs = 0;
    add(1, "dnetc v%s for Linux (Linux).", VERSION);
    add(1, "Automatic processor detection found %s %s processor.", strchr("AEIOUaeiou", *cpu) ? "an" : "a", cpu);
    add(1, "%s: using core #%d (%s).", proj, core, core_name());
    add(1, "%ld cruncher%s been started.", c, c == 1 ? " has" : "s have");
    if (peek(&p).n) add(1, "%s: Loaded %s %s (%s.00 stats units)", proj, proj, ID(&p), G(p.su));
    flushlog();
}

/* Move the head packet of the in buffer to the out buffer and log the block both parsers read.
 * Only done while another packet waits behind it, so the Loaded line always names a real one. */
static void complete(double secs) {
    hdr_t hi, ho;
    pkt_t p, next;
    int fi = bopen(inpath, 1, &hi), fo = -1;
    if (fi >= 0 && hi.n >= 2) fo = bopen(outpath, 2, &ho);
    if (fo < 0) {                                 /* no work behind the head, or no buffer */
        if (fi >= 0) close(fi);
        return;
    }
    rget(fi, 0, &p);
    append(fo, &ho, &p, 1);                       /* out first: a crash duplicates, never loses */
    take_first(fi, &hi, &p);
    rget(fi, 0, &next);
    close(fo), close(fi);
    done_n++, done_su += p.su, done_secs += secs;
    double rate = p.su * TWO32 / secs, total = done_su * TWO32 / done_secs;
    add(1, "%s: Completed %s %s (%s.00 stats units)", proj, proj, ID(&p), G(p.su));
    add(0, "%s - [%s %s/s]", T(secs), G((uint64_t)(rate + 0.5)), unit);
    add(1, "%s: Loaded %s %s (%s.00 stats units)", proj, proj, ID(&next), G(next.su));
    add(1, "%s: Summary: %s packets (%s.00 stats units)", proj, G(done_n), G(done_su));
    add(0, "%s - [%s %s/s]", T(done_secs), G((uint64_t)(total + 0.5)), unit);
    add(1, "%s: %s packets (%s.00 stats units) remain in", proj, G(hi.n), G(hi.su));
    add(0, "%s", inpath);
    add(0, "Projected ideal time to completion: %s", T(hi.su * TWO32 / total));
    add(1, "%s: %s packets (%s.00 stats units) are in", proj, G(ho.n), G(ho.su));
    add(0, "%s", outpath);
    flushlog();
}

static int run_client(void) {
    char b[32] = "";
    int pf = open(pidpath, O_RDWR | O_CREAT, 0644), paused = 0, waiting = 0;
    if (pf < 0 || flock(pf, LOCK_EX | LOCK_NB) != 0) {
        if (pf >= 0 && pread(pf, b, sizeof b - 1, 0) > 0) trim(b);
        fprintf(stderr, "%s: a client is already running in this folder (pid %s); not starting another.\n", name, *b ? b : "?");
        return 1;
    }
    if (ftruncate(pf, 0) || dprintf(pf, "%ld\n", (long)getpid()) < 0) perror(pidpath);
    struct sigaction sa = {.sa_handler = on_signal};
    int sigs[] = {SIGUSR1, SIGUSR2, SIGHUP, SIGTERM, SIGINT};
    for (size_t i = 0; i < sizeof sigs / sizeof *sigs; i++) sigaction(sigs[i], &sa, NULL);

    double active = 0, last = mono();             /* active: unpaused time on the head packet */
    startup();
    while (!want_quit) {
        if (want_restart) {                       /* log, re-read the ini, start afresh */
            want_restart = paused = waiting = 0, active = 0;
            add(1, "*Break* Restarting...");
            flushlog();
            config();
            startup();
        }
        if (want_pause) { want_pause = 0; if (!paused) add(1, "Paused."); paused = 1; }
        if (want_resume) { want_resume = 0; if (paused) add(1, "Running."); paused = 0; }
        if (llen) flushlog();
        nanosleep(&(struct timespec){0, 200000000}, NULL);
        double now = mono(), dt = now - last;
        last = now;
        if (paused || want_quit) continue;
        if (peek(NULL).n < 2) {                   /* nothing behind the head packet: wait */
            if (!waiting) add(1, "%s: Waiting for work to be fetched.", proj);
            waiting = 1;
            continue;
        }
        waiting = 0;
        if ((active += dt) >= PACKET_SECS) {
            complete(active);
            active = 0;
        }
    }
    add(1, "*Break* Shutdown requested.");
    flushlog();
    unlink(pidpath);
    close(pf);
    return 0;
}

/* ------------------------------------------------------------------ main */

int main(int argc, char **argv) {
    const char *a = argc > 1 ? argv[1] : "", *s = strrchr(argv[0], '/');
    snprintf(name, sizeof name, "%s", s ? s + 1 : argv[0]);
    size_t k = strlen(name);
    if (k > 4 && !strcasecmp(name + k - 4, ".exe")) name[k - 4] = 0;
    config();

    if (!*a) return run_client();
    if (!strcasecmp(a, "-fetch")) return do_fetch();
    if (!strcasecmp(a, "-flush")) return do_flush();
    if (!strcasecmp(a, "-update")) { int r = do_flush(); return do_fetch() | r; }
    if (!strcasecmp(a, "-pause")) return signal_client(SIGUSR1, "pause");
    if (!strcasecmp(a, "-unpause")) return signal_client(SIGUSR2, "unpause");
    if (!strcasecmp(a, "-restart")) return signal_client(SIGHUP, "restart");
    if (!strcasecmp(a, "-shutdown")) return signal_client(SIGTERM, "shut down");
    if (!strcasecmp(a, "-install") || !strcasecmp(a, "-uninstall")) {
        fprintf(stderr, "%s: there is no service manager here; this stand-in only runs as a plain process.\n", name);
        return 1;
    }
    if (!strncasecmp(a, "-bench", 6)) {           /* -bench, -benchmark2 [project [core]] */
        int o = argc > 2 ? !strncasecmp(argv[2], "ogr", 3) : ogr, c = argc > 3 ? atoi(argv[3]) : core;
        if (c < 0 || c > (o ? 3 : 5)) c = 3;
        printf("%s: core #%d (%s): nothing to benchmark; this stand-in has no crunching cores.\n",
               o ? "OGR-NG" : "RC5-72", c, o ? ogrcores[c] : rc5cores[c]);
        return 0;
    }
    if (!strcasecmp(a, "-cpuinfo")) {
        printf("Processor: %s\n%ld processor(s) online.\n", cpu_name(), sysconf(_SC_NPROCESSORS_ONLN));
        return 0;
    }
    if (!strcasecmp(a, "-gpuinfo")) return puts("No GPU devices: this stand-in uses no GPU.") < 0;
    if (!strcasecmp(a, "-config")) {
        printf("%s stand-in settings, read from %s (edit that file to change them):\n"
               "  log file:    %s\n  in buffer:   %s\n  out buffer:  %s\n  project:     %s, core #%d (%s)\n",
               name, inipath, logpath, inpath, outpath, proj, core, core_name());
        return 0;
    }
    if (!strcasecmp(a, "-help")) {
        printf("%s - stand-in for the dnetc client (not the real client).\n"
               "  (no switch)  run: move one packet from %s to %s every %.0f s, and log it\n"
               "  -fetch       add %d packets to the in buffer     -flush  empty the out buffer\n"
               "  -update      -flush, then -fetch\n"
               "  -pause, -unpause, -restart, -shutdown   signal the running client\n"
               "  -config, -cpuinfo, -gpuinfo, -bench[mark[2]] [project [core]], -help\n",
               name, inpath, outpath, PACKET_SECS, FETCH_PACKETS);
        return 0;
    }
    fprintf(stderr, "%s: unknown option '%s' (try -help)\n", name, a);
    return 1;
}
