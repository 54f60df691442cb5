/*
 * Stand-in for a handheld terminal: sends one request, or one notice, to the request-handler
 * stand-in (../requesthandler) and prints every field of the response. It does nothing else.
 * Wire format: ../wire.h.
 *
 * terminal [-H host] [-p port] [-b local address] [-s seq] [-t seconds] [-a] REQUEST [field=value ...]
 *   REQUEST: select count selectinto update insert delete init fin fetchf fetchb sql read write
 *            send recv user, or a request code; or the notices cancel, ack, error (for -s seq)
 *   fields : db= table= sql= key=INDEX[@OP]:VALUE new=INDEX[@OP]:VALUE (both repeatable) ht=
 *            opt0= opt1= opt2= path= name= pos= mode= size= data= type= attach= id= place=
 *   -a     : acknowledges the response
 */
#include <stdio.h>
#include <unistd.h>
#include <poll.h>
#include <netinet/in.h>
#include <arpa/inet.h>
#include "../wire.h"

static const char *names[] = { "select", "count", "selectinto", "update", "insert", "delete", "init", "fin",
	"fetchf", "fetchb", "sql" };

static const char *field(int argc, char **argv, const char *name, const char *def)
{
	size_t n = strlen(name);
	for (int i = 0; i < argc; i++)
		if (strncmp(argv[i], name, n) == 0 && argv[i][n] == '=') return argv[i] + n + 1;
	return def;
}

static long number(int argc, char **argv, const char *name)
{
	return strtol(field(argc, argv, name, "0"), NULL, 0);
}

static void text(WBUF *b, int argc, char **argv, const char *name)
{
	const char *v = field(argc, argv, name, "");
	wb_bytes(b, v, (uint32_t)strlen(v));
}

/* every key= or new= field: INDEX[@OP]:VALUE */
static void record(WBUF *b, int argc, char **argv, const char *name)
{
	size_t n = strlen(name);
	uint16_t count = 0;
	for (int i = 0; i < argc; i++) if (strncmp(argv[i], name, n) == 0 && argv[i][n] == '=') count++;
	wb_u16(b, count);
	for (int i = 0; i < argc; i++) {
		if (strncmp(argv[i], name, n) != 0 || argv[i][n] != '=') continue;
		char *p = argv[i] + n + 1, *value = strchr(p, ':');
		long op = 0, index = strtol(p, &p, 0);
		if (*p == '@') op = strtol(p + 1, NULL, 0);
		value = value ? value + 1 : "";
		wb_u16(b, (uint16_t)index);
		wb_u8(b, (uint8_t)op);
		wb_bytes(b, value, (uint32_t)strlen(value));
	}
}

static void print_bytes(const char *name, const unsigned char *p, uint32_t n)
{
	printf("%s", name);
	for (uint32_t i = 0; p && i < n; i++)
		if (p[i] >= 0x20 && p[i] < 0x7F && p[i] != '\\') putchar(p[i]); else printf("\\x%02X", p[i]);
	putchar('\n');
}

static void print_response(const unsigned char *msg, uint32_t len)
{
	RBUF r = { msg + 1, msg + len, 1 };
	uint32_t n, seq = rb_u32(&r);
	int code = rb_u16(&r);
	const unsigned char *p;

	printf("seq=%u\ncode=%d\nresult=%d\n", seq, code, (int32_t)rb_u32(&r));
	switch (wire_group(code)) {
	case GROUP_DB:
		printf("ret=%d\n", (int32_t)rb_u32(&r));
		for (int count = rb_u16(&r), i = 0; i < count && r.ok; i++) {
			char name[32];
			int index = rb_u16(&r), op = rb_u8(&r);
			snprintf(name, sizeof(name), "field=%d@%d:", index, op);
			p = rb_bytes(&r, &n);
			print_bytes(name, p, n);
		}
		break;
	case GROUP_FILE:
		p = rb_bytes(&r, &n);
		print_bytes("data=", p, n);
		printf("ret=%d\n", (int32_t)rb_u32(&r));
		printf("pos=%d\n", (int32_t)rb_u32(&r));
		printf("size=%d\n", (int32_t)rb_u32(&r));
		break;
	case GROUP_TRNC:
		printf("size=%d\n", (int32_t)rb_u32(&r));
		break;
	case GROUP_USER:
		printf("procid=%d\n", rb_u8(&r));
		break;
	}
	if (!r.ok) printf("short response\n");
}

