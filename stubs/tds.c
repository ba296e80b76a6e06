/* Stand-in for the SECS communication driver TDS.dll, built as libTDS.dll.so. It is no part of
 * the product: it lets TDCSL, TDVBL and the programs run on this machine. Written from the
 * wrappers' calls and ../shared/STANDIN.md: SECS-II messages (Mssg), an HSMS-like link over TCP
 * set by an ini section (Comm and UDrv), and message definitions read from a text file (MDMssg;
 * SMMssg and TSMssg are the same functions). Each entry point is exported under the name that
 * TDCSL imports (_TDSxxx) and the one that TDVBL's TDS.Declares.vb declares (_TDSxxxC). */
#include <arpa/inet.h>
#include <ctype.h>
#include <errno.h>
#include <netinet/in.h>
#include <netinet/tcp.h>
#include <pthread.h>
#include <stdarg.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include <sys/time.h>
#include <time.h>
#include <unistd.h>

#define EXPORT __attribute__((visibility("default")))
#define ALIAS(f) __attribute__((alias(#f), visibility("default")))
typedef unsigned char byte;

static pthread_mutex_t G = PTHREAD_MUTEX_INITIALIZER;
#define LOCK() pthread_mutex_lock(&G)
#define UNLOCK() pthread_mutex_unlock(&G)

/* ------------------------------------------------------------------ version */
EXPORT int _TDSGetVersion(char *inf)
{
	static const char *f[6] = {"1.00 (stand-in)", "1.00", __DATE__, __TIME__, "gcc", __VERSION__};
	for (int i = 0; i < 6; i++) snprintf(inf + 32 * i, 32, "%s", f[i]);
	return 8 * (int)sizeof(void *);
}
int _TDSGetVersionC(char *inf) ALIAS(_TDSGetVersion);

/* ------------------------------------------------------------------ SECS-II items */
static int esz(int form)
{
	switch (form) {
	case 0: return 0;
	case 26: case 42: return 2;
	case 28: case 36: case 44: return 4;
	case 24: case 32: case 40: return 8;
	default: return 1;
	}
}
static int is_text(int form) { return form == 16 || form == 17 || form == 18; }
static int valid_form(int f)
{
	return f == 0 || f == 8 || f == 9 || f == 16 || f == 17 || f == 18 || f == 24 || f == 25 || f == 26 ||
	       f == 28 || f == 32 || f == 36 || f == 40 || f == 41 || f == 42 || f == 44;
}

/* Swaps each element's bytes: host order to big-endian and back. */
static void to_host(const byte *src, byte *dst, int form, int bytes)
{
	int s = esz(form);
	for (int e = 0; e + s <= bytes; e += s)
		for (int b = 0; b < s; b++) dst[e + b] = src[e + s - 1 - b];
}

/* Appends one item: header, then the elements of data (host order) big-endian. -7 past xlen. */
static int put_item(byte *msg, int *pos, int xlen, int form, int n, const byte *data)
{
	int bytes = form == 0 ? 0 : n * esz(form), len = form == 0 ? n : bytes;
	int nlb = len > 0xffff ? 3 : len > 0xff ? 2 : 1;
	if (len > 0xffffff || *pos + 1 + nlb + bytes > xlen) return -7;
	msg[(*pos)++] = (byte)(form << 2 | nlb);
	for (int i = nlb - 1; i >= 0; i--) msg[(*pos)++] = (byte)(len >> (8 * i));
	if (bytes > 0) to_host(data, msg + *pos, form, bytes);
	*pos += bytes;
	return 0;
}

/* Reads the item header at pos: form, element count (L: items), byte offset of data. */
static int get_item(const byte *msg, int len, int pos, int *form, int *n, int *data)
{
	if (pos >= len) return -1;
	int nlb = msg[pos] & 3, l = 0;
	*form = msg[pos] >> 2;
	if (nlb == 0 || pos + 1 + nlb > len) return -1;
	for (int i = 0; i < nlb; i++) l = l << 8 | msg[pos + 1 + i];
	*data = pos + 1 + nlb;
	if (*form == 0) { *n = l; return 0; }
	if (*data + l > len || l % esz(*form)) return -1;
	*n = l / esz(*form);
	return 0;
}

static const char *label(int form)
{
	switch (form) {
	case 0: return "L"; case 8: return "B"; case 9: return "T"; case 16: return "A"; case 17: return "J";
	case 18: return "K"; case 24: return "I8"; case 25: return "I1"; case 26: return "I2"; case 28: return "I4";
	case 32: return "F8"; case 36: return "F4"; case 40: return "U8"; case 41: return "U1"; case 42: return "U2";
	case 44: return "U4";
	}
	return "?";
}
static int form_of(const char *s, int n)
{
	static const int f[] = {0, 8, 9, 16, 17, 18, 24, 25, 26, 28, 32, 36, 40, 41, 42, 44};
	for (int i = 0; i < 16; i++)
		if ((int)strlen(label(f[i])) == n && !strncmp(label(f[i]), s, n)) return f[i];
	return -1;
}

/* One element (host order) as text. */
static int fmt_elem(char *o, int form, const byte *p)
{
	switch (form) {
	case 8: case 9: return sprintf(o, " 0x%02x", *p);
	case 25: return sprintf(o, " %d", *(int8_t *)p);
	case 26: return sprintf(o, " %d", *(int16_t *)p);
	case 28: return sprintf(o, " %d", *(int32_t *)p);
	case 24: return sprintf(o, " %lld", (long long)*(int64_t *)p);
	case 41: return sprintf(o, " %u", *p);
	case 42: return sprintf(o, " %u", *(uint16_t *)p);
	case 44: return sprintf(o, " %u", *(uint32_t *)p);
	case 40: return sprintf(o, " %llu", (unsigned long long)*(uint64_t *)p);
	case 36: return sprintf(o, " %.9g", *(float *)p);
	case 32: return sprintf(o, " %.17g", *(double *)p);
	}
	return 0;
}

/* The text line of one item as NextL writes it (SML with brackets when sml). */
static void item_line(char *out, int xlen, int depth, int sml, int form, int n, const byte *data, const char *name)
{
	int cap = 64 + n * 26 + 2 * depth + (name ? (int)strlen(name) : 0), k;
	char *t = malloc(cap > 256 ? cap : 256);
	k = sprintf(t, "%*s%s%s [%d]", depth * 2, "", sml ? "<" : "", label(form), n);
	if (name && *name) k += sprintf(t + k, " %s", name);
	if (is_text(form)) {
		t[k++] = ' '; t[k++] = '\'';
		memcpy(t + k, data, n); k += n;
		t[k++] = '\'';
	} else if (form != 0) {
		byte e[8];
		for (int i = 0; i < n; i++) {
			to_host(data + i * esz(form), e, form, esz(form));
			k += fmt_elem(t + k, form, e);
		}
	}
	if (sml && form != 0) t[k++] = '>';
	t[k] = 0;
	if (xlen > 0) { if (k >= xlen) k = xlen - 1; memcpy(out, t, k); out[k] = 0; }
	free(t);
}

/* Parses one item written as NextL writes it: form, count (or a count name for L), an optional
 * item name, and the values into vals (host order, *nb bytes). */
