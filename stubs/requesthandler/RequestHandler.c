/*
 * Stand-in for the native request handler (RequestHandler.dll), built as libRequestHandler.so.
 * It is not the maker's handler: it serves the handheld-terminal stand-in (../terminal) over TCP
 * on 127.0.0.1 at the data and file ports, and hands each request to the library through its
 * callback, in the library's struct layout (64-bit, 4-byte packing). Wire format: ../wire.h.
 * Only the entry points that ReqHandlerProxy declares.
 */
#include <stdio.h>
#include <pthread.h>
#include <poll.h>
#include <unistd.h>
#include <errno.h>
#include <netinet/in.h>
#include <arpa/inet.h>
#include "../wire.h"

#define MAX_TERM	64
#define MAX_CONN	128

enum {
	REQID_RESULT_PAIR = 0x64, REQID_ERR = 0x65, REQID_CANCEL = 0x66,
	SYSTEM_INIT_SUCCEEDED = 0xC8, SYSTEM_INIT_FAILED = 0xC9, SYSTEM_QUIT_SUCCEED = 0xCA
};

#pragma pack(push, 4)
typedef struct { int32_t length; unsigned char *data; } VARIABLE_DATA;
typedef struct { uint16_t index; uint8_t operation, dmy; VARIABLE_DATA data; } HRCL_FIELD;
typedef struct { VARIABLE_DATA data; } HRCL_RECORD;
typedef struct { char pc_path[127], dmy1, pc_filename[127], dmy2, ht_filename[36]; } HRCL_A_FILE;
typedef struct {
	char database[127], dmy1, table[127], dmy2;
	VARIABLE_DATA sql;
	HRCL_RECORD keydata, newdata;
	char ht_filename[36];
	VARIABLE_DATA option[3];
} REQ_DB_ACCESS;
typedef struct {
	char pc_path[127], dmy1, pc_filename[127], dmy2;
	int32_t pos;
	uint8_t mode, dmy3;
	int16_t size;
	VARIABLE_DATA data, option[3];
} REQ_FILE_ACCESS;
typedef struct { HRCL_A_FILE att_file; VARIABLE_DATA option[3]; } REQ_FILE_TRNC;
typedef struct { uint32_t type; uint8_t attach, dmy[3]; HRCL_A_FILE a_file; VARIABLE_DATA option[3]; } REQ_USER;
typedef struct { int32_t req_ID, type, place; } RES_ERR;
typedef struct { int32_t result; HRCL_RECORD rcl; int32_t ret; } RES_DB_DATA;
typedef struct { int32_t result; VARIABLE_DATA data; int32_t ret, pos, size; } RES_FILE_ACCESS;
typedef struct { int32_t result, size; } RES_FILE_TRNC;
typedef struct { int32_t result; uint8_t procId; } RES_USER;
#pragma pack(pop)

typedef int (*ReqHandlerCallback)(void *lpVoid, int wParam, unsigned int lParam);

/* a terminal, by its IP: index 1..MAX_TERM */
typedef struct {
	int used;
	unsigned char ip[4];
	int fd;				/* connection of its current request, -1 when none */
	uint32_t seq;		/* sequence number of its current request, 0 when cancelled */
	int code;
	unsigned char *req;	/* the current request's frame */
	uint32_t reqlen;
	RES_ERR err;
	uint32_t errseq;
} TERM;

static TERM terms[MAX_TERM + 1];
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static pthread_t thread;
static int running, listeners[2] = { -1, -1 }, wake[2] = { -1, -1 };
static ReqHandlerCallback callback;
static void *cbarg;

static TERM *term_at(int index)
{
	return (index >= 1 && index <= MAX_TERM && terms[index].used) ? &terms[index] : NULL;
}

