/*
 * Stand-in for wcfapicl, the DMS client's WCF transport library: it carries a WCF request (a byte block) over the
 * client's DMS session to the DMS server, whose relay (Bentley.ProjectWise.WCF.PWTransport's PWModule.ProcessRequest)
 * answers it. The server is reached over HTTP at the address $DMS_WCF_SERVER names ("host:port", a local test host
 * here): POST /send (body: the request) answers with the response; POST /reset (body: the service URI, UTF-8) closes
 * the session's channels there. The header X-DMS-Session carries the session id. Results: 0 on success, else an
 * error number (1: no server set, 2: no connection, 3: the server refused). Only the functions that built code calls
 * (exported by name; the callers bind them by ordinal, mapped in their .dll.config).
 */
#include <arpa/inet.h>
#include <netdb.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include <unistd.h>

typedef uint16_t WCHAR;

static int connect_server(void)
{
    const char *server = getenv("DMS_WCF_SERVER");
    char host[256], *colon;
    struct addrinfo hints, *res;
    int fd;
    if (!server || !*server) return -1;
    snprintf(host, sizeof host, "%s", server);
    colon = strrchr(host, ':');
    if (!colon) return -1;
    *colon = 0;
    memset(&hints, 0, sizeof hints);
    hints.ai_socktype = SOCK_STREAM;
    if (getaddrinfo(host, colon + 1, &hints, &res)) return -1;
    fd = socket(res->ai_family, res->ai_socktype, res->ai_protocol);
    if (fd >= 0 && connect(fd, res->ai_addr, res->ai_addrlen)) { close(fd); fd = -1; }
    freeaddrinfo(res);
    return fd;
}

static int send_all(int fd, const void *data, size_t n)
{
    const char *p = data;
    while (n > 0) {
        ssize_t w = send(fd, p, n, 0);
        if (w <= 0) return 0;
        p += w;
        n -= (size_t)w;
    }
    return 1;
}

/* POST path with the body; *response (malloc) and *length get the answer's body */
static int post(const char *path, uint64_t session, const void *body, int length, char **response, int *responseLength)
{
    char head[512], *buf = NULL, *end;
    size_t size = 0, cap = 0;
    ssize_t r;
    int fd = connect_server(), status;
    if (fd < 0) return getenv("DMS_WCF_SERVER") ? 2 : 1;
    snprintf(head, sizeof head, "POST %s HTTP/1.0\r\nHost: %s\r\nX-DMS-Session: %llu\r\nContent-Type: application/octet-stream\r\n"
             "Content-Length: %d\r\n\r\n", path, getenv("DMS_WCF_SERVER"), (unsigned long long)session, length);
    if (!send_all(fd, head, strlen(head)) || (length > 0 && !send_all(fd, body, (size_t)length))) { close(fd); return 2; }
    for (;;) {
        if (size + 65536 > cap) { cap = cap ? 2 * cap : 131072; buf = realloc(buf, cap + 1); }
        r = recv(fd, buf + size, cap - size, 0);
        if (r <= 0) break;
        size += (size_t)r;
    }
    close(fd);
    if (!buf) return 2;
    buf[size] = 0;
    if (sscanf(buf, "HTTP/%*s %d", &status) != 1 || status != 200 || !(end = strstr(buf, "\r\n\r\n"))) { free(buf); return 3; }
    end += 4;
    if (response) {
        *responseLength = (int)(size - (size_t)(end - buf));
        *response = malloc(*responseLength > 0 ? (size_t)*responseLength : 1);
        memcpy(*response, end, (size_t)*responseLength);
    }
    free(buf);
    return 0;
}

/* ordinal 2: the response block is freed with dmsapicl's dmsFree */
int dmsWcfSendMessage(uint64_t *session, const void *request, int requestLength, void **response, int *responseLength)
{
    char *answer = NULL;
    int length = 0, result = post("/send", session ? *session : 0, request, requestLength, &answer, &length);
    *response = result == 0 ? answer : NULL;
    *responseLength = result == 0 ? length : 0;
    return result;
}

/* ordinal 1 */
int dmsWcfResetSession(uint64_t *session, const WCHAR *uri)
{
    char text[2048];
    int n = 0;
    for (; uri && *uri && n < (int)sizeof text - 4; ++uri) {
        uint32_t c = *uri;
        if (c < 0x80) text[n++] = (char)c;
        else if (c < 0x800) { text[n++] = (char)(0xC0 | (c >> 6)); text[n++] = (char)(0x80 | (c & 0x3F)); }
        else { text[n++] = (char)(0xE0 | (c >> 12)); text[n++] = (char)(0x80 | ((c >> 6) & 0x3F)); text[n++] = (char)(0x80 | (c & 0x3F)); }
    }
    return post("/reset", session ? *session : 0, text, n, NULL, NULL);
}