typedef struct { int form, n; char cname[48], name[48]; byte *vals; int nb; } Parsed;
static int parse_line(const char *s, Parsed *p)
{
	memset(p, 0, sizeof *p);
	while (isspace((byte)*s)) s++;
	if (*s == '<') s++;
	const char *l = s;
	while (isalnum((byte)*s)) s++;
	if ((p->form = form_of(l, (int)(s - l))) < 0) return -1;
	while (isspace((byte)*s)) s++;
	if (*s != '[') return -1;
	s++;
	if (isdigit((byte)*s)) p->n = (int)strtol(s, (char **)&s, 10);
	else { int i = 0; while (*s && *s != ']' && i < 47) p->cname[i++] = *s++; }
	if (*s++ != ']') return -1;
	while (isspace((byte)*s)) s++;
	if (isalpha((byte)*s) || *s == '_') {
		int i = 0;
		while ((isalnum((byte)*s) || *s == '_' || *s == ':') && i < 47) p->name[i++] = *s++;
		while (isspace((byte)*s)) s++;
	}
	if (p->form == 0) return 0;
	int es = esz(p->form);
	if (is_text(p->form)) {
		p->vals = calloc(p->n + 1, 1);
		memset(p->vals, ' ', p->n);
		if (*s == '\'') {
			s++;
			const char *e = strrchr(s, '\'');
			int k = e ? (int)(e - s) : (int)strlen(s); /* to the closing quote, or a line cut short */
			memcpy(p->vals, s, k < p->n ? k : p->n);
		}
		p->nb = p->n;
		return 0;
	}
	p->vals = calloc(p->n + 1, es);
	for (int i = 0; i < p->n; i++) {
		while (isspace((byte)*s)) s++;
		if (!*s || *s == '>') break;
		byte *d = p->vals + i * es;
		char *e;
		switch (p->form) {
		case 36: { float f = strtof(s, &e); memcpy(d, &f, 4); break; }
		case 32: { double f = strtod(s, &e); memcpy(d, &f, 8); break; }
		case 25: case 26: case 28: case 24: { long long v = strtoll(s, &e, 0); memcpy(d, &v, es); break; }
		default: { unsigned long long v = strtoull(s, &e, 0); memcpy(d, &v, es); break; }
		}
		if (e == s) break;
		s = e;
	}
	p->nb = p->n * es;
	return 0;
}

/* ------------------------------------------------------------------ Mssg handles */
typedef struct { int used, kind, pos, len, xlen, sp, stack[64]; } Walk;
#define NH 1024
static Walk H[NH];

static int h_new(int kind)
{
	for (int i = 1; i < NH; i++)
		if (!H[i].used) { memset(&H[i], 0, sizeof H[i]); H[i].used = 1; H[i].kind = kind; return i; }
	return -12;
}
static Walk *h_get(int h, int kind) { return h > 0 && h < NH && H[h].used && H[h].kind == kind ? &H[h] : NULL; }

/* Steps a walker to the next item, depth first: its depth, form, count and data offset. */
static int walk(Walk *w, const byte *msg, int *depth, int *form, int *n, int *data)
{
	while (w->sp > 0 && w->stack[w->sp - 1] == 0) w->sp--;
	if (w->pos >= w->len || get_item(msg, w->len, w->pos, form, n, data) < 0) return -1;
	*depth = w->sp;
	if (w->sp > 0) w->stack[w->sp - 1]--;
	if (*form == 0) { if (*n > 0 && w->sp < 64) w->stack[w->sp++] = *n; w->pos = *data; }
	else w->pos = *data + *n * esz(*form);
	return 0;
}

static int text_len(int nop, const byte *item)
{
	return item ? (int)(nop > 0 ? strnlen((const char *)item, nop) : strlen((const char *)item)) : 0;
}

/* Appends one item given as the wrappers hand it (text zero-terminated, numbers in host order). */
static int build_item(byte *msg, int *pos, int xlen, int form, int nop, const byte *item)
{
	if (!valid_form(form)) return -22;
	if (is_text(form)) {
		int l = text_len(nop, item), n = nop > 0 ? nop : l;
		byte *t = malloc(n + 1);
		memset(t, ' ', n);
		memcpy(t, item, l < n ? l : n);
		int r = put_item(msg, pos, xlen, form, n, t);
		free(t);
		return r;
	}
	return put_item(msg, pos, xlen, form, nop, item);
}

EXPORT int _TDSMssgInit(int mode, byte *msg, int xlen, int fd)
{
	LOCK();
	int h = h_new(1);
	if (h > 0) H[h].xlen = xlen;
	UNLOCK();
	return h;
}
EXPORT int _TDSMssgBuild(int h, int mode, byte *msg, int form, int nop, const byte *item)
{
	LOCK();
	Walk *w = h_get(h, 1);
	int r = w ? build_item(msg, &w->pos, w->xlen, form, nop, item) : -9;
	UNLOCK();
	return r;
}
EXPORT int _TDSMssgBuildL(int h, int mode, byte *msg, const char *str)
{
	Parsed p;
	if (parse_line(str, &p) < 0) return -22;
	LOCK();
	Walk *w = h_get(h, 1);
	int r = w ? put_item(msg, &w->pos, w->xlen, p.form, p.form ? p.nb / esz(p.form) : p.n, p.vals) : -9;
	UNLOCK();
	free(p.vals);
	return r;
}
EXPORT int _TDSMssgEnd(int h, int mode, byte *msg)
{
	LOCK();
	Walk *w = h_get(h, 1);
	int r = w ? w->pos : -9;
	if (w) w->used = 0;
	UNLOCK();
	return r;
}
static int md_name_for(int fd, int sf, const byte *msg, int len, char *name);
EXPORT int _TDSMssgFind(int mode, const byte *msg, int len, int fd, const byte *hd, char *name)
{
	LOCK();
	int h = h_new(2);
	if (h > 0) H[h].len = len;
	if (name) {
		*name = 0;
		if ((mode & 0x8000) && hd && h > 0) md_name_for(fd, (hd[2] << 8 | hd[3]) & 0x7fff, msg, len, name);
	}
	UNLOCK();
	return h;
}
EXPORT int _TDSMssgExit(int h, int mode, const byte *msg)
{
	LOCK();
	Walk *w = h_get(h, 2);
	if (w) w->used = 0;
	UNLOCK();
	return w ? 0 : -9;
}

static int next_item(Walk *w, const byte *msg, int *form, int *sz, int *n, byte *item, int xlen)
{
	int depth, data;
	if (walk(w, msg, &depth, form, n, &data) < 0) return -1;
	*sz = esz(*form);
	int bytes = *n * *sz;
	if (bytes > xlen) bytes = xlen;
	if (*form && item) to_host(msg + data, item, *form, bytes);
	if (is_text(*form) && item && bytes < xlen) item[bytes] = 0;
	return 0;
}
EXPORT int _TDSMssgNext(int h, int mode, const byte *msg, int *form, int *sz, int *n, byte *item, int xlen)
{
	LOCK();
	Walk *w = h_get(h, 2);
	*form = *sz = *n = 0;
	int r = w ? next_item(w, msg, form, sz, n, item, xlen) : -9;
	UNLOCK();
	return r;
}
static int next_line(Walk *w, int mode, const byte *msg, int *form, int *n, char *str, int xlen)
{
	int depth, data;
	if (walk(w, msg, &depth, form, n, &data) < 0) return -1;
	item_line(str, xlen, depth, (mode & 0x70) == 0x20, *form, *n, msg + data, NULL);
	return depth;
}
EXPORT int _TDSMssgNextL(int h, int mode, const byte *msg, int *form, int *n, char *str, int xlen)
{
	LOCK();
	Walk *w = h_get(h, 2);
	*form = *n = 0;
	int r = w ? next_line(w, mode, msg, form, n, str, xlen) : -9;
	UNLOCK();
	return r;
}
int _TDSMssgInitC(int, byte *, int, int) ALIAS(_TDSMssgInit);
int _TDSMssgBuildC(int, int, byte *, int, int, const byte *) ALIAS(_TDSMssgBuild);
int _TDSMssgBuildLC(int, int, byte *, const char *) ALIAS(_TDSMssgBuildL);
int _TDSMssgEndC(int, int, byte *) ALIAS(_TDSMssgEnd);
int _TDSMssgFindC(int, const byte *, int, int, const byte *, char *) ALIAS(_TDSMssgFind);
int _TDSMssgExitC(int, int, const byte *) ALIAS(_TDSMssgExit);
int _TDSMssgNextC(int, int, const byte *, int *, int *, int *, byte *, int) ALIAS(_TDSMssgNext);
int _TDSMssgNextLC(int, int, const byte *, int *, int *, char *, int) ALIAS(_TDSMssgNextL);