/* the index of the terminal with this IP; a new one gets the first free index */
static int term_for(const unsigned char ip[4])
{
	int i, free_at = 0;
	for (i = 1; i <= MAX_TERM; i++) {
		if (terms[i].used && memcmp(terms[i].ip, ip, 4) == 0) return i;
		if (!terms[i].used && !free_at) free_at = i;
	}
	if (free_at) {
		memset(&terms[free_at], 0, sizeof(TERM));
		terms[free_at].used = 1;
		terms[free_at].fd = -1;
		memcpy(terms[free_at].ip, ip, 4);
	}
	return free_at;
}

static void notify(int index, int code, uint32_t seq)
{
	if (callback) callback(cbarg, index << 16 | code, seq);
}

static void handle(int fd, const unsigned char ip[4], unsigned char *msg, uint32_t len)
{
	RBUF r = { msg + 1, msg + len, 1 };
	int index, code = 0;
	uint32_t seq;

	pthread_mutex_lock(&lock);
	index = term_for(ip);
	if (!index) { pthread_mutex_unlock(&lock); free(msg); return; }
	TERM *t = &terms[index];
	switch (msg[0]) {
	case 'Q':
		code = rb_u16(&r);
		seq = rb_u32(&r);
		free(t->req);
		t->req = msg;
		t->reqlen = len;
		t->fd = fd;
		t->seq = seq;
		t->code = code;
		msg = NULL;
		break;
	case 'C':
		seq = rb_u32(&r);
		if (t->seq == seq) t->seq = 0;
		code = REQID_CANCEL;
		break;
	case 'A':
		seq = rb_u32(&r);
		code = REQID_RESULT_PAIR;
		break;
	case 'E':
		seq = rb_u32(&r);
		t->errseq = seq;
		t->err.req_ID = (int32_t)rb_u32(&r);
		t->err.type = (int32_t)rb_u32(&r);
		t->err.place = (int32_t)rb_u32(&r);
		code = REQID_ERR;
		break;
	}
	pthread_mutex_unlock(&lock);
	free(msg);
	if (code && r.ok) notify(index, code, seq);
}

static void *serve(void *arg)
{
	struct { int fd; unsigned char ip[4]; } conns[MAX_CONN];
	int nconn = 0, i;
	(void)arg;

	while (running) {
		struct pollfd p[3 + MAX_CONN];
		int n = 0;
		p[n].fd = wake[0]; p[n++].events = POLLIN;
		for (i = 0; i < 2; i++) if (listeners[i] >= 0) { p[n].fd = listeners[i]; p[n++].events = POLLIN; }
		for (i = 0; i < nconn; i++) { p[n].fd = conns[i].fd; p[n++].events = POLLIN; }
		if (poll(p, n, -1) < 0) continue;
		if (p[0].revents) break;
		for (i = 1; i < n; i++) {
			if (!p[i].revents) continue;
			if (p[i].fd == listeners[0] || p[i].fd == listeners[1]) {
				struct sockaddr_in a;
				socklen_t al = sizeof(a);
				int c = accept(p[i].fd, (struct sockaddr *)&a, &al);
				if (c < 0) continue;
				if (nconn == MAX_CONN) { close(c); continue; }
				conns[nconn].fd = c;
				memcpy(conns[nconn++].ip, &a.sin_addr.s_addr, 4);
			} else {
				int k;
				uint32_t len;
				unsigned char *msg;
				for (k = 0; k < nconn && conns[k].fd != p[i].fd; k++) ;
				if (k == nconn) continue;
				msg = wire_recv(conns[k].fd, &len);
				if (msg) { handle(conns[k].fd, conns[k].ip, msg, len); continue; }
				pthread_mutex_lock(&lock);
				for (int t = 1; t <= MAX_TERM; t++) if (terms[t].fd == conns[k].fd) terms[t].fd = -1;
				close(conns[k].fd);
				pthread_mutex_unlock(&lock);
				conns[k] = conns[--nconn];
			}
		}
	}

	pthread_mutex_lock(&lock);
	for (i = 0; i < nconn; i++) close(conns[i].fd);
	for (i = 1; i <= MAX_TERM; i++) { terms[i].fd = -1; terms[i].seq = 0; }
	pthread_mutex_unlock(&lock);
	notify(0, SYSTEM_QUIT_SUCCEED, 0);
	return NULL;
}

