/* Stand-in for Windows' user32: the three calls NetDialer makes to reach the phone helper's
   window. A window is a Unix socket in the temp folder named after the window's title, and its
   handle is its place in the list of titles found so far. */
#define _GNU_SOURCE
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/socket.h>
#include <sys/un.h>
#include <unistd.h>

#define WM_COPYDATA 0x4A

typedef struct { intptr_t dwData; int cbData; const char *lpData; } COPYDATASTRUCT;

static char titles[16][100];
static int found;

/* Connects to the window's socket; -1 when nothing listens there. */
static int connect_window(int hWnd)
{
    struct sockaddr_un addr = { .sun_family = AF_UNIX };
    const char *tmp = getenv("TMPDIR");
    int fd;

    if (hWnd < 1 || hWnd > found) return -1;
    snprintf(addr.sun_path, sizeof addr.sun_path, "%s/%s", tmp ? tmp : "/tmp", titles[hWnd - 1]);
    fd = socket(AF_UNIX, SOCK_STREAM, 0);
    if (fd >= 0 && connect(fd, (struct sockaddr *)&addr, sizeof addr) == 0) return fd;
    if (fd >= 0) close(fd);
    return -1;
}

int FindWindowA(int lpClassName, const char *lpWindowName)
{
    int hWnd, fd;

    for (hWnd = 1; hWnd <= found && strcmp(titles[hWnd - 1], lpWindowName) != 0; hWnd++) ;
    if (hWnd > found) {
        if (found == 16) return 0;
        snprintf(titles[found++], sizeof titles[0], "%s", lpWindowName);
    }
    fd = connect_window(hWnd);
    if (fd < 0) return 0;
    close(fd);
    return hWnd;
}

int GetWindowThreadProcessId(int hWnd, int *lpdwProcessId)
{
    struct ucred cred = { 0 };
    socklen_t len = sizeof cred;
    int fd = connect_window(hWnd);

    *lpdwProcessId = 0;
    if (fd < 0) return 0;
    getsockopt(fd, SOL_SOCKET, SO_PEERCRED, &cred, &len);
    close(fd);
    *lpdwProcessId = cred.pid;
    return cred.pid;
}

/* Sends the copy and returns once the window has answered, as SendMessage blocks until the
   window has handled the message. */
int SendMessage(intptr_t hWnd, int Msg, intptr_t wParam, COPYDATASTRUCT *lParam)
{
    char answer;
    int sent = 0, fd;

    if (Msg != WM_COPYDATA || (fd = connect_window((int)hWnd)) < 0) return 0;
    while (sent < lParam->cbData) {
        ssize_t n = send(fd, lParam->lpData + sent, lParam->cbData - sent, MSG_NOSIGNAL);
        if (n <= 0) break;
        sent += n;
    }
    shutdown(fd, SHUT_WR);
    sent = recv(fd, &answer, 1, 0) == 1;
    close(fd);
    return sent;
}
