/*
 * Stand-in for dshdr2.dll, the HSMS driver: HSMS (SEMI E37) over TCP, one port and one device,
 * settings read from comm.def (side, ip, port, device, t3). A thread of its own does the socket
 * work; callers (UI thread, poll thread) meet it under one lock.
 */
#include <errno.h>
#include <fcntl.h>
#include <poll.h>
#include <pthread.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <unistd.h>
#include <arpa/inet.h>
#include <netinet/in.h>
#include <netinet/tcp.h>
#include <sys/socket.h>

/* DSHMSG.cs; txtc keeps the buffer size for D_PutItem */
typedef struct {
	int stream, function, wbit, length;
	unsigned char *buffer;
	int error, next, txtp, txtc, work1, work2;
} DSHMSG;

/* return codes of HSMS.cs */
#define EI_NORMAL		0
#define EI_POLL_TRUE		1
#define EI_ERROR		-1
#define EI_DVR_NOT_OPENED	-2
#define EI_DVR_ALREADY_OPENED	-3
#define EI_DEVICE_UNDEFINED	-6
#define EI_PORT_NOT_OPENED	-7
#define EI_PORT_ALREADY_OPENED	-8
#define EI_POLL_FALSE		-10
#define EI_SEND_FAIL		-11
#define EI_TRID_NOT_FOUND	-13
#define EI_TR_TIMEOUT		-14
#define EI_TYPE_ERR		-17
#define EI_MSG_SIZE_ERR		-21

#define T5_MS	2000		/* active side: wait before connecting again */
#define T6_MS	5000		/* active side: wait for Select.rsp */
#define MAX_MSG	(16 << 20)

/* SType of control messages */
#define SELECT_REQ	1
#define SELECT_RSP	2
#define LINKTEST_REQ	5
#define LINKTEST_RSP	6
#define SEPARATE_REQ	9

/* One frame to write, one poll event (a message or a failed request), or one request waiting for its reply. */
typedef struct node {
	struct node *next;
	int ret, s, f, w, trid;
	long long due;		/* T3 deadline */
	int len, off;		/* bytes in data, bytes written */
	unsigned char *data;
} node;

static pthread_mutex_t mtx = PTHREAD_MUTEX_INITIALIZER;
static pthread_t thr;
static int opened, port_started, stopping;
static int passive, port = 5000, device = 1, t3 = 45;
static char ip[64] = "127.0.0.1";
static int lfd = -1, cfd = -1, wake[2] = {-1, -1};
static int connecting, selected;
static long long select_due, retry_at;
static unsigned sysno;
static node *outq, *pending, *inbox, *cur;
static unsigned char *rx;
static int rxlen, rxcap;

static long long now_ms(void)
{
	struct timespec ts;

	clock_gettime(CLOCK_MONOTONIC, &ts);
	return ts.tv_sec * 1000LL + ts.tv_nsec / 1000000;
}

static void append(node **q, node *n)
{
	n->next = NULL;
	while (*q)
		q = &(*q)->next;
	*q = n;
}

static void free_node(node *n)
{
	if (n) {
		free(n->data);
		free(n);
	}
}

static node *take(node **q, int trid)
{
	node *n;

	for (; *q; q = &(*q)->next)
		if ((*q)->trid == trid) {
			n = *q;
			*q = n->next;
			return n;
		}
	return NULL;
}

static void free_list(node **q)
{
	node *n;

	while ((n = *q)) {
		*q = n->next;
		free_node(n);
	}
}

static int next_trid(void)
{
	sysno = sysno % 0x7fffffff + 1;
	return (int)sysno;
}

static void put32(unsigned char *p, unsigned v)
{
	p[0] = v >> 24;
	p[1] = v >> 16;
	p[2] = v >> 8;
	p[3] = v;
}

static unsigned get32(const unsigned char *p)
{
	return (unsigned)p[0] << 24 | p[1] << 16 | p[2] << 8 | p[3];
}

