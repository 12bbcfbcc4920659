/*
 * Stand-in for the Windows DLLs that BrasaVik's own P/Invoke classes call (kernel32, user32, iphlpapi, advapi32),
 * for running the program under Mono on Linux. App.config's <dllmap> entries point each DLL here.
 * Only the functions the program calls:
 *  - kernel32: named pipes played over Unix SOCK_SEQPACKET sockets (one message per read/write, as in a
 *    message-mode pipe): CreateNamedPipe, ConnectNamedPipe, ReadFile, WriteFile, DisconnectNamedPipe,
 *    FlushFileBuffers, CloseHandle; SetProcessWorkingSetSize.
 *    The pipe \\.\pipe\NAME is the socket $BRASAVIK_PIPE_DIR/brasavik-pipe-NAME (default folder /tmp).
 *  - user32: there are no Windows windows here: FindWindow finds none, the foreground, desktop and shell windows
 *    are none, SendMessage, GetWindowRect and AnimateWindow do nothing; GetLastInputInfo reports input now.
 *  - iphlpapi: GetExtendedTcpTable (IPv4, owner PID) from /proc/net/tcp and the sockets under /proc/<pid>/fd.
 *  - advapi32: the token calls succeed on the current user (Linux has no integrity levels);
 *    CreateProcessAsUser starts the command line with /bin/sh.
 */
#define _GNU_SOURCE
#include <dirent.h>
#include <pthread.h>
#include <errno.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include <sys/un.h>
#include <time.h>
#include <unistd.h>
#include <arpa/inet.h>

typedef int BOOL;
typedef uint32_t DWORD;
typedef uint16_t WCHAR;

/* ---------- kernel32: named pipes ---------- */

typedef struct listener {
    char path[108];
    int fd;
    int refs;
    struct listener *next;
} listener;

typedef struct pipe_instance {
    int magic;
    listener *server;
    int conn;
} pipe_instance;

#define PIPE_MAGIC 0x50495045
static listener *listeners;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

static void utf16_to_utf8(const WCHAR *in, char *out, size_t size) {
    size_t n = 0;
    for (; in && *in && n + 4 < size; in++) {
        unsigned c = *in;
        if (c < 0x80) out[n++] = (char)c;
        else if (c < 0x800) { out[n++] = 0xC0 | (c >> 6); out[n++] = 0x80 | (c & 0x3F); }
        else { out[n++] = 0xE0 | (c >> 12); out[n++] = 0x80 | ((c >> 6) & 0x3F); out[n++] = 0x80 | (c & 0x3F); }
    }
    out[n] = 0;
}

/* \\.\pipe\NAME -> folder/brasavik-pipe-NAME */
static void socket_path(const char *name, char *out, size_t size) {
    const char *dir = getenv("BRASAVIK_PIPE_DIR");
    const char *p = strrchr(name, '\\');
    snprintf(out, size, "%s/brasavik-pipe-%s", dir && *dir ? dir : "/tmp", p ? p + 1 : name);
}

static void *create_pipe(const char *name) {
    char path[108];
    listener *l;
    pipe_instance *pi;
    socket_path(name, path, sizeof path);
    pthread_mutex_lock(&lock);
    for (l = listeners; l && strcmp(l->path, path); l = l->next) {}
    if (!l) {
        struct sockaddr_un addr = { .sun_family = AF_UNIX };
        int fd = socket(AF_UNIX, SOCK_SEQPACKET, 0);
        if (fd < 0) { pthread_mutex_unlock(&lock); return (void *)-1; }
        memcpy(addr.sun_path, path, sizeof addr.sun_path - 1);
        unlink(path);
        if (bind(fd, (struct sockaddr *)&addr, sizeof addr) || listen(fd, 16)) {
            close(fd);
            pthread_mutex_unlock(&lock);
            return (void *)-1;
        }
        l = calloc(1, sizeof *l);
        strcpy(l->path, path);
        l->fd = fd;
        l->next = listeners;
        listeners = l;
    }
    l->refs++;
    pthread_mutex_unlock(&lock);
    pi = calloc(1, sizeof *pi);
    pi->magic = PIPE_MAGIC;
    pi->server = l;
    pi->conn = -1;
    return pi;
}

void *CreateNamedPipeA(const char *name, DWORD openMode, DWORD pipeMode, DWORD maxInstances, DWORD outSize,
                       DWORD inSize, DWORD timeout, void *security) {
    return create_pipe(name ? name : "");
}

void *CreateNamedPipeW(const WCHAR *name, DWORD openMode, DWORD pipeMode, DWORD maxInstances, DWORD outSize,
                       DWORD inSize, DWORD timeout, void *security) {
    char utf8[1024];
    utf16_to_utf8(name, utf8, sizeof utf8);
    return create_pipe(utf8);
}

