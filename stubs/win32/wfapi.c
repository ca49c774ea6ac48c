/* Stands in for the Citrix server's virtual channel API (wfapi.dll, WFVirtualChannel*), a host
   part. Here a session's channel reaches the client side through a local socket: opening channel
   NAME of session ID connects to the named pipe "ICA<ID>_<NAME>" that the client end (the ICA
   virtual driver, or its stand-in) serves with System.IO.Pipes, whose Unix socket is
   $TMPDIR/CoreFxPipe_<pipe name>. WF_CURRENT_SESSION (-1) is session 0. The build compiles it to
   libwfapi.so beside each assembly, where Mono finds it for "wfapi.dll". */
#include <errno.h>
#include <poll.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include <sys/un.h>
#include <unistd.h>

typedef int32_t BOOL;

void *WFVirtualChannelOpen(void *hServer, uint32_t SessionId, const char *pVirtualName)
{
    struct sockaddr_un a;
    const char *tmp = getenv("TMPDIR");
    int fd;
    (void)hServer;
    if (SessionId == 0xFFFFFFFFu) SessionId = 0;
    memset(&a, 0, sizeof a);
    a.sun_family = AF_UNIX;
    snprintf(a.sun_path, sizeof a.sun_path, "%s/CoreFxPipe_ICA%u_%s", tmp && *tmp ? tmp : "/tmp", SessionId, pVirtualName);
    fd = socket(AF_UNIX, SOCK_STREAM, 0);
    if (fd < 0) return NULL;
    if (connect(fd, (struct sockaddr *)&a, sizeof a) != 0) { int e = errno; close(fd); errno = e; return NULL; }
    return (void *)(intptr_t)(fd + 1);
}

BOOL WFVirtualChannelClose(void *h)
{
    return close((int)(intptr_t)h - 1) == 0;
}

/* TRUE with 0 bytes when nothing came within TimeOut ms; FALSE once the client end is gone. */
BOOL WFVirtualChannelRead(void *h, uint32_t TimeOut, char *Buffer, uint32_t BufferSize, uint32_t *pBytesRead)
{
    struct pollfd p = { (int)(intptr_t)h - 1, POLLIN, 0 };
    ssize_t n;
    *pBytesRead = 0;
    if (poll(&p, 1, (int)TimeOut) == 0) return 1;
    n = recv(p.fd, Buffer, BufferSize, 0);
    if (n <= 0) { if (n == 0) errno = EPIPE; return 0; }
    *pBytesRead = (uint32_t)n;
    return 1;
}

BOOL WFVirtualChannelWrite(void *h, const char *Buffer, uint32_t Length, uint32_t *pBytesWritten)
{
    uint32_t done = 0;
    while (done < Length) {
        ssize_t n = send((int)(intptr_t)h - 1, Buffer + done, Length - done, MSG_NOSIGNAL);
        if (n <= 0) break;
        done += (uint32_t)n;
    }
    *pBytesWritten = done;
    return done == Length;
}
