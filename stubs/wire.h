/*
 * Stand-in code, not the maker's: the wire format between the handheld-terminal stand-in
 * (terminal/terminal.c) and the request-handler stand-in (requesthandler/RequestHandler.c).
 * It is this stand-in's own format; see README.md beside this file.
 *
 * All integers are little-endian. A message is a frame: u32 length, then that many bytes.
 * The first byte of a frame is its kind.
 *   bytes   = u32 length, then that many bytes (a text is its bytes, without a NUL)
 *   record  = u16 count, then count x (u16 index, u8 operation, bytes value)
 *   options = bytes option0, bytes option1, bytes option2
 * terminal -> handler
 *   'Q' request : u16 code, u32 seq, then by code
 *         0x01-0x0B database : bytes database, bytes table, bytes sql, record key, record new,
 *                              bytes ht_filename, options
 *         0x14-0x15 file     : bytes path, bytes filename, i32 pos, u8 mode, i16 size, bytes data, options
 *         0x1E-0x1F transfer : bytes path, bytes filename, bytes ht_filename, options
 *         0x28      user     : u32 type, u8 attach, bytes path, bytes filename, bytes ht_filename, options
 *   'C' cancel          : u32 seq
 *   'A' acknowledgement : u32 seq
 *   'E' error           : u32 seq, i32 req_ID, i32 type, i32 place
 * handler -> terminal
 *   'S' response : u32 seq, u16 code, then by code
 *         database : i32 result, i32 ret, record
 *         file     : i32 result, bytes data, i32 ret, i32 pos, i32 size
 *         transfer : i32 result, i32 size
 *         user     : i32 result, u8 procId
 */
#ifndef WIRE_H
#define WIRE_H

#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>

enum { GROUP_NONE, GROUP_DB, GROUP_FILE, GROUP_TRNC, GROUP_USER };

static int wire_group(int code)
{
	if (code >= 0x01 && code <= 0x0B) return GROUP_DB;
	if (code == 0x14 || code == 0x15) return GROUP_FILE;
	if (code == 0x1E || code == 0x1F) return GROUP_TRNC;
	if (code == 0x28) return GROUP_USER;
	return GROUP_NONE;
}

/* a growing output buffer */
typedef struct { unsigned char *p; size_t len, cap; } WBUF;

static void wb_put(WBUF *b, const void *src, size_t n)
{
	if (b->len + n > b->cap) {
		b->cap = (b->len + n) * 2 + 64;
		b->p = realloc(b->p, b->cap);
	}
	if (n) memcpy(b->p + b->len, src, n);
	b->len += n;
}
static void wb_u8(WBUF *b, uint8_t v) { wb_put(b, &v, 1); }
static void wb_u16(WBUF *b, uint16_t v) { unsigned char c[2] = { v, v >> 8 }; wb_put(b, c, 2); }
static void wb_u32(WBUF *b, uint32_t v) { unsigned char c[4] = { v, v >> 8, v >> 16, v >> 24 }; wb_put(b, c, 4); }
static void wb_bytes(WBUF *b, const void *src, uint32_t n) { wb_u32(b, n); wb_put(b, src, n); }

/* a reader over a received frame; ok turns 0 when the frame is shorter than its fields */
typedef struct { const unsigned char *p, *end; int ok; } RBUF;

static const unsigned char *rb_take(RBUF *r, size_t n)
{
	const unsigned char *at = r->p;
	if (!r->ok || (size_t)(r->end - r->p) < n) { r->ok = 0; return NULL; }
	r->p += n;
	return at;
}
static uint8_t rb_u8(RBUF *r) { const unsigned char *c = rb_take(r, 1); return c ? c[0] : 0; }
static uint16_t rb_u16(RBUF *r) { const unsigned char *c = rb_take(r, 2); return c ? (uint16_t)(c[0] | c[1] << 8) : 0; }
static uint32_t rb_u32(RBUF *r)
{
	const unsigned char *c = rb_take(r, 4);
	return c ? (uint32_t)c[0] | (uint32_t)c[1] << 8 | (uint32_t)c[2] << 16 | (uint32_t)c[3] << 24 : 0;
}
static const unsigned char *rb_bytes(RBUF *r, uint32_t *n) { *n = rb_u32(r); return rb_take(r, *n); }

/* sends a whole frame; 0 on success */
static int wire_send(int fd, const WBUF *b)
{
	WBUF f = { 0 };
	size_t done = 0;
	wb_u32(&f, (uint32_t)b->len);
	wb_put(&f, b->p, b->len);
	while (done < f.len) {
		ssize_t n = send(fd, f.p + done, f.len - done, MSG_NOSIGNAL);
		if (n <= 0) break;
		done += (size_t)n;
	}
	free(f.p);
	return done == f.len ? 0 : -1;
}

/* receives a whole frame into a new buffer; NULL on close or error */
static unsigned char *wire_recv(int fd, uint32_t *len)
{
	unsigned char h[4], *p;
	if (recv(fd, h, 4, MSG_WAITALL) != 4) return NULL;
	*len = (uint32_t)h[0] | (uint32_t)h[1] << 8 | (uint32_t)h[2] << 16 | (uint32_t)h[3] << 24;
	if (*len == 0 || *len > 64 * 1024 * 1024) return NULL;
	p = malloc(*len);
	if (recv(fd, p, *len, MSG_WAITALL) != (ssize_t)*len) { free(p); return NULL; }
	return p;
}

#endif