static int listen_on(unsigned short port)
{
	struct sockaddr_in a = { 0 };
	int one = 1, fd = socket(AF_INET, SOCK_STREAM, 0);
	a.sin_family = AF_INET;
	a.sin_port = htons(port);
	a.sin_addr.s_addr = htonl(INADDR_LOOPBACK);
	setsockopt(fd, SOL_SOCKET, SO_REUSEADDR, &one, sizeof(one));
	if (bind(fd, (struct sockaddr *)&a, sizeof(a)) < 0 || listen(fd, 16) < 0) {
		close(fd);
		return -1;
	}
	return fd;
}

static void close_all(void)
{
	for (int i = 0; i < 2; i++) if (listeners[i] >= 0) { close(listeners[i]); listeners[i] = -1; }
	for (int i = 0; i < 2; i++) if (wake[i] >= 0) { close(wake[i]); wake[i] = -1; }
}

int btrqInitEx(int lpVoid, ReqHandlerCallback lpFunc, unsigned short uDataPort, unsigned short uBroadCastPort,
	unsigned short uSysPort, unsigned short uFilePort)
{
	int error = 0;
	(void)uBroadCastPort; (void)uSysPort;
	if (running) return EALREADY;
	callback = lpFunc;
	cbarg = (void *)(intptr_t)lpVoid;
	listeners[0] = listen_on(uDataPort);
	if (listeners[0] < 0) error = errno;
	if (!error && uFilePort && uFilePort != uDataPort) {
		listeners[1] = listen_on(uFilePort);
		if (listeners[1] < 0) error = errno;
	}
	if (!error && pipe(wake) < 0) error = errno;
	if (!error) {
		running = 1;
		if ((error = pthread_create(&thread, NULL, serve, NULL)) != 0) running = 0;
	}
	if (error) {
		close_all();
		notify(0, SYSTEM_INIT_FAILED, 0);
		return error;
	}
	notify(0, SYSTEM_INIT_SUCCEEDED, 0);
	return 0;
}

void btrqQuit(void)
{
	if (!running) return;
	running = 0;
	if (write(wake[1], "q", 1) < 0) { }
	pthread_join(thread, NULL);
	close_all();
}

int btrqGetReqAttr(int index, int kind, void *p)
{
	int rc = 0;
	pthread_mutex_lock(&lock);
	TERM *t = term_at(index);
	if (!t) rc = -1;
	else if (kind == 1) memcpy(p, t->ip, 4);
	else if (kind == 5) memcpy(p, &t->seq, 4);
	else rc = -1;
	pthread_mutex_unlock(&lock);
	return rc;
}

int btrqSetReqAttr(int index, int kind, int nVal)
{
	int rc = -1;
	pthread_mutex_lock(&lock);
	TERM *t = term_at(index);
	if (t && kind == 5) { t->seq = (uint32_t)nVal; rc = 0; }
	pthread_mutex_unlock(&lock);
	return rc;
}

/* the request's variable data goes behind its struct in the caller's buffer */
typedef struct { unsigned char *base; size_t used, cap; int ok; } OUT;

static unsigned char *out_take(OUT *o, size_t n)
{
	size_t at = (o->used + 7) & ~(size_t)7;
	if (at + n > o->cap) { o->ok = 0; return NULL; }
	o->used = at + n;
	return o->base + at;
}

static void put_var(OUT *o, RBUF *r, VARIABLE_DATA *v)
{
	uint32_t n;
	const unsigned char *src = rb_bytes(r, &n);
	v->data = src ? out_take(o, n) : NULL;
	v->length = v->data ? (int32_t)n : 0;
	if (v->data) memcpy(v->data, src, n);
}

static void put_text(RBUF *r, char *dst, size_t cap)
{
	uint32_t n;
	const unsigned char *src = rb_bytes(r, &n);
	if (!src) return;
	if (n > cap - 1) n = (uint32_t)cap - 1;
	memcpy(dst, src, n);
	dst[n] = 0;
}

