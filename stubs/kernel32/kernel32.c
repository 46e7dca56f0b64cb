/*
 * Stand-in for the named-pipe calls of kernel32, a Windows library that is not to be had here.
 * A message-mode pipe becomes a Unix-domain socket of type SOCK_SEQPACKET, which keeps message
 * boundaries too. Its file is named by the last part of the pipe name (\\.\pipe\NAME gives NAME)
 * in the folder that the environment variable PIPE_DIR names, else TMPDIR, else /tmp.
 * A pipe handle is the listening socket; the client that ConnectNamedPipe accepted is kept beside
 * it until DisconnectNamedPipe.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>
#include <sys/socket.h>
#include <sys/un.h>

#define MAX_HANDLES 1024

static int client_of[MAX_HANDLES]; /* accepted client descriptor + 1; 0 while none */

static int client(int h)
{
    return (h >= 0 && h < MAX_HANDLES && client_of[h] > 0) ? client_of[h] - 1 : h;
}

int CreateNamedPipeA(const char *name, int open_mode, int pipe_mode, int max_instances,
                     int out_size, int in_size, int timeout, void *security)
{
    struct sockaddr_un addr;
    const char *base = strrchr(name, '\\');
    const char *dir = getenv("PIPE_DIR");
    int fd;

    if (!dir || !*dir) dir = getenv("TMPDIR");
    if (!dir || !*dir) dir = "/tmp";
    memset(&addr, 0, sizeof addr);
    addr.sun_family = AF_UNIX;
    if (snprintf(addr.sun_path, sizeof addr.sun_path, "%s/%s", dir, base ? base + 1 : name)
        >= (int)sizeof addr.sun_path)
        return -1;

    fd = socket(AF_UNIX, SOCK_SEQPACKET, 0);
    if (fd < 0) return -1;
    unlink(addr.sun_path); /* a pipe left by an ended server is gone on Windows too */
    if (fd >= MAX_HANDLES || bind(fd, (struct sockaddr *)&addr, sizeof addr) < 0
        || listen(fd, max_instances) < 0) {
        close(fd);
        return -1;
    }
    client_of[fd] = 0;
    return fd;
}

int ConnectNamedPipe(int h, int overlapped)
{
    int fd;

    if (h < 0 || h >= MAX_HANDLES) return 0;
    if (client_of[h] > 0) return 1;
    fd = accept(h, NULL, NULL);
    if (fd < 0) return 0;
    client_of[h] = fd + 1;
    return 1;
}

int DisconnectNamedPipe(int h)
{
    if (h < 0 || h >= MAX_HANDLES || client_of[h] == 0) return 0;
    close(client_of[h] - 1);
    client_of[h] = 0;
    return 1;
}

int ReadFile(int h, void *buffer, int count, int *read, int overlapped)
{
    ssize_t n = recv(client(h), buffer, count, 0);

    *read = n > 0 ? (int)n : 0;
    return n >= 0;
}

int WriteFile(int h, const void *buffer, int count, int *written, int overlapped)
{
    ssize_t n = send(client(h), buffer, count, MSG_NOSIGNAL);

    *written = n > 0 ? (int)n : 0;
    return n >= 0;
}

int FlushFileBuffers(int h)
{
    return h >= 0; /* a socket's sends are already on their way */
}

int CloseHandle(int h)
{
    DisconnectNamedPipe(h);
    return close(h) == 0;
}
