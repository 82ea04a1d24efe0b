/* Stand-in for the phone helper program: it takes the place of its "Phone Splash Screen" window
   by listening on that window's socket in the temp folder (see user32.c), prints each text it
   receives on a line of its own, and answers. It dials nothing. */
#include <stdio.h>
#include <stdlib.h>
#include <sys/socket.h>
#include <sys/un.h>
#include <unistd.h>

int main(void)
{
    struct sockaddr_un addr = { .sun_family = AF_UNIX };
    const char *tmp = getenv("TMPDIR");
    char text[4096];
    int fd = socket(AF_UNIX, SOCK_STREAM, 0);

    snprintf(addr.sun_path, sizeof addr.sun_path, "%s/Phone Splash Screen", tmp ? tmp : "/tmp");
    unlink(addr.sun_path);
    if (bind(fd, (struct sockaddr *)&addr, sizeof addr) != 0 || listen(fd, 8) != 0) {
        perror(addr.sun_path);
        return 1;
    }
    for (;;) {
        int client = accept(fd, NULL, NULL);
        size_t len = 0;
        ssize_t n;

        if (client < 0) continue;
        while (len < sizeof text && (n = recv(client, text + len, sizeof text - len, 0)) > 0) len += n;
        /* Finding the window and asking its process id connect without sending anything. */
        if (len > 0) {
            printf("%.*s\n", (int)len, text);
            fflush(stdout);
        }
        send(client, "1", 1, MSG_NOSIGNAL);
        close(client);
    }
}