static pipe_instance *instance(void *handle) {
    pipe_instance *pi = handle;
    return (pi && handle != (void *)-1 && pi->magic == PIPE_MAGIC) ? pi : NULL;
}

BOOL ConnectNamedPipe(void *handle, void *overlapped) {
    pipe_instance *pi = instance(handle);
    if (!pi) return 0;
    if (pi->conn < 0) pi->conn = accept(pi->server->fd, NULL, NULL);
    return pi->conn >= 0;
}

BOOL ReadFile(void *handle, void *buffer, DWORD size, DWORD *read, void *overlapped) {
    pipe_instance *pi = instance(handle);
    ssize_t n;
    if (!pi || pi->conn < 0) return 0;
    n = recv(pi->conn, buffer, size, 0);
    if (read) *read = n > 0 ? (DWORD)n : 0;
    return n >= 0;
}

BOOL WriteFile(void *handle, const void *buffer, DWORD size, DWORD *written, void *overlapped) {
    pipe_instance *pi = instance(handle);
    ssize_t n;
    if (!pi || pi->conn < 0) return 0;
    n = send(pi->conn, buffer, size, MSG_NOSIGNAL);
    if (written) *written = n > 0 ? (DWORD)n : 0;
    return n >= 0;
}

BOOL FlushFileBuffers(void *handle) { return instance(handle) != NULL; }

BOOL DisconnectNamedPipe(void *handle) {
    pipe_instance *pi = instance(handle);
    if (!pi) return 0;
    if (pi->conn >= 0) close(pi->conn);
    pi->conn = -1;
    return 1;
}

BOOL CloseHandle(void *handle) {
    pipe_instance *pi = instance(handle);
    listener **l;
    if (!pi) return 1; /* process and thread handles of CreateProcessAsUser */
    DisconnectNamedPipe(pi);
    pthread_mutex_lock(&lock);
    if (--pi->server->refs == 0) {
        for (l = &listeners; *l != pi->server; l = &(*l)->next) {}
        *l = pi->server->next;
        close(pi->server->fd);
        unlink(pi->server->path);
        free(pi->server);
    }
    pthread_mutex_unlock(&lock);
    pi->magic = 0;
    free(pi);
    return 1;
}

BOOL SetProcessWorkingSetSize(void *process, size_t minimum, size_t maximum) { return 1; }

/* ---------- user32: no windows ---------- */

void *FindWindow(const char *className, const char *title) { return NULL; }
void *FindWindowA(const char *className, const char *title) { return NULL; }
void *FindWindowW(const WCHAR *className, const WCHAR *title) { return NULL; }
intptr_t SendMessage(void *window, DWORD message, intptr_t wParam, intptr_t lParam) { return 0; }
intptr_t SendMessageA(void *window, DWORD message, intptr_t wParam, intptr_t lParam) { return 0; }
intptr_t SendMessageW(void *window, DWORD message, intptr_t wParam, intptr_t lParam) { return 0; }
void *GetForegroundWindow(void) { return NULL; }
void *GetDesktopWindow(void) { return NULL; }
void *GetShellWindow(void) { return NULL; }
BOOL GetWindowRect(void *window, int *rect) { return 0; }
BOOL AnimateWindow(void *window, DWORD time, DWORD flags) { return 0; }
DWORD GetWindowThreadProcessId(void *window, int *processId) { if (processId) *processId = 0; return 0; }

typedef struct { DWORD cbSize; DWORD dwTime; } LASTINPUTINFO;
BOOL GetLastInputInfo(LASTINPUTINFO *info) {
    struct timespec ts;
    clock_gettime(CLOCK_MONOTONIC_COARSE, &ts);   /* the clock of Mono's Environment.TickCount */
    info->dwTime = (DWORD)(ts.tv_sec * 1000 + ts.tv_nsec / 1000000);
    return 1;
}

/* ---------- iphlpapi: the TCP table ---------- */

typedef struct {
    DWORD state, localAddr;
    unsigned char localPort[4];
    DWORD remoteAddr;
    unsigned char remotePort[4];
    DWORD pid;
} MIB_TCPROW_OWNER_PID;

/* the process that holds the socket inode, or 0 */
static DWORD owner_of(unsigned long inode) {
    char want[64], path[600], link[64];
    DIR *proc = opendir("/proc"), *fds;
    struct dirent *p, *f;
    DWORD pid = 0;
    snprintf(want, sizeof want, "socket:[%lu]", inode);
    while (proc && !pid && (p = readdir(proc))) {
        if (p->d_name[0] < '1' || p->d_name[0] > '9') continue;
        snprintf(path, sizeof path, "/proc/%s/fd", p->d_name);
        if (!(fds = opendir(path))) continue;
        while (!pid && (f = readdir(fds))) {
            ssize_t n;
            snprintf(path, sizeof path, "/proc/%s/fd/%s", p->d_name, f->d_name);
            n = readlink(path, link, sizeof link - 1);
            if (n > 0) { link[n] = 0; if (!strcmp(link, want)) pid = (DWORD)atoi(p->d_name); }
        }
        closedir(fds);
    }
    if (proc) closedir(proc);
    return pid;
}