/* ------------------------------------------------------------------ settings */
typedef struct {
	char side, passive, addr[64], def[256], log[256];
	int port, devid, t3, statis;
} Cfg;

static void trim(char *s)
{
	char *e = s + strlen(s);
	while (e > s && isspace((byte)e[-1])) *--e = 0;
	char *b = s;
	while (isspace((byte)*b)) b++;
	memmove(s, b, strlen(b) + 1);
}

/* A file named in ini: relative to the ini's folder. */
static void beside(char *out, const char *ini, const char *v)
{
	const char *sl = strrchr(ini, '/');
	if (v[0] == '/' || !sl) snprintf(out, 256, "%s", v);
	else snprintf(out, 256, "%.*s/%s", (int)(sl - ini), ini, v);
}

/* Reads [sect] of ini: 0, or -2 when the file or the section is missing. */
static int read_ini(const char *ini, const char *sect, Cfg *c)
{
	FILE *f = fopen(ini, "r");
	char line[512], cur[512] = "";
	int found = 0;
	if (!f) return -2;
	memset(c, 0, sizeof *c);
	strcpy(c->addr, "127.0.0.1");
	c->side = 'H'; c->passive = 1; c->port = 5000; c->t3 = 45;
	while (fgets(line, sizeof line, f)) {
		char *sc = strchr(line, ';');
		if (sc) *sc = 0;
		trim(line);
		if (line[0] == '[') {
			char *e = strchr(line, ']');
			if (e) *e = 0;
			snprintf(cur, sizeof cur, "%s", line + 1);
			if (!strcasecmp(cur, sect)) found = 1;
			continue;
		}
		char *eq = strchr(line, '=');
		if (!eq || strcasecmp(cur, sect)) continue;
		*eq = 0;
		char *k = line, *v = eq + 1;
		trim(k); trim(v);
		if (!strcasecmp(k, "SIDE")) c->side = toupper((byte)v[0]) == 'E' ? 'E' : 'H';
		else if (!strcasecmp(k, "CONNECT")) c->passive = toupper((byte)v[0]) == 'P';
		else if (!strcasecmp(k, "ADDRESS")) snprintf(c->addr, sizeof c->addr, "%s", v);
		else if (!strcasecmp(k, "PORT")) c->port = atoi(v);
		else if (!strcasecmp(k, "DEVICEID")) c->devid = atoi(v);
		else if (!strcasecmp(k, "T3")) c->t3 = atoi(v);
		else if (!strcasecmp(k, "STATISINFO")) c->statis = atoi(v);
		else if (!strcasecmp(k, "MSGDEF")) beside(c->def, ini, v);
		else if (!strcasecmp(k, "LOGFILE")) beside(c->log, ini, v);
	}
	fclose(f);
	return found ? 0 : -2;
}

/* ------------------------------------------------------------------ the link */
typedef struct Q { struct Q *next; int code; byte hd[10]; int len; byte *data; } Q;
typedef struct { int sf, st[15]; } Stat;
typedef struct { int sf; uint32_t xid; int dir; double t; } Pend;
#define NSTAT 128
#define NPEND 256

typedef struct {
	int used, udrv, omode, lsock, sock, handoff, status, stop, running, held;
	uint32_t sysb;
	Cfg c;
	pthread_t th;
	pthread_mutex_t wlock;
	Q *qh, *qt;
	Stat stat[2][NSTAT];
	int nstat[2];
	Pend pend[NPEND];
	int npend;
} Link;
#define NL 64
static Link LK[NL];

static double now_ms(void)
{
	struct timeval tv;
	gettimeofday(&tv, NULL);
	return tv.tv_sec * 1000.0 + tv.tv_usec / 1000.0;
}
static Link *lk(int fd) { return fd > 0 && fd < NL && LK[fd].used ? &LK[fd] : NULL; }

static void logline(Link *l, const char *text)
{
	if (!l->c.log[0]) return;
	FILE *f = fopen(l->c.log, "a");
	if (!f) return;
	time_t t = time(NULL);
	char ts[32];
	strftime(ts, sizeof ts, "%Y/%m/%d %H:%M:%S", localtime(&t));
	fprintf(f, "%s %s\n", ts, text);
	fclose(f);
}

static void push(Link *l, int code, const byte *hd, const byte *data, int len)
{
	if (code < 0 && !(l->omode & 0x1000)) return;
	Q *q = calloc(1, sizeof *q);
	q->code = code; q->len = len;
	if (hd) memcpy(q->hd, hd, 10);
	if (len > 0) { q->data = malloc(len); memcpy(q->data, data, len); }
	if (l->qt) l->qt->next = q; else l->qh = q;
	l->qt = q;
}

static int *stat_of(Link *l, int dir, int sf, int add)
{
	if (!l->c.statis) return NULL;
	sf &= 0x7fff;
	for (int i = 0; i < l->nstat[dir]; i++)
		if (l->stat[dir][i].sf == sf) return l->stat[dir][i].st;
	if (!add || l->nstat[dir] >= NSTAT) return NULL;
	Stat *s = &l->stat[dir][l->nstat[dir]++];
	memset(s, 0, sizeof *s);
	s->sf = sf;
	return s->st;
}
static void pend_add(Link *l, int dir, int sf, uint32_t xid)
{
	if (l->npend < NPEND) l->pend[l->npend++] = (Pend){sf & 0x7fff, xid, dir, now_ms()};
}
/* A reply ends its primary's transaction: the statistics count it with its time. */
static void pend_reply(Link *l, int dir, int sf, uint32_t xid)
{
	for (int i = 0; i < l->npend; i++) {
		Pend *p = &l->pend[i];
		if (p->dir != dir || p->xid != xid || (p->sf >> 8) != ((sf >> 8) & 0x7f)) continue;
		int *st = stat_of(l, dir, p->sf, 1);
		if (st) { st[1]++; st[14] += (int)(now_ms() - p->t); }
		*p = l->pend[--l->npend];
		return;
	}
}
/* A data message, sent (dir 0) or received (dir 1), in the statistics. */
static void count_msg(Link *l, int dir, int sf, uint32_t xid, const byte *body, int len)
{
	int f = sf & 0xff;
	if ((sf & 0x7f00) == 0x0900 && (f & 1) && f <= 13 && len >= 12) {
		/* S9Fx names the primary by the header it carries: B[10] */
		int *st = stat_of(l, !dir, (body[4] & 0x7f) << 8 | body[5], 1);
		if (st) st[4 + f / 2]++;
	}
	if (f & 1) {
		int *st = stat_of(l, dir, sf, 1);
		if (st) { st[0]++; if (!(sf & 0x8000)) st[2]++; }
		if (sf & 0x8000) pend_add(l, dir, sf, xid);
	} else if (f) pend_reply(l, !dir, sf, xid);
}