int main(int argc, char **argv)
{
	const char *host = "127.0.0.1", *local = NULL, *req;
	int port = 65000, timeout = 30, ack = 0, opt, fd, code = 0;
	uint32_t seq = (uint32_t)getpid();
	struct sockaddr_in a = { 0 };
	WBUF b = { 0 };

	while ((opt = getopt(argc, argv, "H:p:b:s:t:a")) != -1) {
		switch (opt) {
		case 'H': host = optarg; break;
		case 'p': port = atoi(optarg); break;
		case 'b': local = optarg; break;
		case 's': seq = (uint32_t)strtoul(optarg, NULL, 0); break;
		case 't': timeout = atoi(optarg); break;
		case 'a': ack = 1; break;
		default: fprintf(stderr, "usage: see the top of terminal.c or stubs/README.md\n"); return 1;
		}
	}
	if (optind >= argc) { fprintf(stderr, "no request given\n"); return 1; }
	req = argv[optind];
	argc -= optind + 1;
	argv += optind + 1;

	if (strcmp(req, "cancel") == 0 || strcmp(req, "ack") == 0) {
		wb_u8(&b, req[0] == 'c' ? 'C' : 'A');
		wb_u32(&b, seq);
	} else if (strcmp(req, "error") == 0) {
		wb_u8(&b, 'E');
		wb_u32(&b, seq);
		wb_u32(&b, (uint32_t)number(argc, argv, "id"));
		wb_u32(&b, (uint32_t)number(argc, argv, "type"));
		wb_u32(&b, (uint32_t)number(argc, argv, "place"));
	} else {
		for (int i = 0; i < 11; i++) if (strcmp(req, names[i]) == 0) code = i + 1;
		if (!code) code = strcmp(req, "read") == 0 ? 0x14 : strcmp(req, "write") == 0 ? 0x15 :
			strcmp(req, "send") == 0 ? 0x1E : strcmp(req, "recv") == 0 ? 0x1F :
			strcmp(req, "user") == 0 ? 0x28 : (int)strtol(req, NULL, 0);
		wb_u8(&b, 'Q');
		wb_u16(&b, (uint16_t)code);
		wb_u32(&b, seq);
		switch (wire_group(code)) {
		case GROUP_DB:
			text(&b, argc, argv, "db");
			text(&b, argc, argv, "table");
			text(&b, argc, argv, "sql");
			record(&b, argc, argv, "key");
			record(&b, argc, argv, "new");
			text(&b, argc, argv, "ht");
			break;
		case GROUP_FILE: {
			const char *data = field(argc, argv, "data", "");
			text(&b, argc, argv, "path");
			text(&b, argc, argv, "name");
			wb_u32(&b, (uint32_t)number(argc, argv, "pos"));
			wb_u8(&b, (uint8_t)number(argc, argv, "mode"));
			wb_u16(&b, (uint16_t)strtol(field(argc, argv, "size", ""), NULL, 0) ?: (uint16_t)strlen(data));
			wb_bytes(&b, data, (uint32_t)strlen(data));
			break;
		}
		case GROUP_USER:
			wb_u32(&b, (uint32_t)number(argc, argv, "type"));
			wb_u8(&b, (uint8_t)number(argc, argv, "attach"));
			/* fall through */
		case GROUP_TRNC:
			text(&b, argc, argv, "path");
			text(&b, argc, argv, "name");
			text(&b, argc, argv, "ht");
			break;
		}
		text(&b, argc, argv, "opt0");
		text(&b, argc, argv, "opt1");
		text(&b, argc, argv, "opt2");
	}

	fd = socket(AF_INET, SOCK_STREAM, 0);
	if (local) {
		struct sockaddr_in l = { 0 };
		l.sin_family = AF_INET;
		inet_pton(AF_INET, local, &l.sin_addr);
		if (bind(fd, (struct sockaddr *)&l, sizeof(l)) < 0) { perror("bind"); return 1; }
	}
	a.sin_family = AF_INET;
	a.sin_port = htons((uint16_t)port);
	inet_pton(AF_INET, host, &a.sin_addr);
	if (connect(fd, (struct sockaddr *)&a, sizeof(a)) < 0) { perror("connect"); return 1; }
	if (wire_send(fd, &b) != 0) { perror("send"); return 1; }
	if (!code) { close(fd); return 0; }

	for (;;) {
		struct pollfd p = { fd, POLLIN, 0 };
		uint32_t len;
		unsigned char *msg;
		if (poll(&p, 1, timeout * 1000) <= 0) { printf("no response\n"); return 2; }
		msg = wire_recv(fd, &len);
		if (!msg) { printf("no response\n"); return 2; }
		if (msg[0] == 'S' && len >= 5 && (msg[1] | msg[2] << 8 | msg[3] << 16 | (uint32_t)msg[4] << 24) == seq) {
			print_response(msg, len);
			fflush(stdout);
			free(msg);
			break;
		}
		free(msg);
	}
	if (ack) {
		b.len = 0;
		wb_u8(&b, 'A');
		wb_u32(&b, seq);
		wire_send(fd, &b);
	}
	close(fd);
	return 0;
}
