/*
 * Stand-in for what reports new processes on Windows (the driver and the service that write to the program's
 * pipe): writes one message in the program's format (UTF-16LE: image path, command line, PID, separated by LF)
 * to the pipe played by winapi.c, and prints the reply it reads back. It waits up to 5 s for the pipe to be there
 * and up to $BRASAVIK_SENDER_TIMEOUT seconds (default 30) for the reply, else prints "no reply" and exits with 1.
 *   usage: sender PIPE-NAME IMAGE-PATH COMMAND-LINE PID     (PIPE-NAME as the program names it, "" too)
 *          sender PIPE-NAME --raw TEXT                       (TEXT sent as it is)
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include <sys/time.h>
#include <sys/un.h>
#include <unistd.h>

/* UTF-8 -> UTF-16LE; returns the byte count */
static size_t to_utf16le(const char *in, unsigned char *out, size_t size) {
    size_t n = 0;
    while (*in && n + 2 <= size) {
        unsigned c = (unsigned char)*in++;
        if (c >= 0xE0) { c = (c & 0x0F) << 12; c |= (*in++ & 0x3F) << 6; c |= *in++ & 0x3F; }
        else if (c >= 0xC0) { c = (c & 0x1F) << 6; c |= *in++ & 0x3F; }
        out[n++] = c & 0xFF;
        out[n++] = c >> 8;
    }
    return n;
}

int main(int argc, char **argv) {
    char text[4096], path[108];
    unsigned char message[8192], reply[8192];
    const char *dir = getenv("BRASAVIK_PIPE_DIR"), *timeout = getenv("BRASAVIK_SENDER_TIMEOUT"), *name;
    struct timeval wait = { .tv_sec = timeout && *timeout ? atoi(timeout) : 30 };
    struct sockaddr_un addr = { .sun_family = AF_UNIX };
    ssize_t n, i;
    int fd, tries;

    if (argc == 4 && !strcmp(argv[2], "--raw")) snprintf(text, sizeof text, "%s", argv[3]);
    else if (argc == 5) snprintf(text, sizeof text, "%s\n%s\n%s", argv[2], argv[3], argv[4]);
    else { fprintf(stderr, "usage: sender PIPE-NAME IMAGE-PATH COMMAND-LINE PID | sender PIPE-NAME --raw TEXT\n"); return 2; }

    name = strrchr(argv[1], '\\') ? strrchr(argv[1], '\\') + 1 : argv[1];
    snprintf(path, sizeof path, "%s/brasavik-pipe-%s", dir && *dir ? dir : "/tmp", name);
    memcpy(addr.sun_path, path, sizeof addr.sun_path - 1);
    fd = socket(AF_UNIX, SOCK_SEQPACKET, 0);
    for (tries = 0; fd >= 0 && connect(fd, (struct sockaddr *)&addr, sizeof addr) && tries < 50; tries++) usleep(100000);
    if (fd < 0 || tries == 50) { perror(path); return 1; }
    setsockopt(fd, SOL_SOCKET, SO_RCVTIMEO, &wait, sizeof wait);
    if (send(fd, message, to_utf16le(text, message, sizeof message), 0) < 0) { perror("send"); return 1; }
    n = recv(fd, reply, sizeof reply, 0);
    if (n < 0) { printf("no reply\n"); return 1; }
    printf("reply (%zd bytes): \"", n);
    for (i = 0; i + 1 < n; i += 2) {
        unsigned c = reply[i] | reply[i + 1] << 8;
        if (c < 0x80) putchar(c); else printf("\\u%04x", c);
    }
    printf("\"\n");
    close(fd);
    return 0;
}