static void wr32(byte *p, uint32_t v) { p[0] = v >> 24; p[1] = v >> 16; p[2] = v >> 8; p[3] = v; }
static uint32_t rd32(const byte *p) { return (uint32_t)p[0] << 24 | p[1] << 16 | p[2] << 8 | p[3]; }

static int write_all(int s, const byte *p, int n)
{
	while (n > 0) {
		ssize_t k = send(s, p, n, MSG_NOSIGNAL);
		if (k < 0 && errno == EINTR) continue;
		if (k <= 0) return -1;
		p += k; n -= (int)k;
	}
	return 0;
}
/* Sends one frame: length, the 10-byte header (wire order), body. */
static int send_frame(Link *l, int s, const byte *hd, const byte *body, int len)
{
	byte *f = malloc(14 + len);
	wr32(f, 10 + len);
	memcpy(f + 4, hd, 10);
	if (len > 0) memcpy(f + 14, body, len);
	pthread_mutex_lock(&l->wlock);
	int r = write_all(s, f, 14 + len);
	pthread_mutex_unlock(&l->wlock);
	free(f);
	return r < 0 ? -999 : 0;
}
static void control_hd(byte *hd, int devid, int stype, uint32_t sysb)
{
	memset(hd, 0, 10);
	hd[0] = devid >> 8; hd[1] = devid;
	hd[5] = stype;
	wr32(hd + 6, sysb);
}

static int read_all(int s, byte *p, int n)
{
	while (n > 0) {
		ssize_t k = recv(s, p, n, 0);
		if (k < 0 && errno == EINTR) continue;
		if (k <= 0) return -1;
		p += k; n -= (int)k;
	}
	return 0;
}

/* Reads frames from s until the link ends. Called without the lock. */
static void serve(Link *l, int s)
{
	byte len4[4], hd[10];
	int separated = 0;
	for (;;) {
		if (read_all(s, len4, 4) < 0) break;
		int n = (int)rd32(len4) - 10;
		if (n < 0 || n > 64 * 1024 * 1024 || read_all(s, hd, 10) < 0) break;
		byte *body = n > 0 ? malloc(n) : NULL;
		if (n > 0 && read_all(s, body, n) < 0) { free(body); break; }
		LOCK();
		int stype = hd[5];
		if (stype == 0) {
			count_msg(l, 1, hd[2] << 8 | hd[3], rd32(hd + 6), body, n);
			push(l, 0, hd, body, n);
		} else if (stype == 1) { /* select.req */
			byte r[10];
			control_hd(r, l->c.devid, 2, rd32(hd + 6));
			UNLOCK();
			send_frame(l, s, r, NULL, 0);
			LOCK();
			l->status = 3;
			push(l, -992, NULL, NULL, 0);
		} else if (stype == 2) { /* select.rsp */
			l->status = 3;
			push(l, -992, NULL, NULL, 0);
		} else if (stype == 9) { /* separate.req */
			separated = 1;
			push(l, -996, NULL, NULL, 0);
		}
		UNLOCK();
		free(body);
		if (separated) break;
	}
	LOCK();
	if (l->sock == s) l->sock = -1;
	if (!separated && !l->stop) push(l, -999, NULL, NULL, 0);
	l->status = 0;
	UNLOCK();
	close(s);
}

static int dial(Link *l)
{
	struct sockaddr_in a = {0};
	a.sin_family = AF_INET;
	a.sin_port = htons(l->c.port);
	if (inet_pton(AF_INET, l->c.addr, &a.sin_addr) != 1) return -22;
	int s = socket(AF_INET, SOCK_STREAM, 0), one = 1;
	if (s < 0) return -errno;
	setsockopt(s, IPPROTO_TCP, TCP_NODELAY, &one, sizeof one);
	if (connect(s, (struct sockaddr *)&a, sizeof a) < 0) { int e = errno; close(s); return -e; }
	return s;
}

/* Hands a new connection to the link: connected, and on UDrv's active side select.req. */
static void connected(Link *l, int s)
{
	LOCK();
	l->sock = s;
	l->status = 1;
	push(l, -991, NULL, NULL, 0);
	int sel = l->udrv && !l->c.passive;
	byte hd[10];
	control_hd(hd, l->c.devid, 1, ++l->sysb);
	UNLOCK();
	if (sel) send_frame(l, s, hd, NULL, 0);
}

static void *link_thread(void *arg)
{
	Link *l = arg;
	while (!l->stop) {
		int s = -1;
		if (l->c.passive) {
			s = accept(l->lsock, NULL, NULL);
			if (s < 0) { if (!l->stop) usleep(100000); continue; }
			int one = 1;
			setsockopt(s, IPPROTO_TCP, TCP_NODELAY, &one, sizeof one);
			LOCK();
			if (l->stop) { UNLOCK(); close(s); break; }
			UNLOCK();
			connected(l, s);
		} else if (l->udrv) {
			if (l->held || (s = dial(l)) < 0) { usleep(200000); continue; }
			LOCK();
			if (l->stop) { UNLOCK(); close(s); break; }
			UNLOCK();
			connected(l, s);
		} else {
			LOCK();
			if (l->handoff) { s = l->sock; l->handoff = 0; }
			UNLOCK();
			if (s < 0) { usleep(20000); continue; }
		}
		serve(l, s);
	}
	return NULL;
}

static int link_open(int udrv, int mode, const char *ini, const char *sect)
{
	Cfg c;
	int r = read_ini(ini, sect, &c), ls = -1;
	if (r < 0) return r;
	if (c.passive) {
		struct sockaddr_in a = {0};
		int one = 1;
		a.sin_family = AF_INET;
		a.sin_port = htons(c.port);
		if (inet_pton(AF_INET, c.addr, &a.sin_addr) != 1) return -22;
		if ((ls = socket(AF_INET, SOCK_STREAM, 0)) < 0) return -errno;
		setsockopt(ls, SOL_SOCKET, SO_REUSEADDR, &one, sizeof one);
		if (bind(ls, (struct sockaddr *)&a, sizeof a) < 0 || listen(ls, 4) < 0) {
			int e = errno;
			close(ls);
			return -e;
		}
	}
	LOCK();
	int fd = 1;
	while (fd < NL && LK[fd].used) fd++;
	if (fd == NL) { UNLOCK(); if (ls >= 0) close(ls); return -24; }
	Link *l = &LK[fd];
	memset(l, 0, sizeof *l);
	l->used = 1; l->udrv = udrv; l->omode = mode; l->c = c; l->lsock = ls; l->sock = -1;
	pthread_mutex_init(&l->wlock, NULL);
	l->running = pthread_create(&l->th, NULL, link_thread, l) == 0;
	UNLOCK();
	return fd;
}

static int link_close(int fd, int mode)
{
	LOCK();
	Link *l = lk(fd);
	if (!l) { UNLOCK(); return -9; }
	l->stop = 1;
	if (l->lsock >= 0) shutdown(l->lsock, SHUT_RDWR);
	if (l->sock >= 0) shutdown(l->sock, SHUT_RDWR);
	UNLOCK();
	if (l->running) pthread_join(l->th, NULL);
	LOCK();
	if (l->lsock >= 0) close(l->lsock);
	while (l->qh) { Q *q = l->qh; l->qh = q->next; free(q->data); free(q); }
	pthread_mutex_destroy(&l->wlock);
	l->used = 0;
	UNLOCK();
	return 0;
}

