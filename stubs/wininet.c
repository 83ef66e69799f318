/* Stand-in for Windows' wininet.dll, built as libwininet.so where Mono finds it: a small FTP
 * client on a socket with only the functions that FtpNative declares and calls. Handles are small
 * integers. A failing call sets errno to the Windows error code and returns 0; a server's refusal
 * is ERROR_INTERNET_EXTENDED_ERROR, its reply kept for InternetGetLastResponseInfoA. */
#include <errno.h>
#include <netdb.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <time.h>
#include <unistd.h>
#include <arpa/inet.h>
#include <sys/socket.h>

#define ERROR_FILE_NOT_FOUND 2
#define ERROR_PATH_NOT_FOUND 3
#define ERROR_INVALID_HANDLE 6
#define ERROR_NO_MORE_FILES 18
#define ERROR_INSUFFICIENT_BUFFER 122
#define ERROR_INTERNET_OUT_OF_HANDLES 12001
#define ERROR_INTERNET_EXTENDED_ERROR 12003
#define ERROR_INTERNET_NAME_NOT_RESOLVED 12007
#define ERROR_INTERNET_CANNOT_CONNECT 12029
#define ERROR_INTERNET_CONNECTION_ABORTED 12030
#define INTERNET_OPEN_TYPE_PROXY 3
#define INTERNET_FLAG_PASSIVE 0x8000000
#define FTP_TRANSFER_TYPE_ASCII 1
#define FILE_ATTRIBUTE_DIRECTORY 0x10
#define FILE_ATTRIBUTE_NORMAL 0x80

typedef struct { unsigned low, high; } FILETIME;
typedef struct {
    unsigned attributes;
    FILETIME creation, access, write;
    unsigned size_high, size_low, reserved0, reserved1;
    char name[260], alternate[14];
} WIN32_FIND_DATA;

enum { FREE, SESSION, CONNECT, FIND };
/* One slot a handle: a session (its proxy), a connection (its control socket) or a listing. */
static struct handle {
    int kind, sock, passive, next, count;
    char proxy[256];
    FILE *in;
    WIN32_FIND_DATA *entries;
} handles[64];
static char last_reply[4096];
static int last_code;

static int fail(int code) { errno = code; return 0; }

static struct handle *get(int h, int kind)
{
    return h > 0 && h < 64 && handles[h].kind == kind ? &handles[h] : NULL;
}

static int take(int kind)
{
    for (int h = 1; h < 64; h++)
        if (handles[h].kind == FREE) {
            memset(&handles[h], 0, sizeof handles[h]);
            handles[h].kind = kind;
            return h;
        }
    return 0;
}

/* Connects a socket to host:port; returns 0 or the Windows error code. */
static int dial(const char *host, int port, int *sock)
{
    struct addrinfo hints = { .ai_family = AF_INET, .ai_socktype = SOCK_STREAM }, *ai;
    char service[12];
    snprintf(service, sizeof service, "%d", port);
    if (getaddrinfo(host, service, &hints, &ai)) return ERROR_INTERNET_NAME_NOT_RESOLVED;
    *sock = socket(AF_INET, SOCK_STREAM, 0);
    int failed = connect(*sock, ai->ai_addr, ai->ai_addrlen);
    freeaddrinfo(ai);
    if (failed) close(*sock);
    return failed ? ERROR_INTERNET_CANNOT_CONNECT : 0;
}

/* Sends a command, unless cmd is NULL, and reads the whole reply into last_reply; returns 0 when
 * the reply's first digit is the wanted one, else the Windows error code. */