/* Queues a frame: length, 10-byte header, body. Caller holds mtx. */
static node *queue_frame(int sess, int b2, int b3, int stype, int sys, const unsigned char *body, int blen)
{
	node *n = calloc(1, sizeof *n);

	n->len = 14 + blen;
	n->data = malloc(n->len);
	put32(n->data, 10 + blen);
	n->data[4] = sess >> 8;
	n->data[5] = sess;
	n->data[6] = b2;
	n->data[7] = b3;
	n->data[8] = 0;
	n->data[9] = stype;
	put32(n->data + 10, sys);
	if (blen)
		memcpy(n->data + 14, body, blen);
	append(&outq, n);
	if (write(wake[1], "", 1) < 0) {
		/* pipe full: the thread is awake anyway */
	}
	return n;
}

/* Closes the connection: not selected; requests not yet written become -11 events. */
static void drop(void)
{
	node *n;

	close(cfd);
	cfd = -1;
	connecting = selected = 0;
	rxlen = 0;
	while ((n = outq)) {
		outq = n->next;
		if (n->ret) {
			free_node(take(&pending, n->trid));
			free(n->data);
			n->data = NULL;
			n->len = 0;
			append(&inbox, n);
		} else
			free_node(n);
	}
	retry_at = now_ms() + T5_MS;
}

static void on_connected(void)
{
	int one = 1;

	setsockopt(cfd, IPPROTO_TCP, TCP_NODELAY, &one, sizeof one);
	rxlen = 0;
	selected = 0;
	if (!passive) {
		queue_frame(0xffff, 0, 0, SELECT_REQ, next_trid(), NULL, 0);
		select_due = now_ms() + T6_MS;
	}
}

static void start_connect(void)
{
	struct sockaddr_in a;

	memset(&a, 0, sizeof a);
	a.sin_family = AF_INET;
	a.sin_port = htons(port);
	inet_pton(AF_INET, ip, &a.sin_addr);
	cfd = socket(AF_INET, SOCK_STREAM, 0);
	fcntl(cfd, F_SETFL, O_NONBLOCK);
	if (connect(cfd, (struct sockaddr *)&a, sizeof a) == 0)
		on_connected();
	else if (errno == EINPROGRESS)
		connecting = 1;
	else {
		close(cfd);
		cfd = -1;
		retry_at = now_ms() + T5_MS;
	}
}

static void handle_msg(const unsigned char *h, const unsigned char *body, int blen)
{
	int sys = (int)get32(h + 6);
	node *n;

	switch (h[5]) {
	case 0:		/* data message */
		n = calloc(1, sizeof *n);
		n->ret = EI_POLL_TRUE;
		n->s = h[2] & 0x7f;
		n->w = h[2] >> 7;
		n->f = h[3];
		n->trid = sys;
		n->len = blen;
		n->data = malloc(blen ? blen : 1);
		memcpy(n->data, body, blen);
		if (n->f % 2 == 0)	/* a reply ends its request's T3 */
			free_node(take(&pending, sys));
		append(&inbox, n);
		break;
	case SELECT_REQ:
		queue_frame(0xffff, 0, selected ? 1 : 0, SELECT_RSP, sys, NULL, 0);
		selected = 1;
		break;
	case SELECT_RSP:
		if (h[3] == 0)
			selected = 1;
		else
			drop();
		break;
	case LINKTEST_REQ:
		queue_frame(0xffff, 0, 0, LINKTEST_RSP, sys, NULL, 0);
		break;
	case SEPARATE_REQ:
		drop();
		break;
	}
}

/* Reads what the socket has and handles each whole message. */
static void do_read(void)
{
	int r, pos = 0;
	unsigned len;

	if (rxcap - rxlen < 65536) {
		rxcap = rxlen + 65536;
		rx = realloc(rx, rxcap);
	}
	r = recv(cfd, rx + rxlen, rxcap - rxlen, 0);
	if (r < 0 && (errno == EAGAIN || errno == EWOULDBLOCK || errno == EINTR))
		return;
	if (r <= 0) {
		drop();
		return;
	}
	rxlen += r;
	while (rxlen - pos >= 4) {
		len = get32(rx + pos);
		if (len < 10 || len > MAX_MSG) {
			drop();
			return;
		}
		if (rxlen - pos < 4 + (int)len)
			break;
		handle_msg(rx + pos + 4, rx + pos + 14, len - 10);
		if (cfd < 0)
			return;
		pos += 4 + len;
	}
	memmove(rx, rx + pos, rxlen - pos);
	rxlen -= pos;
}