/* Device id and system bytes between wire order and the caller's order. */
static void header_bo(byte *hd)
{
	byte t = hd[0]; hd[0] = hd[1]; hd[1] = t;
	t = hd[6]; hd[6] = hd[9]; hd[9] = t;
	t = hd[7]; hd[7] = hd[8]; hd[8] = t;
}

static int link_send(int fd, int mode, int devid, int sf, uint32_t xid, const byte *msg, int len, byte *hd)
{
	LOCK();
	Link *l = lk(fd);
	if (!l) { UNLOCK(); return -9; }
	int req = mode & 0xff00, s = l->sock;
	if (req == 0x0100) { /* connect */
		UNLOCK();
		if (s >= 0) return 0;
		if (l->c.passive) return -22;
		int ns = dial(l);
		if (ns < 0) return ns;
		connected(l, ns);
		LOCK();
		l->handoff = 1;
		UNLOCK();
		return 0;
	}
	if (req == 0x0200 || req == 0x0900) { /* select.req, separate.req */
		byte h[10];
		control_hd(h, l->c.devid, req == 0x0200 ? 1 : 9, ++l->sysb);
		if (req == 0x0900) l->status = 0, l->held = 1; /* separated: UDrv connects no more */
		UNLOCK();
		if (s < 0) return -999;
		int r = send_frame(l, s, h, NULL, 0);
		if (req == 0x0900) shutdown(s, SHUT_RDWR);
		return r;
	}
	if (l->status != 3 || s < 0) { UNLOCK(); return -999; }
	if (devid < 0) devid = l->c.devid;
	if (xid == 0) xid = ++l->sysb;
	byte h[10] = {devid >> 8, devid, sf >> 8, sf, 0, 0};
	wr32(h + 6, xid);
	count_msg(l, 0, sf, xid, msg, len);
	UNLOCK();
	int r = send_frame(l, s, h, msg, len);
	if (hd) { memcpy(hd, h, 10); if (!(mode & 0x2000)) header_bo(hd); }
	return r < 0 ? r : (int)xid;
}

static int link_recv(int fd, int mode, int *devid, int *sf, uint32_t *xid, byte *msg, int len, byte *hd)
{
	LOCK();
	Link *l = lk(fd);
	if (!l) { UNLOCK(); return -9; }
	*devid = *sf = 0; *xid = 0;
	double t = now_ms();
	for (int i = 0; i < l->npend; i++) { /* T3 */
		Pend *p = &l->pend[i];
		if (p->dir != 0 || t - p->t < l->c.t3 * 1000.0) continue;
		int *st = stat_of(l, 0, p->sf, 1);
		if (st) st[3]++;
		*sf = p->sf | 0x8000; *xid = p->xid; *devid = l->c.devid;
		*p = l->pend[--l->npend];
		UNLOCK();
		return -983;
	}
	Q *q = l->qh;
	if (!q) { UNLOCK(); return -951; }
	if (!(l->qh = q->next)) l->qt = NULL;
	UNLOCK();
	int r = q->code;
	if (r < 0) *devid = l->c.devid;
	else if (q->len > len) r = -7;
	else {
		*devid = q->hd[0] << 8 | q->hd[1];
		*sf = q->hd[2] << 8 | q->hd[3];
		*xid = rd32(q->hd + 6);
		if (q->len > 0) memcpy(msg, q->data, q->len);
		if (hd) { memcpy(hd, q->hd, 10); if (!(mode & 0x2000)) header_bo(hd); }
		r = q->len;
	}
	free(q->data);
	free(q);
	return r;
}

static int link_status(int fd, int mode)
{
	LOCK();
	Link *l = lk(fd);
	int r = l ? l->status : -9;
	UNLOCK();
	return r;
}
static int link_select_status(int fd, int mode, int devid)
{
	LOCK();
	Link *l = lk(fd);
	int r = !l ? -9 : devid != l->c.devid ? -19 : l->status;
	UNLOCK();
	return r;
}
static int link_header_bo(int fd, int mode, byte *hd)
{
	if (!lk(fd)) return -9;
	header_bo(hd);
	return 0;
}
/* S9Fx carrying the received header rhd (given in host order) as B[10]. */
static int link_send_error(int fd, int mode, int devid, int sf, const byte *rhd, int shd, int sdt)
{
	byte body[16], w[10];
	int pos = 0;
	memcpy(w, rhd, 10);
	if (!(mode & 0x2000)) header_bo(w);
	put_item(body, &pos, sizeof body, 8, 10, w);
	return link_send(fd, mode & ~0xff00, devid, sf & 0x7fff, 0, body, pos, NULL);
}
static int link_comment(int fd, const char *text)
{
	LOCK();
	Link *l = lk(fd);
	if (l) logline(l, text);
	UNLOCK();
	return l ? 0 : -9;
}
static int link_sinfo_get(int fd, int dir, int sf, int *st)
{
	LOCK();
	Link *l = lk(fd);
	int *s = l && (dir == 0 || dir == 1) ? stat_of(l, dir, sf, 0) : NULL;
	if (s) memcpy(st, s, 15 * sizeof(int));
	UNLOCK();
	return s ? 0 : -1;
}
static int link_sinfo_clear(int fd, int mode)
{
	LOCK();
	Link *l = lk(fd);
	if (l) { l->nstat[0] = l->nstat[1] = 0; }
	UNLOCK();
	return l ? 0 : -9;
}
static int link_sinfo_out(int fd, int mode)
{
	LOCK();
	Link *l = lk(fd);
	for (int d = 0; l && d < 2; d++)
		for (int i = 0; i < l->nstat[d]; i++) {
			char t[256];
			int *s = l->stat[d][i].st;
			snprintf(t, sizeof t, "%s S%dF%d: %d %d %d %d %d %d %d %d %d %d %d %dms", d ? "RECV" : "SEND",
			         l->stat[d][i].sf >> 8, l->stat[d][i].sf & 0xff, s[0], s[1], s[2], s[3], s[4], s[5], s[6],
			         s[7], s[8], s[9], s[10], s[14]);
			logline(l, t);
		}
	UNLOCK();
	return l ? 0 : -9;
}