static int expect(struct handle *c, const char *cmd, const char *arg, int want)
{
    char line[1100] = { 0 };
    int n;
    if (cmd) {
        n = snprintf(line, sizeof line, arg ? "%s %s\r\n" : "%s\r\n", cmd, arg);
        if (send(c->sock, line, n, MSG_NOSIGNAL) != n) return ERROR_INTERNET_CONNECTION_ABORTED;
    }
    last_reply[0] = 0;
    last_code = 0;
    do {
        if (!fgets(line, sizeof line, c->in)) return ERROR_INTERNET_CONNECTION_ABORTED;
        strncat(last_reply, line, sizeof last_reply - strlen(last_reply) - 1);
        if (!last_code) last_code = atoi(line);
    } while (atoi(line) != last_code || line[3] != ' ');
    for (n = strlen(last_reply); n && strchr("\r\n", last_reply[n - 1]);) last_reply[--n] = 0;
    return last_code / 100 == want ? 0 : ERROR_INTERNET_EXTENDED_ERROR;
}

/* Sets the transfer type, opens the data connection (PASV and connect, or PORT and accept) and
 * sends the transfer command; returns the data socket, or -1 with the Windows error code in *e. */
static int transfer(struct handle *c, const char *type, const char *cmd, const char *arg, int *e)
{
    struct sockaddr_in a;
    socklen_t size = sizeof a;
    unsigned char *ip = (unsigned char *)&a.sin_addr, *port = (unsigned char *)&a.sin_port;
    unsigned h[6];
    char text[64];
    int d = -1, listener = -1;
    if ((*e = expect(c, "TYPE", type, 2))) return -1;
    if (c->passive) {
        if ((*e = expect(c, "PASV", NULL, 2))) return -1;
        char *numbers = strchr(last_reply, '(');
        if (!numbers || sscanf(numbers + 1, "%u,%u,%u,%u,%u,%u", &h[0], &h[1], &h[2], &h[3], &h[4], &h[5]) != 6) {
            *e = ERROR_INTERNET_EXTENDED_ERROR;
            return -1;
        }
        snprintf(text, sizeof text, "%u.%u.%u.%u", h[0], h[1], h[2], h[3]);
        if ((*e = dial(text, h[4] * 256 + h[5], &d))) return -1;
    } else {
        getsockname(c->sock, (struct sockaddr *)&a, &size);
        a.sin_port = 0;
        listener = socket(AF_INET, SOCK_STREAM, 0);
        bind(listener, (struct sockaddr *)&a, size);
        listen(listener, 1);
        getsockname(listener, (struct sockaddr *)&a, &size);
        snprintf(text, sizeof text, "%u,%u,%u,%u,%u,%u", ip[0], ip[1], ip[2], ip[3], port[0], port[1]);
        if ((*e = expect(c, "PORT", text, 2))) {
            close(listener);
            return -1;
        }
    }
    if (!(*e = expect(c, cmd, arg, 1)) && listener >= 0) d = accept(listener, NULL, NULL);
    if (listener >= 0) close(listener);
    if (*e && d >= 0) close(d);
    return *e ? -1 : d;
}

/* Reads one line of a Unix "ls -l" listing, as servers send for LIST, into find data; returns 0
 * for a line that is not an entry, such as "total". Times are UTC. */
static int parse(char *line, WIN32_FIND_DATA *w)
{
    static const char months[] = "JanFebMarAprMayJunJulAugSepOctNovDec";
    char perms[11], month[4], clock[6], *m;
    unsigned long long size, ticks;
    int day, at = 0;
    time_t now = time(NULL), t;
    struct tm tm;
    line[strcspn(line, "\r\n")] = 0;
    if (sscanf(line, "%10s %*s %*s %*s %llu %3s %d %5s %n", perms, &size, month, &day, clock, &at) != 5 || !at
        || !(m = strstr(months, month)))
        return 0;
    memset(w, 0, sizeof *w);
    snprintf(w->name, sizeof w->name, "%s", line + at);
    w->attributes = perms[0] == 'd' ? FILE_ATTRIBUTE_DIRECTORY : FILE_ATTRIBUTE_NORMAL;
    w->size_high = size >> 32;
    w->size_low = (unsigned)size;
    gmtime_r(&now, &tm);
    tm.tm_mon = (m - months) / 3;
    tm.tm_mday = day;
    tm.tm_sec = 0;
    /* "HH:MM" stands for a date within the past year, otherwise the year is given. */
    if (sscanf(clock, "%d:%d", &tm.tm_hour, &tm.tm_min) == 2) {
        if (timegm(&tm) > now + 86400) tm.tm_year--;
    } else {
        tm.tm_year = atoi(clock) - 1900;
        tm.tm_hour = tm.tm_min = 0;
    }
    t = timegm(&tm);
    ticks = (unsigned long long)(t + 11644473600LL) * 10000000ULL;
    w->write.low = (unsigned)ticks;
    w->write.high = ticks >> 32;
    return 1;
}