static void do_write(void)
{
	node *n;
	int r;

	while ((n = outq)) {
		r = send(cfd, n->data + n->off, n->len - n->off, MSG_NOSIGNAL);
		if (r < 0) {
			if (errno != EAGAIN && errno != EWOULDBLOCK && errno != EINTR)
				drop();
			return;
		}
		n->off += r;
		if (n->off < n->len)
			return;
		outq = n->next;
		free_node(n);
	}
}

static void *io_thread(void *arg)
{
	struct pollfd pf[2];
	char junk[64];
	long long now, stop_due = 0;
	node **q, *n;
	int nfd, err;
	socklen_t el;

	(void)arg;
	pthread_mutex_lock(&mtx);
	for (;;) {
		now = now_ms();
		for (q = &pending; (n = *q);) {		/* T3 */
			if (n->due <= now) {
				*q = n->next;
				n->ret = EI_TR_TIMEOUT;
				append(&inbox, n);
			} else
				q = &n->next;
		}
		if (stopping) {
			if (!stop_due) {
				stop_due = now + 1000;
				if (selected)
					queue_frame(0xffff, 0, 0, SEPARATE_REQ, next_trid(), NULL, 0);
			}
			if (cfd < 0 || connecting || !outq || now >= stop_due)
				break;
		} else if (!passive) {
			if (cfd >= 0 && !connecting && !selected && now >= select_due)
				drop();		/* T6 */
			if (cfd < 0 && now >= retry_at)
				start_connect();
		}

		pf[0].fd = wake[0];
		pf[0].events = POLLIN;
		nfd = 1;
		if (cfd >= 0) {
			pf[1].fd = cfd;
			pf[1].events = connecting ? POLLOUT : POLLIN | (outq ? POLLOUT : 0);
			nfd = 2;
		} else if (passive && !stopping) {
			pf[1].fd = lfd;
			pf[1].events = POLLIN;
			nfd = 2;
		}
		pf[1].revents = 0;
		pthread_mutex_unlock(&mtx);
		poll(pf, nfd, 100);
		pthread_mutex_lock(&mtx);
		if (pf[0].revents)
			while (read(wake[0], junk, sizeof junk) > 0)
				;
		if (nfd < 2 || !pf[1].revents)
			continue;
		if (cfd < 0) {
			cfd = accept(lfd, NULL, NULL);
			if (cfd >= 0) {
				fcntl(cfd, F_SETFL, O_NONBLOCK);
				on_connected();
			}
		} else if (connecting) {
			err = 0;
			el = sizeof err;
			getsockopt(cfd, SOL_SOCKET, SO_ERROR, &err, &el);
			connecting = 0;
			if (err)
				drop();
			else
				on_connected();
		} else {
			if (pf[1].revents & (POLLIN | POLLERR | POLLHUP))
				do_read();
			if (cfd >= 0 && outq)
				do_write();
		}
	}
	if (cfd >= 0)
		close(cfd);
	cfd = -1;
	selected = connecting = 0;
	pthread_mutex_unlock(&mtx);
	return NULL;
}

int D_StartDriver(const char *file)
{
	FILE *fp;
	char line[256], *v;

	if (opened)
		return EI_DVR_ALREADY_OPENED;
	if (!file || !(fp = fopen(file, "r")))
		return EI_ERROR;
	while (fgets(line, sizeof line, fp)) {
		line[strcspn(line, "\r\n")] = 0;
		if (!(v = strchr(line, '=')))
			continue;
		*v++ = 0;
		if (!strcmp(line, "side"))
			passive = !strcmp(v, "passive");
		else if (!strcmp(line, "ip"))
			snprintf(ip, sizeof ip, "%s", v);
		else if (!strcmp(line, "port"))
			port = atoi(v);
		else if (!strcmp(line, "device"))
			device = atoi(v);
		else if (!strcmp(line, "t3"))
			t3 = atoi(v);
	}
	fclose(fp);
	opened = 1;
	return EI_NORMAL;
}