/* Comm: the caller connects and selects with Send. */
EXPORT int _TDSCommOpen(int mode, const char *ini, const char *sect, int a, int b, int c, int d, int e, int f)
{
	return link_open(0, mode, ini, sect);
}
EXPORT int _TDSCommOpen0C(int mode, const char *ini, const char *sect) { return link_open(0, mode, ini, sect); }
EXPORT int _TDSCommClose(int fd, int mode) { return link_close(fd, mode); }
EXPORT int _TDSCommSend(int fd, int mode, int devid, int sf, uint32_t xid, const byte *msg, int len, byte *hd)
{
	return link_send(fd, mode, devid, sf, xid, msg, len, hd);
}
EXPORT int _TDSCommRecv(int fd, int mode, int *devid, int *sf, uint32_t *xid, byte *msg, int len, byte *hd)
{
	return link_recv(fd, mode, devid, sf, xid, msg, len, hd);
}
EXPORT int _TDSCommSendError(int fd, int mode, int devid, int sf, const byte *rhd, int shd, int sdt)
{
	return link_send_error(fd, mode, devid, sf, rhd, shd, sdt);
}
EXPORT int _TDSCommSendComment(int fd, int mode, const char *comm, const char *file, int line)
{
	return link_comment(fd, comm);
}
EXPORT int _TDSCommTrcCommentC(int fd, int mode, const char *comm) { return link_comment(fd, comm); }
EXPORT int _TDSCommStatus(int fd, int mode) { return link_status(fd, mode); }
EXPORT int _TDSCommSelectStatusC(int fd, int mode, int devid) { return link_select_status(fd, mode, devid); }
EXPORT int _TDSCommHeaderBO(int fd, int mode, byte *hd) { return link_header_bo(fd, mode, hd); }
EXPORT int _TDSCommSInfoGet(int fd, int mode, int sf, int *st) { return link_sinfo_get(fd, mode, sf, st); }
EXPORT int _TDSCommSInfoClearC(int fd, int mode) { return link_sinfo_clear(fd, mode); }
EXPORT int _TDSCommSInfoOutC(int fd, int mode) { return link_sinfo_out(fd, mode); }
int _TDSCommCloseC(int, int) ALIAS(_TDSCommClose);
int _TDSCommSendC(int, int, int, int, uint32_t, const byte *, int, byte *) ALIAS(_TDSCommSend);
int _TDSCommRecvC(int, int, int *, int *, uint32_t *, byte *, int, byte *) ALIAS(_TDSCommRecv);
int _TDSCommSendErrorC(int, int, int, int, const byte *, int, int) ALIAS(_TDSCommSendError);
int _TDSCommSendCommentC(int, int, const char *, const char *, int) ALIAS(_TDSCommSendComment);
int _TDSCommTrcAcbC(int, int, const char *) ALIAS(_TDSCommTrcCommentC);
int _TDSCommStatusC(int, int) ALIAS(_TDSCommStatus);
int _TDSCommHeaderBOC(int, int, byte *) ALIAS(_TDSCommHeaderBO);
int _TDSCommSInfoGetC(int, int, int, int *) ALIAS(_TDSCommSInfoGet);

/* UDrv: Comm, and the active side connects and selects by itself. */
EXPORT int _TDSUDrvOpen(int mode, const char *ini, const char *sect, int mask) { return link_open(1, mode, ini, sect); }
int _TDSUDrvOpenC(int, const char *, const char *, int) ALIAS(_TDSUDrvOpen);
int _TDSUDrvClose(int, int) ALIAS(_TDSCommClose);
int _TDSUDrvCloseC(int, int) ALIAS(_TDSCommClose);
int _TDSUDrvSend(int, int, int, int, uint32_t, const byte *, int, byte *) ALIAS(_TDSCommSend);
int _TDSUDrvSendC(int, int, int, int, uint32_t, const byte *, int, byte *) ALIAS(_TDSCommSend);
int _TDSUDrvRecv(int, int, int *, int *, uint32_t *, byte *, int, byte *) ALIAS(_TDSCommRecv);
int _TDSUDrvRecvC(int, int, int *, int *, uint32_t *, byte *, int, byte *) ALIAS(_TDSCommRecv);
int _TDSUDrvSendError(int, int, int, int, const byte *, int, int) ALIAS(_TDSCommSendError);
int _TDSUDrvSendErrorC(int, int, int, int, const byte *, int, int) ALIAS(_TDSCommSendError);
int _TDSUDrvSendComment(int, int, const char *, const char *, int) ALIAS(_TDSCommSendComment);
int _TDSUDrvSendCommentC(int, int, const char *, const char *, int) ALIAS(_TDSCommSendComment);
int _TDSUDrvStatus(int, int) ALIAS(_TDSCommStatus);
int _TDSUDrvStatusC(int, int) ALIAS(_TDSCommStatus);
int _TDSUDrvSelectStatusC(int, int, int) ALIAS(_TDSCommSelectStatusC);
int _TDSUDrvHeaderBO(int, int, byte *) ALIAS(_TDSCommHeaderBO);
int _TDSUDrvHeaderBOC(int, int, byte *) ALIAS(_TDSCommHeaderBO);
int _TDSUDrvSInfoGet(int, int, int, int *) ALIAS(_TDSCommSInfoGet);
int _TDSUDrvSInfoGetC(int, int, int, int *) ALIAS(_TDSCommSInfoGet);
int _TDSUDrvSInfoClearC(int, int) ALIAS(_TDSCommSInfoClearC);
int _TDSUDrvSInfoOutC(int, int) ALIAS(_TDSCommSInfoOutC);

/* ------------------------------------------------------------------ message definitions */
typedef struct Node {
	int form, n, nch;           /* n: fixed count (L) or element count */
	char name[48], cname[48];   /* item name; count name of a variable list */
	byte *def;                  /* default value, host order */
	int defb;
	struct Node **ch;
} Node;
typedef struct { char name[48]; int sf; Node *body; } Def;
typedef struct { char key[64]; int form, n, pos; byte *v; int vb; } Val;
typedef struct {
	int used, fd, ndef;
	Def *defs;
	Def *bdef; int bxlen, nval; Val *vals;   /* the message being built */
	int nfound; Val *found; Walk w;            /* the message found */
} Md;
#define NMD 32
static Md MD[NMD];
static Md *md(int h) { return h > 0 && h < NMD && MD[h].used ? &MD[h] : NULL; }

static void free_node(Node *n)
{
	if (!n) return;
	for (int i = 0; i < n->nch; i++) free_node(n->ch[i]);
	free(n->ch); free(n->def); free(n);
}

/* Parses the body lines from *li on: one node and, for a list, its children. */
static Node *parse_node(char **lines, int nl, int *li)
{
	while (*li < nl && !strchr(lines[*li], '<')) (*li)++;
	if (*li >= nl) return NULL;
	Parsed p;
	if (parse_line(lines[(*li)++], &p) < 0) return NULL;
	Node *n = calloc(1, sizeof *n);
	n->form = p.form; n->n = p.n; n->def = p.vals; n->defb = p.nb;
	strcpy(n->name, p.name); strcpy(n->cname, p.cname);
	if (p.form == 0) {
		int k = p.cname[0] ? 1 : p.n;
		n->ch = calloc(k + 1, sizeof *n->ch);
		for (int i = 0; i < k; i++) {
			if (!(n->ch[i] = parse_node(lines, nl, li))) { free_node(n); return NULL; }
			n->nch++;
		}
	}
	return n;
}

/* A definition: "NAME SxFy [W]" at the line start, then its body, one item a line. */
static int read_defs(const char *path, Md *m)
{
	FILE *f = fopen(path, "r");
	if (!f) return -2;
	char **lines = NULL, buf[8192];
	int nl = 0;
	while (fgets(buf, sizeof buf, f)) {
		buf[strcspn(buf, "\r\n")] = 0;
		if (buf[0] == '#') continue;
		lines = realloc(lines, (nl + 1) * sizeof *lines);
		lines[nl++] = strdup(buf);
	}
	fclose(f);
	for (int li = 0; li < nl;) {
		char name[48], sx[32], w[8] = "";
		if (isspace((byte)lines[li][0]) || sscanf(lines[li], "%47s %31s %7s", name, sx, w) < 2) { li++; continue; }
		int s, fn;
		li++;
		if (sscanf(sx, "S%dF%d", &s, &fn) != 2) continue;
		m->defs = realloc(m->defs, (m->ndef + 1) * sizeof *m->defs);
		Def *d = &m->defs[m->ndef++];
		snprintf(d->name, sizeof d->name, "%s", name);
		d->sf = s << 8 | fn | (w[0] == 'W' ? 0x8000 : 0);
		d->body = NULL;
		if (li < nl && isspace((byte)lines[li][0]) && strchr(lines[li], '<')) d->body = parse_node(lines, nl, &li);
	}
	for (int i = 0; i < nl; i++) free(lines[i]);
	free(lines);
	return 0;
}