int InternetOpenA(const char *agent, int access, const char *proxy, const char *bypass, int flags)
{
    int h = take(SESSION);
    if (!h) return fail(ERROR_INTERNET_OUT_OF_HANDLES);
    if (access == INTERNET_OPEN_TYPE_PROXY) snprintf(handles[h].proxy, sizeof handles[h].proxy, "%s", proxy);
    return h;
}

/* Logs in on the server, or through the session's proxy (host[:port]) as user@server. */
int InternetConnectA(int session, const char *server, int port, const char *user, const char *password, int service, int flags, int context)
{
    struct handle *s = get(session, SESSION), *c;
    char host[256], login[512], *colon;
    int h, e;
    if (!s) return fail(ERROR_INVALID_HANDLE);
    snprintf(host, sizeof host, "%s", *s->proxy ? s->proxy : server);
    snprintf(login, sizeof login, *s->proxy ? "%s@%s" : "%s", user, server);
    port = port ? port : 21;
    if (*s->proxy) port = (colon = strchr(host, ':')) ? (*colon = 0, atoi(colon + 1)) : 21;
    if (!(h = take(CONNECT))) return fail(ERROR_INTERNET_OUT_OF_HANDLES);
    c = &handles[h];
    c->passive = (flags & INTERNET_FLAG_PASSIVE) != 0;
    if ((e = dial(host, port, &c->sock))) {
        c->kind = FREE;
        return fail(e);
    }
    c->in = fdopen(c->sock, "r");
    if (!(e = expect(c, NULL, NULL, 2)) && (e = expect(c, "USER", login, 3)) == ERROR_INTERNET_EXTENDED_ERROR && last_code / 100 == 2)
        e = 0;
    else if (!e)
        e = expect(c, "PASS", password, 2);
    if (e) {
        fclose(c->in);
        c->kind = FREE;
        return fail(e);
    }
    return h;
}

static int command(int connect, const char *cmd, const char *arg, int want)
{
    struct handle *c = get(connect, CONNECT);
    int e;
    if (!c) return fail(ERROR_INVALID_HANDLE);
    return (e = expect(c, cmd, arg, want)) ? fail(e) : 1;
}

int FtpSetCurrentDirectoryA(int connect, const char *dir) { return command(connect, "CWD", dir, 2); }
int FtpCreateDirectoryA(int connect, const char *dir) { return command(connect, "MKD", dir, 2); }
int FtpRemoveDirectoryA(int connect, const char *dir) { return command(connect, "RMD", dir, 2); }
int FtpDeleteFileA(int connect, const char *file) { return command(connect, "DELE", file, 2); }

int FtpRenameFileA(int connect, const char *from, const char *to)
{
    return command(connect, "RNFR", from, 3) && command(connect, "RNTO", to, 2);
}

int FtpGetCurrentDirectoryA(int connect, char *dir, int *length)
{
    struct handle *c = get(connect, CONNECT);
    char *first, *last;
    int e;
    if (!c) return fail(ERROR_INVALID_HANDLE);
    if ((e = expect(c, "PWD", NULL, 2))) return fail(e);
    if (!(first = strchr(last_reply, '"')) || (last = strrchr(last_reply, '"')) == first)
        return fail(ERROR_INTERNET_EXTENDED_ERROR);
    if (last - first > *length) {
        *length = last - first;
        return fail(ERROR_INSUFFICIENT_BUFFER);
    }
    *length = last - first - 1;
    memcpy(dir, first + 1, *length);
    dir[*length] = 0;
    return 1;
}

