/*
 * Stand-in for HTTPMailLib.DLL, the mail server's native protocol engine, which this repository
 * does not hold and which is not rebuilt here. It does no mail work: ProcessHTTPMessage answers
 * each request from the bytes it is given (request line, headers, body), so that the managed
 * side's hand-over, response parsing and event-driven completion can run.
 *
 *  - a request whose Content-Type is application/vnd.ms-sync.wbxml: result 10
 *    (CompleteWithBinaryResponse), a WBXML body: the WBXML header 03 01 6A 00, then the request body;
 *  - an ActiveSync Ping (Cmd=Ping in the request line): result 11 (EventResponse), the response is
 *    an Id; the answer stays pending until the next GlobalProcessPingList, which calls the handler
 *    with that Id, and GetEventResponseData hands it out;
 *  - any other request: result 1 (Complete), a text body that describes the request.
 *
 * Build: gcc -shared -fPIC -o HTTPMailLib.DLL HTTPMailLib.c -lpthread
 */
#define _GNU_SOURCE
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

#define RESULT_COMPLETE 1
#define RESULT_COMPLETE_WITH_BINARY_RESPONSE 10
#define RESULT_EVENT_RESPONSE 11

typedef int (*EventResponseHandler)(const char *id);

struct pending {
	char id[32];
	char *response;
	int length;
	EventResponseHandler handler;
	struct pending *next;
};

static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;
static struct pending *pending_list;
static int next_ping_id = 1;
static int instances;

int HTTPMailLib_Init(char **instance_name)
{
	(void)instance_name;
	pthread_mutex_lock(&lock);
	instances++;
	pthread_mutex_unlock(&lock);
	return 1;
}

/* Drops the answers that are still pending; the caller holds the lock. */
static void drop_pending(void)
{
	while (pending_list) {
		struct pending *p = pending_list;
		pending_list = p->next;
		free(p->response);
		free(p);
	}
}

/* The last instance drops the answers that are still pending. */
int HTTPMailLib_Uninit(void)
{
	pthread_mutex_lock(&lock);
	if (instances > 0 && --instances == 0)
		drop_pending();
	pthread_mutex_unlock(&lock);
	return 1;
}

/* The value of header name in the header block, or NULL; *len is its length. */
static const char *find_header(const char *headers, int headers_len, const char *name, int *len)
{
	size_t name_len = strlen(name);
	const char *line = headers, *end = headers + headers_len;
	while (line < end) {
		const char *eol = memmem(line, end - line, "\r\n", 2);
		if (!eol)
			eol = end;
		if ((size_t)(eol - line) > name_len && strncasecmp(line, name, name_len) == 0 && line[name_len] == ':') {
			const char *value = line + name_len + 1;
			while (value < eol && *value == ' ')
				value++;
			*len = eol - value;
			return value;
		}
		line = eol + 2;
	}
	return NULL;
}

/* Builds "HTTP/1.1 status\r\nheaders\r\n\r\n" followed by body into a malloc'd buffer. */
static int build_response(char **out, const char *status, const char *content_type,
	const char *request_line, int request_line_len, const char *body, int body_len)
{
	char head[1024];
	int head_len = snprintf(head, sizeof head,
		"HTTP/1.1 %s\r\nContent-Type: %s\r\nContent-Length: %d\r\nServer: HTTPMailLib-Stand-in\r\n"
		"X-HTTPMailLib-Request: %.*s\r\n\r\n",
		status, content_type, body_len, request_line_len > 512 ? 512 : request_line_len, request_line);
	*out = malloc(head_len + body_len);
	memcpy(*out, head, head_len);
	memcpy(*out + head_len, body, body_len);
	return head_len + body_len;
}

