/* Stand-in for the Windows DLL user32 on Linux, for Mono: only the calls that VelleLio and its
   controller make. A window whose procedure is set with SetWindowLong(GWL_WNDPROC) gets a Unix
   datagram socket in the temp folder; PostMessage from any process sends to that socket, and a
   thread of the owning process calls the procedure for each message, in the order posted.
   Registered message names are kept in one file in the temp folder, one name a line. */
#include <fcntl.h>
#include <limits.h>
#include <pthread.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <sys/file.h>
#include <sys/socket.h>
#include <sys/un.h>
#include <unistd.h>

#define GWL_WNDPROC (-4)
#define SM_CYCAPTION 4
#define SM_CXFRAME 32
#define SM_CYFRAME 33

typedef int32_t (*WNDPROC)(int32_t hwnd, int32_t msg, int32_t wParam, int32_t lParam);

struct message { int32_t hwnd, msg, wParam, lParam; };

struct window {
    int32_t hwnd;
    intptr_t proc;
    int fd;
    struct sockaddr_un addr;
    struct window *next;
};

static struct window *windows;
static pthread_mutex_t lock = PTHREAD_MUTEX_INITIALIZER;

static const char *temp_folder(void)
{
    const char *tmp = getenv("TMPDIR");
    return tmp != NULL && *tmp != '\0' ? tmp : "/tmp";
}

static void window_address(int32_t hwnd, struct sockaddr_un *addr)
{
    memset(addr, 0, sizeof *addr);
    addr->sun_family = AF_UNIX;
    snprintf(addr->sun_path, sizeof addr->sun_path, "%s/win32-hwnd-%08x", temp_folder(), (uint32_t)hwnd);
}

static struct window *find_window(int32_t hwnd)
{
    struct window *w;

    for (w = windows; w != NULL; w = w->next)
        if (w->hwnd == hwnd)
            return w;
    return NULL;
}

static void *message_loop(void *arg)
{
    struct window *w = arg;
    struct message m;
    intptr_t proc;

    /* Ends when recv fails: Mono interrupts the thread so that the process can exit. */
    while (recv(w->fd, &m, sizeof m, 0) == sizeof m) {
        pthread_mutex_lock(&lock);
        proc = w->proc;
        pthread_mutex_unlock(&lock);
        if (proc != 0)
            ((WNDPROC)proc)(m.hwnd, m.msg, m.wParam, m.lParam);
    }
    return NULL;
}

static struct window *open_window(int32_t hwnd)
{
    struct window *w = calloc(1, sizeof *w);
    pthread_t thread;

    w->hwnd = hwnd;
    window_address(hwnd, &w->addr);
    unlink(w->addr.sun_path);
    w->fd = socket(AF_UNIX, SOCK_DGRAM, 0);
    if (w->fd < 0 || bind(w->fd, (struct sockaddr *)&w->addr, sizeof w->addr) != 0
        || pthread_create(&thread, NULL, message_loop, w) != 0) {
        if (w->fd >= 0)
            close(w->fd);
        free(w);
        return NULL;
    }
    pthread_detach(thread);
    w->next = windows;
    windows = w;
    return w;
}

__attribute__((destructor)) static void close_windows(void)
{
    struct window *w;

    for (w = windows; w != NULL; w = w->next)
        unlink(w->addr.sun_path);
}

/* Fixed values of a standard desktop. */
int32_t GetSystemMetrics(int32_t index)
{
    switch (index) {
    case SM_CYCAPTION: return 23;
    case SM_CXFRAME: return 4;
    case SM_CYFRAME: return 4;
    default: return 0;
    }
}

/* The same ID, from 0xC000 on, for the same name (any case) in every process. */
uint32_t RegisterWindowMessage(const char *name)
{
    char path[PATH_MAX], line[256];
    uint32_t id = 0xC000;
    FILE *f;
    int fd;

    if (name == NULL || *name == '\0')
        return 0;
    snprintf(path, sizeof path, "%s/win32-messages", temp_folder());
    fd = open(path, O_RDWR | O_CREAT, 0666);
    if (fd < 0 || (f = fdopen(fd, "r+")) == NULL)
        return 0;
    flock(fd, LOCK_EX);
    while (fgets(line, sizeof line, f) != NULL) {
        line[strcspn(line, "\n")] = '\0';
        if (strcasecmp(line, name) == 0)
            break;
        id++;
    }
    if (feof(f)) {
        if (id > 0xFFFF)
            id = 0;
        else
            fprintf(f, "%s\n", name);
    }
    fclose(f);
    return id;
}

/* Nonzero when the message reached the window, 0 when there is no such window. */
int32_t PostMessage(int32_t hwnd, int32_t msg, int32_t wParam, int32_t lParam)
{
    struct message m = { hwnd, msg, wParam, lParam };
    struct sockaddr_un addr;
    int fd, sent;

    if (hwnd == 0 || (fd = socket(AF_UNIX, SOCK_DGRAM, 0)) < 0)
        return 0;
    window_address(hwnd, &addr);
    sent = sendto(fd, &m, sizeof m, 0, (struct sockaddr *)&addr, sizeof addr) == sizeof m;
    close(fd);
    return sent;
}

intptr_t GetWindowLong(int32_t hwnd, int32_t index)
{
    struct window *w;
    intptr_t proc = 0;

    pthread_mutex_lock(&lock);
    if (index == GWL_WNDPROC && (w = find_window(hwnd)) != NULL)
        proc = w->proc;
    pthread_mutex_unlock(&lock);
    return proc;
}

/* Sets the window's procedure and returns the one it had. */
intptr_t SetWindowLong(int32_t hwnd, int32_t index, intptr_t value)
{
    struct window *w;
    intptr_t old = 0;

    if (index != GWL_WNDPROC || hwnd == 0)
        return 0;
    pthread_mutex_lock(&lock);
    w = find_window(hwnd);
    if (w == NULL && value != 0)
        w = open_window(hwnd);
    if (w != NULL) {
        old = w->proc;
        w->proc = value;
    }
    pthread_mutex_unlock(&lock);
    return old;
}

int32_t CallWindowProc(intptr_t proc, int32_t hwnd, int32_t msg, int32_t wParam, int32_t lParam)
{
    return proc != 0 ? ((WNDPROC)proc)(hwnd, msg, wParam, lParam) : 0;
}