/* Reads the whole LIST of the current folder: the pattern is taken as "*.*", the only one that
 * FtpNative passes. */
int FtpFindFirstFileA(int connect, const char *pattern, WIN32_FIND_DATA *data, int flags, int context)
{
    struct handle *c = get(connect, CONNECT), *f;
    char line[1024];
    int h, e, d;
    FILE *in;
    if (!c) return fail(ERROR_INVALID_HANDLE);
    if (!(h = take(FIND))) return fail(ERROR_INTERNET_OUT_OF_HANDLES);
    f = &handles[h];
    if ((d = transfer(c, "A", "LIST", NULL, &e)) < 0) {
        f->kind = FREE;
        return fail(e);
    }
    in = fdopen(d, "r");
    while (fgets(line, sizeof line, in)) {
        f->entries = realloc(f->entries, (f->count + 1) * sizeof *f->entries);
        f->count += parse(line, &f->entries[f->count]);
    }
    fclose(in);
    if ((e = expect(c, NULL, NULL, 2)) || !f->count) {
        free(f->entries);
        f->kind = FREE;
        return fail(e ? e : ERROR_NO_MORE_FILES);
    }
    *data = f->entries[0];
    f->next = 1;
    return h;
}

int InternetFindNextFileA(int find, WIN32_FIND_DATA *data)
{
    struct handle *f = get(find, FIND);
    if (!f) return fail(ERROR_INVALID_HANDLE);
    if (f->next == f->count) return fail(ERROR_NO_MORE_FILES);
    *data = f->entries[f->next++];
    return 1;
}

/* Copies the data connection into the file (fetch) or the file into it (put), then reads the
 * server's closing reply. */
static int copy(int connect, int type, const char *cmd, const char *remote, const char *local, int fetch)
{
    struct handle *c = get(connect, CONNECT);
    char buffer[65536];
    FILE *file;
    ssize_t n;
    int d, e;
    if (!c) return fail(ERROR_INVALID_HANDLE);
    if (!fetch && !(file = fopen(local, "rb"))) return fail(ERROR_FILE_NOT_FOUND);
    if ((d = transfer(c, (type & 3) == FTP_TRANSFER_TYPE_ASCII ? "A" : "I", cmd, remote, &e)) < 0) {
        if (!fetch) fclose(file);
        return fail(e);
    }
    if (fetch && !(file = fopen(local, "wb"))) {
        close(d);
        expect(c, NULL, NULL, 2);
        return fail(ERROR_PATH_NOT_FOUND);
    }
    if (fetch)
        while ((n = read(d, buffer, sizeof buffer)) > 0) fwrite(buffer, 1, n, file);
    else
        while ((n = fread(buffer, 1, sizeof buffer, file)) > 0) send(d, buffer, n, MSG_NOSIGNAL);
    fclose(file);
    close(d);
    return (e = expect(c, NULL, NULL, 2)) ? fail(e) : 1;
}

int FtpGetFileA(int connect, const char *remote, const char *local, int fail_if_exists, int attributes, int flags, int context)
{
    return copy(connect, flags, "RETR", remote, local, 1);
}

int FtpPutFileA(int connect, const char *local, const char *remote, int flags, int context)
{
    return copy(connect, flags, "STOR", remote, local, 0);
}

int InternetGetLastResponseInfoA(int *code, char *buffer, int *length)
{
    int n = strlen(last_reply);
    *code = last_code;
    if (n >= *length) {
        *length = n;
        return fail(ERROR_INSUFFICIENT_BUFFER);
    }
    memcpy(buffer, last_reply, n + 1);
    *length = n;
    return 1;
}

int InternetCloseHandle(int h)
{
    struct handle *x = h > 0 && h < 64 && handles[h].kind != FREE ? &handles[h] : NULL;
    if (!x) return fail(ERROR_INVALID_HANDLE);
    if (x->kind == CONNECT) {
        send(x->sock, "QUIT\r\n", 6, MSG_NOSIGNAL);
        fclose(x->in);
    }
    free(x->entries);
    x->kind = FREE;
    return 1;
}