int ProcessHTTPMessage(const char *request, int request_len, char **response, intptr_t *response_len,
	EventResponseHandler handler, int64_t msg_cmd_pack_ptr)
{
	(void)msg_cmd_pack_ptr;
	*response = NULL;
	*response_len = 0;

	const char *line_end = memmem(request, request_len, "\r\n", 2);
	const char *headers_end = memmem(request, request_len, "\r\n\r\n", 4);
	if (!line_end || !headers_end)
		return 0;
	int line_len = line_end - request;
	const char *headers = line_end + 2;
	int headers_len = headers_end - headers;

	/* The body is Content-Length bytes after the header block, at most what was handed in. */
	const char *body = headers_end + 4;
	int body_len = 0, value_len;
	const char *value = find_header(headers, headers_len, "Content-Length", &value_len);
	if (value)
		body_len = atoi(value);
	if (body_len > request + request_len - body)
		body_len = request + request_len - body;
	if (body_len < 0)
		body_len = 0;

	value = find_header(headers, headers_len, "Content-Type", &value_len);
	if (value && memmem(value, value_len, "application/vnd.ms-sync.wbxml", 29)) {
		char *wbxml = malloc(4 + body_len);
		memcpy(wbxml, "\x03\x01\x6a\x00", 4);
		memcpy(wbxml + 4, body, body_len);
		*response_len = build_response(response, "200 OK", "application/vnd.ms-sync.wbxml",
			request, line_len, wbxml, 4 + body_len);
		free(wbxml);
		return RESULT_COMPLETE_WITH_BINARY_RESPONSE;
	}

	int header_count = headers_len > 0;
	for (const char *p = headers; (p = memmem(p, headers_end - p, "\r\n", 2)); p += 2)
		header_count++;
	char text[1024];
	int text_len = snprintf(text, sizeof text, "%.*s\nheaders: %d\nbody: %d bytes\n",
		line_len > 512 ? 512 : line_len, request, header_count, body_len);

	if (memmem(request, line_len, "Cmd=Ping", 8)) {
		struct pending *p = calloc(1, sizeof *p);
		p->handler = handler;
		pthread_mutex_lock(&lock);
		snprintf(p->id, sizeof p->id, "PING-%d", next_ping_id++);
		text_len += snprintf(text + text_len, sizeof text - text_len, "event: %s\n", p->id);
		p->length = build_response(&p->response, "200 OK", "text/plain", request, line_len, text, text_len);
		p->next = pending_list;
		pending_list = p;
		*response_len = strlen(p->id);
		*response = malloc(*response_len);
		memcpy(*response, p->id, *response_len);
		pthread_mutex_unlock(&lock);
		return RESULT_EVENT_RESPONSE;
	}

	*response_len = build_response(response, strncmp(request, "PROPFIND ", 9) == 0 ? "207 Multi-Status" : "200 OK",
		"text/plain", request, line_len, text, text_len);
	return RESULT_COMPLETE;
}

int FreeHTTPResponse(void *response)
{
	free(response);
	return 1;
}

/* Hands out the pending answer of id (result 1), removed from the list where flags has bit 1;
   0 where there is none. */
int GetEventResponseData(const char *id, char **response, intptr_t *response_len, int flags)
{
	int result = 0;
	*response = NULL;
	*response_len = 0;
	pthread_mutex_lock(&lock);
	for (struct pending **pp = &pending_list; *pp; pp = &(*pp)->next) {
		struct pending *p = *pp;
		if (strcmp(p->id, id) != 0)
			continue;
		*response = malloc(p->length);
		memcpy(*response, p->response, p->length);
		*response_len = p->length;
		if (flags & 1) {
			*pp = p->next;
			free(p->response);
			free(p);
		}
		result = RESULT_COMPLETE;
		break;
	}
	pthread_mutex_unlock(&lock);
	return result;
}

/* Calls the handler of each pending answer; an answer stays pending until GetEventResponseData
   takes it, or, with finalise_all, is dropped after this round. */
void GlobalProcessPingList(int finalise_all)
{
	struct pending *round = NULL;
	pthread_mutex_lock(&lock);
	for (struct pending *p = pending_list; p; p = p->next) {
		struct pending *copy = malloc(sizeof *copy);
		*copy = *p;
		copy->next = round;
		round = copy;
	}
	pthread_mutex_unlock(&lock);

	while (round) {
		struct pending *p = round;
		round = p->next;
		if (p->handler)
			p->handler(p->id);
		free(p);
	}

	if (finalise_all) {
		pthread_mutex_lock(&lock);
		drop_pending();
		pthread_mutex_unlock(&lock);
	}
}