static void put_record(OUT *o, RBUF *r, HRCL_RECORD *rec)
{
	uint16_t count = rb_u16(r);
	HRCL_FIELD *f = (HRCL_FIELD *)out_take(o, count * sizeof(HRCL_FIELD));
	if (!f) return;
	memset(f, 0, count * sizeof(HRCL_FIELD));
	rec->data.length = (int32_t)(count * sizeof(HRCL_FIELD));
	rec->data.data = (unsigned char *)f;
	for (int i = 0; i < count; i++) {
		f[i].index = rb_u16(r);
		f[i].operation = rb_u8(r);
		put_var(o, r, &f[i].data);
	}
}

static void put_file(RBUF *r, HRCL_A_FILE *f)
{
	put_text(r, f->pc_path, sizeof(f->pc_path));
	put_text(r, f->pc_filename, sizeof(f->pc_filename));
	put_text(r, f->ht_filename, sizeof(f->ht_filename));
}

int btrqGetRequest(int lReqId, int index, int nSize, void *lpData, void *pSeqNum)
{
	OUT o = { lpData, 0, (size_t)nSize, 1 };
	RBUF r;
	VARIABLE_DATA *opt = NULL;
	int group;

	pthread_mutex_lock(&lock);
	TERM *t = term_at(index);
	if (!t || (lReqId != REQID_ERR && !t->req)) { pthread_mutex_unlock(&lock); return -1; }
	if (lReqId == REQID_ERR) {
		memcpy(pSeqNum, &t->errseq, 4);
		if (out_take(&o, sizeof(RES_ERR))) memcpy(lpData, &t->err, sizeof(RES_ERR));
		pthread_mutex_unlock(&lock);
		return o.ok ? 0 : -1;
	}
	memcpy(pSeqNum, &t->seq, 4);
	r.p = t->req + 7;
	r.end = t->req + t->reqlen;
	r.ok = 1;
	group = wire_group(t->code);
	if (group == GROUP_DB) {
		REQ_DB_ACCESS *q = (REQ_DB_ACCESS *)out_take(&o, sizeof(*q));
		if (q) {
			memset(q, 0, sizeof(*q));
			put_text(&r, q->database, sizeof(q->database));
			put_text(&r, q->table, sizeof(q->table));
			put_var(&o, &r, &q->sql);
			put_record(&o, &r, &q->keydata);
			put_record(&o, &r, &q->newdata);
			put_text(&r, q->ht_filename, sizeof(q->ht_filename));
			opt = q->option;
		}
	} else if (group == GROUP_FILE) {
		REQ_FILE_ACCESS *q = (REQ_FILE_ACCESS *)out_take(&o, sizeof(*q));
		if (q) {
			memset(q, 0, sizeof(*q));
			put_text(&r, q->pc_path, sizeof(q->pc_path));
			put_text(&r, q->pc_filename, sizeof(q->pc_filename));
			q->pos = (int32_t)rb_u32(&r);
			q->mode = rb_u8(&r);
			q->size = (int16_t)rb_u16(&r);
			put_var(&o, &r, &q->data);
			opt = q->option;
		}
	} else if (group == GROUP_TRNC) {
		REQ_FILE_TRNC *q = (REQ_FILE_TRNC *)out_take(&o, sizeof(*q));
		if (q) {
			memset(q, 0, sizeof(*q));
			put_file(&r, &q->att_file);
			opt = q->option;
		}
	} else if (group == GROUP_USER) {
		REQ_USER *q = (REQ_USER *)out_take(&o, sizeof(*q));
		if (q) {
			memset(q, 0, sizeof(*q));
			q->type = rb_u32(&r);
			q->attach = rb_u8(&r);
			put_file(&r, &q->a_file);
			opt = q->option;
		}
	}
	for (int i = 0; opt && i < 3; i++) put_var(&o, &r, &opt[i]);
	pthread_mutex_unlock(&lock);
	return (group != GROUP_NONE && o.ok && r.ok) ? 0 : -1;
}