static void key_of(char *k, const char *name, const int *idx, int ni)
{
	int p = sprintf(k, "%s", name);
	for (int i = 0; i < ni; i++) p += sprintf(k + p, ":%d", idx[i]);
}
static Val *val_find(Val *v, int n, const char *key)
{
	for (int i = 0; i < n; i++)
		if (!strcmp(v[i].key, key)) return &v[i];
	return NULL;
}
static Node *node_find(Node *n, const char *base)
{
	if (!n) return NULL;
	if (!strcmp(n->name, base) || !strcmp(n->cname, base)) return n;
	for (int i = 0; i < n->nch; i++) {
		Node *r = node_find(n->ch[i], base);
		if (r) return r;
	}
	return NULL;
}

/* Writes node with the values set by Build, or its defaults. */
static int encode(Md *m, Node *n, byte *msg, int *pos, int *idx, int ni)
{
	char k[64];
	if (n->form == 0 && n->cname[0]) {
		key_of(k, n->cname, idx, ni);
		Val *v = val_find(m->vals, m->nval, k);
		int cnt = v ? v->n : n->n, r;
		if ((r = put_item(msg, pos, m->bxlen, 0, cnt, NULL)) < 0) return r;
		for (int i = 1; i <= cnt && ni < 8; i++) {
			idx[ni] = i;
			if ((r = encode(m, n->ch[0], msg, pos, idx, ni + 1)) < 0) return r;
		}
		return 0;
	}
	if (n->form == 0) {
		int r = put_item(msg, pos, m->bxlen, 0, n->nch, NULL);
		for (int i = 0; r == 0 && i < n->nch; i++) r = encode(m, n->ch[i], msg, pos, idx, ni);
		return r;
	}
	Val *v = NULL;
	if (n->name[0]) { key_of(k, n->name, idx, ni); v = val_find(m->vals, m->nval, k); }
	return v ? put_item(msg, pos, m->bxlen, n->form, v->vb / esz(n->form), v->v)
	         : put_item(msg, pos, m->bxlen, n->form, n->defb / esz(n->form), n->def);
}

static void found_add(Md *m, const char *key, int form, int n, int pos)
{
	m->found = realloc(m->found, (m->nfound + 1) * sizeof *m->found);
	m->found[m->nfound++] = (Val){"", form, n, pos, NULL, 0};
	strcpy(m->found[m->nfound - 1].key, key);
}

/* Matches the body at *pos against node; records the named items and counts found. */
static int match(Md *m, Node *n, const byte *msg, int len, int *pos, int *idx, int ni, int rec)
{
	int form, cnt, data;
	if (get_item(msg, len, *pos, &form, &cnt, &data) < 0 || form != n->form) return -1;
	char k[64];
	if (form == 0) {
		if (!n->cname[0] && cnt != n->nch) return -1;
		*pos = data;
		if (n->cname[0] && rec) {
			key_of(k, n->cname, idx, ni);
			found_add(m, k, 28, cnt, -1); /* a count: no data in the body */
		}
		for (int i = 0; i < cnt; i++) {
			if (n->cname[0]) idx[ni] = i + 1;
			if (match(m, n->cname[0] ? n->ch[0] : n->ch[i], msg, len, pos, idx, ni + (n->cname[0] ? 1 : 0), rec) < 0)
				return -1;
		}
		return 0;
	}
	if (n->name[0] && rec) {
		key_of(k, n->name, idx, ni);
		found_add(m, k, form, cnt, data);
	}
	*pos = data + cnt * esz(form);
	return 0;
}
static int fits(Md *m, Def *d, const byte *msg, int len, int rec)
{
	int pos = 0, idx[8];
	if (!d->body) return len == 0 ? 0 : -1;
	return match(m, d->body, msg, len, &pos, idx, 0, rec) == 0 && pos == len ? 0 : -1;
}
static Def *def_for(Md *m, int sf, const byte *msg, int len)
{
	for (int i = 0; i < m->ndef; i++)
		if ((m->defs[i].sf & 0x7fff) == (sf & 0x7fff) && fits(m, &m->defs[i], msg, len, 0) == 0) return &m->defs[i];
	return NULL;
}
static int md_name_for(int fd, int sf, const byte *msg, int len, char *name)
{
	for (int i = 1; i < NMD; i++)
		if (MD[i].used && MD[i].fd == fd) {
			Def *d = def_for(&MD[i], sf, msg, len);
			if (d) { strcpy(name, d->name); return 1; }
		}
	return 0;
}
static void clear_vals(Val **v, int *n)
{
	for (int i = 0; i < *n; i++) free((*v)[i].v);
	free(*v); *v = NULL; *n = 0;
}