/* Windows' MIB_TCP_STATE numbers for Linux's TCP states 1..11 */
static const DWORD tcp_state[] = { 0, 5, 3, 4, 6, 7, 11, 1, 8, 9, 2, 10 };

DWORD GetExtendedTcpTable(void *table, DWORD *size, BOOL sort, DWORD family, DWORD tableClass, DWORD reserved) {
    FILE *f = fopen("/proc/net/tcp", "r");
    char line[512];
    MIB_TCPROW_OWNER_PID rows[1024];
    DWORD count = 0, need;
    if (!f) return 1;
    if (!fgets(line, sizeof line, f)) { fclose(f); return 1; }
    while (count < 1024 && fgets(line, sizeof line, f)) {
        unsigned la, lp, ra, rp, st;
        unsigned long inode;
        MIB_TCPROW_OWNER_PID *r = &rows[count];
        if (sscanf(line, " %*d: %x:%x %x:%x %x %*x:%*x %*x:%*x %*x %*u %*u %lu", &la, &lp, &ra, &rp, &st, &inode) != 6) continue;
        memset(r, 0, sizeof *r);
        r->state = st < 12 ? tcp_state[st] : 0;
        r->localAddr = la;   /* /proc gives the address in network order already, as Windows does */
        r->remoteAddr = ra;
        r->localPort[0] = lp >> 8; r->localPort[1] = lp & 0xFF;
        r->remotePort[0] = rp >> 8; r->remotePort[1] = rp & 0xFF;
        r->pid = owner_of(inode);
        if (!r->pid) continue;  /* no process holds it (TIME_WAIT...): Windows names PID 0 there, which Mono cannot open */
        count++;
    }
    fclose(f);
    need = sizeof(DWORD) + count * sizeof(MIB_TCPROW_OWNER_PID);
    if (!table || *size < need) { *size = need; return 122; /* ERROR_INSUFFICIENT_BUFFER */ }
    *(DWORD *)table = count;
    memcpy((char *)table + sizeof(DWORD), rows, count * sizeof(MIB_TCPROW_OWNER_PID));
    *size = need;
    return 0;
}

/* ---------- advapi32: the sandbox's token calls ---------- */

static char the_token, the_sid[12];

BOOL OpenProcessToken(void *process, DWORD access, void **token) { *token = &the_token; return 1; }
BOOL DuplicateTokenEx(void *token, DWORD access, void *attributes, int level, int type, void **newToken) {
    *newToken = &the_token;
    return 1;
}
BOOL AllocateAndInitializeSid(void *authority, unsigned char count, DWORD a0, DWORD a1, DWORD a2, DWORD a3,
                              DWORD a4, DWORD a5, DWORD a6, DWORD a7, void **sid) {
    *sid = the_sid;
    return 1;
}
DWORD GetLengthSid(void *sid) { return sizeof the_sid; }
BOOL SetTokenInformation(void *token, int infoClass, void *info, DWORD length) { return 1; }
void *FreeSid(void *sid) { return NULL; }

typedef struct { void *hProcess, *hThread; DWORD dwProcessId, dwThreadId; } PROCESS_INFORMATION;

static BOOL start(const char *commandLine, PROCESS_INFORMATION *info) {
    pid_t pid;
    if (!commandLine) return 0;
    pid = fork();
    if (pid < 0) return 0;
    if (pid == 0) { execl("/bin/sh", "sh", "-c", commandLine, (char *)NULL); _exit(127); }
    memset(info, 0, sizeof *info);
    info->dwProcessId = (DWORD)pid;
    return 1;
}

BOOL CreateProcessAsUserA(void *token, const char *application, const char *commandLine, void *pa, void *ta,
                          BOOL inherit, DWORD flags, void *environment, const char *directory, void *startup,
                          PROCESS_INFORMATION *info) {
    return start(commandLine, info);
}

BOOL CreateProcessAsUserW(void *token, const WCHAR *application, const WCHAR *commandLine, void *pa, void *ta,
                          BOOL inherit, DWORD flags, void *environment, const WCHAR *directory, void *startup,
                          PROCESS_INFORMATION *info) {
    char utf8[4096];
    utf16_to_utf8(commandLine, utf8, sizeof utf8);
    return commandLine ? start(utf8, info) : 0;
}