/* the library's four overloads each pass their response struct by reference */
int btrqSendResponse(int index, int seqno, int nSize, const void *lpData)
{
	WBUF b = { 0 };
	int rc = -1, group;

	pthread_mutex_lock(&lock);
	TERM *t = term_at(index);
	if (!t || t->fd < 0) { pthread_mutex_unlock(&lock); return -1; }
	group = wire_group(t->code);
	wb_u8(&b, 'S');
	wb_u32(&b, (uint32_t)seqno);
	wb_u16(&b, (uint16_t)t->code);
	if (group == GROUP_DB && nSize >= (int)sizeof(RES_DB_DATA)) {
		const RES_DB_DATA *d = lpData;
		const HRCL_FIELD *f = (const HRCL_FIELD *)d->rcl.data.data;
		int count = f ? d->rcl.data.length / (int)sizeof(HRCL_FIELD) : 0;
		wb_u32(&b, (uint32_t)d->result);
		wb_u32(&b, (uint32_t)d->ret);
		wb_u16(&b, (uint16_t)count);
		for (int i = 0; i < count; i++) {
			wb_u16(&b, f[i].index);
			wb_u8(&b, f[i].operation);
			wb_bytes(&b, f[i].data.data, f[i].data.data ? (uint32_t)f[i].data.length : 0);
		}
		rc = 0;
	} else if (group == GROUP_FILE && nSize >= (int)sizeof(RES_FILE_ACCESS)) {
		const RES_FILE_ACCESS *d = lpData;
		wb_u32(&b, (uint32_t)d->result);
		wb_bytes(&b, d->data.data, d->data.data ? (uint32_t)d->data.length : 0);
		wb_u32(&b, (uint32_t)d->ret);
		wb_u32(&b, (uint32_t)d->pos);
		wb_u32(&b, (uint32_t)d->size);
		rc = 0;
	} else if (group == GROUP_TRNC && nSize >= (int)sizeof(RES_FILE_TRNC)) {
		const RES_FILE_TRNC *d = lpData;
		wb_u32(&b, (uint32_t)d->result);
		wb_u32(&b, (uint32_t)d->size);
		rc = 0;
	} else if (group == GROUP_USER && nSize >= (int)sizeof(RES_USER)) {
		const RES_USER *d = lpData;
		wb_u32(&b, (uint32_t)d->result);
		wb_u8(&b, d->procId);
		rc = 0;
	}
	if (rc == 0) rc = wire_send(t->fd, &b);
	pthread_mutex_unlock(&lock);
	free(b.p);
	return rc;
}

/* the terminal table: a line "index a.b.c.d" for each terminal */
int btrqWriteTermInfoFile(const char *filename)
{
	FILE *fp = fopen(filename, "w");
	if (!fp) return -1;
	pthread_mutex_lock(&lock);
	for (int i = 1; i <= MAX_TERM; i++)
		if (terms[i].used)
			fprintf(fp, "%d %u.%u.%u.%u\n", i, terms[i].ip[0], terms[i].ip[1], terms[i].ip[2], terms[i].ip[3]);
	pthread_mutex_unlock(&lock);
	return fclose(fp) == 0 ? 0 : -1;
}

int btrqReadTermInfoFile(const char *filename)
{
	unsigned int a, b, c, d;
	int index, rc = 0;
	FILE *fp = fopen(filename, "r");
	if (!fp) return -1;
	pthread_mutex_lock(&lock);
	while (fscanf(fp, "%d %u.%u.%u.%u", &index, &a, &b, &c, &d) == 5) {
		if (index < 1 || index > MAX_TERM || a > 255 || b > 255 || c > 255 || d > 255) { rc = -1; break; }
		if (!terms[index].used) { memset(&terms[index], 0, sizeof(TERM)); terms[index].fd = -1; }
		terms[index].used = 1;
		terms[index].ip[0] = a; terms[index].ip[1] = b; terms[index].ip[2] = c; terms[index].ip[3] = d;
	}
	if (!feof(fp)) rc = -1;
	pthread_mutex_unlock(&lock);
	fclose(fp);
	return rc;
}