int D_StartPort(int ptno)
{
	struct sockaddr_in a;
	int one = 1;

	(void)ptno;
	if (!opened)
		return EI_DVR_NOT_OPENED;
	if (port_started)
		return EI_PORT_ALREADY_OPENED;
	if (passive) {
		memset(&a, 0, sizeof a);
		a.sin_family = AF_INET;
		a.sin_port = htons(port);
		inet_pton(AF_INET, ip, &a.sin_addr);
		lfd = socket(AF_INET, SOCK_STREAM, 0);
		setsockopt(lfd, SOL_SOCKET, SO_REUSEADDR, &one, sizeof one);
		if (bind(lfd, (struct sockaddr *)&a, sizeof a) < 0 || listen(lfd, 1) < 0) {
			close(lfd);
			lfd = -1;
			return EI_ERROR;
		}
	}
	if (pipe(wake) < 0)
		return EI_ERROR;
	fcntl(wake[0], F_SETFL, O_NONBLOCK);
	fcntl(wake[1], F_SETFL, O_NONBLOCK);
	stopping = 0;
	retry_at = 0;
	port_started = 1;
	pthread_create(&thr, NULL, io_thread, NULL);
	return EI_NORMAL;
}

int D_StartDevice(int dvno)
{
	if (!port_started)
		return EI_PORT_NOT_OPENED;
	return dvno == device ? EI_NORMAL : EI_DEVICE_UNDEFINED;
}

/* Sends Separate.req when selected, closes the connection and ends the thread. */
int D_StopDriver(void)
{
	pthread_mutex_lock(&mtx);
	if (!opened) {
		pthread_mutex_unlock(&mtx);
		return EI_DVR_NOT_OPENED;
	}
	if (port_started) {
		stopping = 1;
		if (write(wake[1], "", 1) < 0) {
			/* pipe full: the thread is awake anyway */
		}
		pthread_mutex_unlock(&mtx);
		pthread_join(thr, NULL);
		pthread_mutex_lock(&mtx);
		if (lfd >= 0)
			close(lfd);
		close(wake[0]);
		close(wake[1]);
		lfd = wake[0] = wake[1] = -1;
	}
	free_list(&outq);
	free_list(&pending);
	free_list(&inbox);
	free_node(cur);
	cur = NULL;
	free(rx);
	rx = NULL;
	rxlen = rxcap = 0;
	opened = port_started = stopping = 0;
	pthread_mutex_unlock(&mtx);
	return EI_NORMAL;
}

/* 0 once selected, else 1 */
int D_CheckReady(int dvno)
{
	int r;

	(void)dvno;
	pthread_mutex_lock(&mtx);
	r = selected ? EI_NORMAL : 1;
	pthread_mutex_unlock(&mtx);
	return r;
}

static node *send_data(DSHMSG *msg, int trid)
{
	return queue_frame(device, (msg->wbit ? 0x80 : 0) | (msg->stream & 0x7f), msg->function, 0, trid,
			msg->buffer, msg->buffer && msg->length > 0 ? msg->length : 0);
}

/* Queues a primary message with a new transaction id (its system bytes), returned in *tridptr. */
int D_SendRequest(int dvno, DSHMSG *msg, int *tridptr)
{
	node *n, *p;
	int trid;

	(void)dvno;
	pthread_mutex_lock(&mtx);
	if (!selected) {
		pthread_mutex_unlock(&mtx);
		return EI_SEND_FAIL;
	}
	trid = next_trid();
	n = send_data(msg, trid);
	n->ret = EI_SEND_FAIL;
	n->s = msg->stream;
	n->f = msg->function;
	n->w = msg->wbit ? 1 : 0;
	n->trid = trid;
	if (msg->wbit) {
		p = calloc(1, sizeof *p);
		p->s = msg->stream;
		p->f = msg->function;
		p->w = 1;
		p->trid = trid;
		p->due = now_ms() + t3 * 1000LL;
		append(&pending, p);
	}
	*tridptr = trid;
	pthread_mutex_unlock(&mtx);
	return EI_NORMAL;
}