EXPORT int _TDSMDMssgInitialize(int mode, int fd, const char *path)
{
	LOCK();
	Link *l = lk(fd);
	char p[256];
	snprintf(p, sizeof p, "%s", path && *path ? path : l ? l->c.def : "");
	int h = 1;
	while (h < NMD && MD[h].used) h++;
	if (h == NMD) { UNLOCK(); return -24; }
	Md *m = &MD[h];
	memset(m, 0, sizeof *m);
	int r = read_defs(p, m);
	if (r < 0) { free(m->defs); UNLOCK(); return r; }
	m->used = 1; m->fd = fd;
	UNLOCK();
	return h;
}
EXPORT int _TDSMDMssgTerminate(int h, int mode)
{
	LOCK();
	Md *m = md(h);
	if (m) {
		for (int i = 0; i < m->ndef; i++) free_node(m->defs[i].body);
		free(m->defs);
		clear_vals(&m->vals, &m->nval);
		clear_vals(&m->found, &m->nfound);
		m->used = 0;
	}
	UNLOCK();
	return m ? 0 : -9;
}
EXPORT int _TDSMDMssgTableDump(int h, int mode, int fp)
{
	LOCK();
	Md *m = md(h);
	for (int i = 0; m && i < m->ndef; i++)
		printf("%-16s S%dF%d%s\n", m->defs[i].name, (m->defs[i].sf >> 8) & 0x7f, m->defs[i].sf & 0xff,
		       m->defs[i].sf & 0x8000 ? " W" : "");
	fflush(stdout);
	UNLOCK();
	return m ? 0 : -9;
}
EXPORT int _TDSMDMssgInit(int h, int mode, byte *msg, int xlen, const char *name)
{
	LOCK();
	Md *m = md(h);
	int r = m ? -930 : -9;
	for (int i = 0; m && i < m->ndef; i++)
		if (!strcmp(m->defs[i].name, name)) {
			m->bdef = &m->defs[i]; m->bxlen = xlen; r = 0;
			clear_vals(&m->vals, &m->nval);
		}
	UNLOCK();
	return r;
}
EXPORT int _TDSMDMssgBuild(int h, int mode, byte *msg, const char *iname, int nop, const byte *item)
{
	LOCK();
	Md *m = md(h);
	char base[64];
	snprintf(base, sizeof base, "%s", iname);
	base[strcspn(base, ":")] = 0;
	Node *n = m && m->bdef ? node_find(m->bdef->body, base) : NULL;
	if (!n) { UNLOCK(); return m ? -930 : -9; }
	Val *v = val_find(m->vals, m->nval, iname);
	if (!v) {
		m->vals = realloc(m->vals, (m->nval + 1) * sizeof *m->vals);
		v = &m->vals[m->nval++];
		memset(v, 0, sizeof *v);
		snprintf(v->key, sizeof v->key, "%s", iname);
	}
	free(v->v);
	v->v = NULL; v->vb = 0;
	if (!strcmp(n->cname, base)) v->n = item ? *(const int *)item : 0;
	else if (is_text(n->form)) {
		int l = text_len(nop, item), sz = nop > 0 ? nop : n->n > 0 ? n->n : l;
		v->v = malloc(sz + 1);
		memset(v->v, ' ', sz);
		memcpy(v->v, item, l < sz ? l : sz);
		v->vb = sz;
	} else {
		v->vb = (nop > 0 ? nop : n->n) * esz(n->form);
		v->v = malloc(v->vb + 1);
		memcpy(v->v, item, v->vb);
	}
	UNLOCK();
	return 0;
}
EXPORT int _TDSMDMssgEnd(int h, int mode, byte *msg)
{
	LOCK();
	Md *m = md(h);
	int pos = 0, idx[8], r = !m ? -9 : !m->bdef ? -930 : 0;
	if (r == 0 && m->bdef->body) r = encode(m, m->bdef->body, msg, &pos, idx, 0);
	if (m) { m->bdef = NULL; clear_vals(&m->vals, &m->nval); }
	UNLOCK();
	return r < 0 ? r : pos;
}
EXPORT int _TDSMDMssgFind(int h, int mode, const byte *msg, int len, int sf, char *name)
{
	LOCK();
	Md *m = md(h);
	if (name) *name = 0;
	if (!m) { UNLOCK(); return -9; }
	clear_vals(&m->found, &m->nfound);
	Def *d = def_for(m, sf, msg, len);
	if (d) {
		fits(m, d, msg, len, 1);
		if (name) strcpy(name, d->name);
		memset(&m->w, 0, sizeof m->w);
		m->w.used = 1; m->w.len = len;
	}
	UNLOCK();
	return d ? 1 : 0;
}
EXPORT int _TDSMDMssgExit(int h, int mode, const byte *msg)
{
	LOCK();
	Md *m = md(h);
	if (m) { clear_vals(&m->found, &m->nfound); m->w.used = 0; }
	UNLOCK();
	return m ? 0 : -9;
}
EXPORT int _TDSMDMssgNext(int h, int mode, const byte *msg, const char *iname, int nop, byte *item)
{
	LOCK();
	Md *m = md(h);
	Val *v = m ? val_find(m->found, m->nfound, iname) : NULL;
	int r = -1;
	if (v && v->pos < 0) { memcpy(item, &v->n, sizeof(int)); r = 1; }
	else if (v) {
		to_host(msg + v->pos, item, v->form, v->n * esz(v->form));
		if (is_text(v->form)) item[v->n] = 0;
		r = v->n;
	}
	UNLOCK();
	return r;
}
EXPORT int _TDSMDMssgNextLC(int h, int mode, const byte *msg, int *form, int *n, char *str, int xlen)
{
	LOCK();
	Md *m = md(h);
	*form = *n = 0;
	int r = m && m->w.used ? next_line(&m->w, mode, msg, form, n, str, xlen) : -9;
	UNLOCK();
	return r;
}
EXPORT int _TDSMDMssgAutoRes(int h, int mode, const byte *rhd, byte *msg, int rlen, int xlen, char *rname, char *sname, int *sf)
{
	LOCK();
	Md *m = md(h);
	Link *l = m ? lk(m->fd) : NULL;
	int rsf = (rhd[2] << 8 | rhd[3]) & 0x7fff, r = -9;
	*sf = 0;
	Def *d = m ? def_for(m, rsf, msg, rlen) : NULL, *s = NULL;
	if (m && !d) r = -930;
	for (int i = 0; d && i < m->ndef && !s; i++) {
		Def *c = &m->defs[i];
		const char *u = strrchr(c->name, '_');
		if ((c->sf & 0x7fff) == rsf + 1 && u && strchr(u + 1, l ? l->c.side : 'H')) s = c;
	}
	if (d && !s) r = -931;
	if (s) {
		int pos = 0, idx[8];
		Md t = {0}; /* defaults only, beside a message that the caller may be building */
		t.bxlen = xlen;
		r = s->body ? encode(&t, s->body, msg, &pos, idx, 0) : 0;
		if (r == 0) r = pos;
		strcpy(rname, d->name);
		strcpy(sname, s->name);
		*sf = s->sf & 0x7fff;
	}
	UNLOCK();
	return r;
}
int _TDSMDMssgInitializeC(int, int, const char *) ALIAS(_TDSMDMssgInitialize);
int _TDSMDMssgTerminateC(int, int) ALIAS(_TDSMDMssgTerminate);
int _TDSMDMssgTableDumpC(int, int, int) ALIAS(_TDSMDMssgTableDump);
int _TDSMDMssgInitC(int, int, byte *, int, const char *) ALIAS(_TDSMDMssgInit);
int _TDSMDMssgBuildC(int, int, byte *, const char *, int, const byte *) ALIAS(_TDSMDMssgBuild);
int _TDSMDMssgEndC(int, int, byte *) ALIAS(_TDSMDMssgEnd);
int _TDSMDMssgFindC(int, int, const byte *, int, int, char *) ALIAS(_TDSMDMssgFind);
int _TDSMDMssgExitC(int, int, const byte *) ALIAS(_TDSMDMssgExit);
int _TDSMDMssgNextC(int, int, const byte *, const char *, int, byte *) ALIAS(_TDSMDMssgNext);
int _TDSMDMssgAutoResC(int, int, const byte *, byte *, int, int, char *, char *, int *) ALIAS(_TDSMDMssgAutoRes);
/* SMMssg and TSMssg: the same functions. */
int _TDSSMMssgInitialize(int, int, const char *) ALIAS(_TDSMDMssgInitialize);
int _TDSSMMssgTerminate(int, int) ALIAS(_TDSMDMssgTerminate);
int _TDSSMMssgTableDump(int, int, int) ALIAS(_TDSMDMssgTableDump);
int _TDSSMMssgInit(int, int, byte *, int, const char *) ALIAS(_TDSMDMssgInit);
int _TDSSMMssgBuild(int, int, byte *, const char *, int, const byte *) ALIAS(_TDSMDMssgBuild);
int _TDSSMMssgEnd(int, int, byte *) ALIAS(_TDSMDMssgEnd);
int _TDSSMMssgFind(int, int, const byte *, int, int, char *) ALIAS(_TDSMDMssgFind);
int _TDSSMMssgExit(int, int, const byte *) ALIAS(_TDSMDMssgExit);
int _TDSSMMssgNext(int, int, const byte *, const char *, int, byte *) ALIAS(_TDSMDMssgNext);
int _TDSSMMssgAutoRes(int, int, const byte *, byte *, int, int, char *, char *, int *) ALIAS(_TDSMDMssgAutoRes);
int _TDSTSMssgTableDump(int, int, int) ALIAS(_TDSMDMssgTableDump);
int _TDSTSMssgInit(int, int, byte *, int, const char *) ALIAS(_TDSMDMssgInit);
int _TDSTSMssgBuild(int, int, byte *, const char *, int, const byte *) ALIAS(_TDSMDMssgBuild);
int _TDSTSMssgEnd(int, int, byte *) ALIAS(_TDSMDMssgEnd);
int _TDSTSMssgFind(int, int, const byte *, int, int, char *) ALIAS(_TDSMDMssgFind);
int _TDSTSMssgExit(int, int, const byte *) ALIAS(_TDSMDMssgExit);
int _TDSTSMssgNext(int, int, const byte *, const char *, int, byte *) ALIAS(_TDSMDMssgNext);
int _TDSTSMssgAutoRes(int, int, const byte *, byte *, int, int, char *, char *, int *) ALIAS(_TDSMDMssgAutoRes);
