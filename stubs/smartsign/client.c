/* Stand-in for the SmartSign client library (SmartSignClientDLL.dll): CheckConnection and Sign,
 * with UTF-16 strings, talking over TCP to the signing service in service.py. Built as a Linux
 * shared object under the Windows file name, linked at a low base address so that its function
 * addresses fit in the 32-bit int the caller narrows them to.
 * Protocol (one request a connection): "PING\n" -> "OK\n";
 * "SIGN <channel bytes> <document bytes>\n" channel document -> "OK <bytes>\n" signed document,
 * or "ERR <text>\n". */
#include <netdb.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include <sys/time.h>
#include <unistd.h>

/* UTF-16 to UTF-8, in a new string. */
static char *utf8(const uint16_t *w)
{
    size_t n = 0, o = 0;
    while (w && w[n]) n++;
    char *s = malloc(n * 3 + 1);
    for (size_t i = 0; i < n; i++) {
        uint32_t c = w[i];
        if (c >= 0xD800 && c < 0xDC00 && i + 1 < n && w[i + 1] >= 0xDC00 && w[i + 1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (w[++i] - 0xDC00);
        if (c < 0x80) s[o++] = c;
        else if (c < 0x800) { s[o++] = 0xC0 | c >> 6; s[o++] = 0x80 | (c & 63); }
        else if (c < 0x10000) { s[o++] = 0xE0 | c >> 12; s[o++] = 0x80 | (c >> 6 & 63); s[o++] = 0x80 | (c & 63); }
        else { s[o++] = 0xF0 | c >> 18; s[o++] = 0x80 | (c >> 12 & 63); s[o++] = 0x80 | (c >> 6 & 63); s[o++] = 0x80 | (c & 63); }
    }
    s[o] = 0;
    return s;
}

static char *path(const uint16_t *w)
{
    char *s = utf8(w), *c;
    for (c = s; *c; c++)
        if (*c == '\\') *c = '/';
    return s;
}

static int dial(const char *host, unsigned port)
{
    struct addrinfo hints = {0}, *res, *a;
    char service[16];
    int fd = -1;
    struct timeval tv = {60, 0};
    hints.ai_socktype = SOCK_STREAM;
    snprintf(service, sizeof service, "%u", port);
    if (getaddrinfo(host, service, &hints, &res)) return -1;
    for (a = res; a && fd < 0; a = a->ai_next) {
        fd = socket(a->ai_family, a->ai_socktype, a->ai_protocol);
        if (fd >= 0 && connect(fd, a->ai_addr, a->ai_addrlen)) { close(fd); fd = -1; }
    }
    freeaddrinfo(res);
    if (fd >= 0) setsockopt(fd, SOL_SOCKET, SO_RCVTIMEO, &tv, sizeof tv);
    return fd;
}

static int send_all(int fd, const char *p, size_t n)
{
    while (n) {
        ssize_t k = send(fd, p, n, MSG_NOSIGNAL);
        if (k <= 0) return 0;
        p += k, n -= k;
    }
    return 1;
}

/* Reads the reply line; returns its length or -1. */
static int read_line(int fd, char *line, int size)
{
    int n = 0;
    while (n < size - 1 && recv(fd, line + n, 1, 0) == 1)
        if (line[n++] == '\n') { line[n] = 0; return n; }
    return -1;
}

int CheckConnection(const uint16_t *host, uint32_t port)
{
    char *h = utf8(host), line[64];
    int fd = dial(h, port), ok = 0;
    free(h);
    if (fd < 0) return 0;
    ok = send_all(fd, "PING\n", 5) && read_line(fd, line, sizeof line) > 0 && !strcmp(line, "OK\n");
    close(fd);
    return ok;
}

/* host is "host:channel"; the document is read from in and the signed one written to out. */
int Sign(const uint16_t *host, uint32_t port, const uint16_t *in, const uint16_t *out)
{
    char *h = utf8(host), *inp = path(in), *outp = path(out), *chan = strchr(h, ':');
    char line[128], *doc = NULL, *got = NULL;
    long len = 0, glen = 0, k = 0;
    int fd = -1, ok = 0;
    FILE *f = fopen(inp, "rb");
    if (chan) *chan++ = 0; else chan = "";
    if (f) {
        fseek(f, 0, SEEK_END);
        len = ftell(f);
        fseek(f, 0, SEEK_SET);
        doc = malloc(len + 1);
        if (fread(doc, 1, len, f) != (size_t)len) len = -1;
        fclose(f);
    }
    if (doc && len >= 0 && (fd = dial(h, port)) >= 0) {
        snprintf(line, sizeof line, "SIGN %zu %ld\n", strlen(chan), len);
        if (send_all(fd, line, strlen(line)) && send_all(fd, chan, strlen(chan)) && send_all(fd, doc, len)
            && read_line(fd, line, sizeof line) > 0 && sscanf(line, "OK %ld", &glen) == 1 && glen > 0) {
            got = malloc(glen);
            ssize_t r = 1;
            while (k < glen && (r = recv(fd, got + k, glen - k, 0)) > 0) k += r;
        }
        close(fd);
    }
    if (got && k == glen && (f = fopen(outp, "wb"))) {
        ok = fwrite(got, 1, glen, f) == (size_t)glen;
        ok &= fclose(f) == 0;
    }
    free(h), free(inp), free(outp), free(doc), free(got);
    return ok;
}