/* Queues a reply carrying the system bytes trid of the received primary. */
int D_SendResponse(DSHMSG *msg, int trid)
{
	pthread_mutex_lock(&mtx);
	if (!selected) {
		pthread_mutex_unlock(&mtx);
		return EI_SEND_FAIL;
	}
	send_data(msg, trid);
	pthread_mutex_unlock(&mtx);
	return EI_NORMAL;
}

/* Next event: 1 a received message (read it with D_Receive), -14 T3 passed, -11 not delivered; -10 none. */
int D_PollDevice(int dvno, DSHMSG *msg, int *trid)
{
	int r;

	(void)dvno;
	pthread_mutex_lock(&mtx);
	if (!inbox) {
		pthread_mutex_unlock(&mtx);
		return EI_POLL_FALSE;
	}
	free_node(cur);
	cur = inbox;
	inbox = cur->next;
	msg->stream = cur->s;
	msg->function = cur->f;
	msg->wbit = cur->w;
	*trid = cur->trid;
	r = cur->ret;
	if (r != EI_POLL_TRUE) {
		free_node(cur);
		cur = NULL;
	}
	pthread_mutex_unlock(&mtx);
	return r;
}

/* Copies the body of the message last polled into msg->buffer (msg->length bytes free). */
int D_Receive(int trid, DSHMSG *msg)
{
	int r = EI_NORMAL;

	pthread_mutex_lock(&mtx);
	if (!cur || cur->trid != trid)
		r = EI_TRID_NOT_FOUND;
	else if (cur->len > msg->length)
		r = EI_MSG_SIZE_ERR;
	else {
		if (cur->len)
			memcpy(msg->buffer, cur->data, cur->len);
		msg->length = cur->len;
		msg->stream = cur->s;
		msg->function = cur->f;
		msg->wbit = cur->w;
	}
	pthread_mutex_unlock(&mtx);
	return r;
}

int D_FreeTrid(int trid)
{
	pthread_mutex_lock(&mtx);
	free_node(take(&pending, trid));
	pthread_mutex_unlock(&mtx);
	return EI_NORMAL;
}

/* msg->length is the buffer size on entry; items are then written from offset 0. */
int D_InitItemPut(DSHMSG *msg)
{
	msg->txtc = msg->length;
	msg->length = 0;
	return EI_NORMAL;
}

/* Appends one SECS-II item; size is the element count (for L the item count). */
int D_PutItem(DSHMSG *msg, int icode, const unsigned char *data, int size)
{
	int es, n, nlb, i, k;
	unsigned char *p;

	switch (icode) {
	case 0: es = 0; break;						/* L */
	case 8: case 9: case 16: case 17: case 25: case 41: es = 1; break;
	case 26: case 42: es = 2; break;
	case 28: case 44: case 36: es = 4; break;
	case 24: case 40: case 32: es = 8; break;
	default: return EI_TYPE_ERR;
	}
	if (size < 0)
		return EI_MSG_SIZE_ERR;
	n = es ? size * es : size;
	nlb = n < 0x100 ? 1 : n < 0x10000 ? 2 : 3;
	if (n > 0xffffff || !msg->buffer || msg->length + 1 + nlb + (es ? n : 0) > msg->txtc)
		return EI_MSG_SIZE_ERR;
	p = msg->buffer + msg->length;
	*p++ = icode << 2 | nlb;
	for (i = nlb - 1; i >= 0; i--)
		*p++ = n >> (8 * i);
	if (es)
		for (i = 0; i < size; i++)
			for (k = 0; k < es; k++)	/* host order to big-endian */
#if __BYTE_ORDER__ == __ORDER_LITTLE_ENDIAN__
				*p++ = data[i * es + es - 1 - k];
#else
				*p++ = data[i * es + k];
#endif
	msg->length = p - msg->buffer;
	return EI_NORMAL;
}
