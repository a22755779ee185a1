/* Stand-in for the Pocket PC device emulator program, for the plugin to start, embed, type into
 * and save. Cold boot:  DeviceEmulator "image" /s "state" /video WxHx16 /vmname "title"
 *                       /sharedfolder "folder" [/p adapter] [/u0 port] [/u1 port] [/u2 port]
 * opens a window of the /video size titled by /vmname that shows these settings. Started with
 * only /s it restores them, and the text typed before, from that state file. Messages come as
 * X ClientMessages (see user32.c): WM_CHAR types a character, WM_COMMAND 40001 saves the state
 * to the /s file and exits. It also exits when its window is destroyed. */
#include <X11/Xlib.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>

#define WM_CHAR 0x102
#define WM_COMMAND 0x111
#define ID_SAVE_STATE 40001

static const char *keys[] = {"image", "video", "vmname", "sharedfolder", "p", "u0", "u1", "u2", "typed"};
enum { IMAGE, VIDEO, VMNAME, SHAREDFOLDER, NETWORK, U0, U1, U2, TYPED, NKEYS };
static char settings[NKEYS][1024];

static int key_index(const char *key)
{
    int i;
    for (i = 0; i < NKEYS; i++)
        if (strcmp(keys[i], key) == 0)
            return i;
    return -1;
}

static void set(int i, const char *value)
{
    snprintf(settings[i], sizeof settings[i], "%s", value);
}

/* Windows paths come with backslashes. */
static char *unix_path(char *path)
{
    char *c;
    for (c = path; *c; c++)
        if (*c == '\\')
            *c = '/';
    return path;
}

static int restore(const char *file)
{
    char line[1200], *eq;
    FILE *f = fopen(file, "r");
    if (!f)
        return 0;
    while (fgets(line, sizeof line, f)) {
        line[strcspn(line, "\n")] = 0;
        if ((eq = strchr(line, '=')) && (*eq = 0, key_index(line) >= 0))
            set(key_index(line), eq + 1);
    }
    fclose(f);
    return 1;
}

static int save(const char *file)
{
    int i;
    FILE *f = fopen(file, "w");
    if (!f)
        return 0;
    for (i = 0; i < NKEYS; i++)
        fprintf(f, "%s=%s\n", keys[i], settings[i]);
    return fclose(f) == 0;
}

/* A character as UTF-8 at the end of the typed text. */
static void type_char(unsigned long c)
{
    char *t = settings[TYPED];
    size_t n = strlen(t);
    if (n + 4 >= sizeof settings[TYPED])
        return;
    if (c < 0x80) {
        t[n++] = (char)c;
    } else if (c < 0x800) {
        t[n++] = (char)(0xC0 | c >> 6);
        t[n++] = (char)(0x80 | (c & 0x3F));
    } else {
        t[n++] = (char)(0xE0 | c >> 12);
        t[n++] = (char)(0x80 | (c >> 6 & 0x3F));
        t[n++] = (char)(0x80 | (c & 0x3F));
    }
    t[n] = 0;
}

static void draw(Display *d, Window w, GC gc, const char *restored)
{
    static const char *labels[] = {"image: ", "video: ", "title: ", "shared folder: ", "network /p: ",
                                   "serial /u0: ", "serial /u1: ", "serial /u2: ", "typed: "};
    char line[1100];
    int i, y = 49 + 20;
    XClearWindow(d, w);
    XDrawString(d, w, gc, 8, 20, "Device emulator stand-in", 24);
    for (i = 0; i < NKEYS; i++, y += 16) {
        snprintf(line, sizeof line, "%s%.1023s", labels[i], settings[i]);
        XDrawString(d, w, gc, 8, y, line, strlen(line));
    }
    if (restored) {
        snprintf(line, sizeof line, "restored from %s", restored);
        XDrawString(d, w, gc, 8, y, line, strlen(line));
    }
}

int main(int argc, char **argv)
{
    char *state = NULL;
    const char *restored = NULL;
    int i, key, width = 240, height = 320;
    Display *d;
    Window w;
    GC gc;
    Atom message;
    XEvent ev;

    for (i = 1; i < argc; i++) {
        if (strcmp(argv[i], "/s") == 0 && i + 1 < argc)
            state = unix_path(argv[++i]);
        else if (argv[i][0] == '/' && (key = key_index(argv[i] + 1)) > IMAGE && key < TYPED && i + 1 < argc)
            set(key, argv[++i]);
        else if (strcmp(argv[i], "/memsize") == 0)
            i++;
        else if (strcmp(argv[i], "/nosecurityprompt") != 0)
            set(IMAGE, unix_path(argv[i]));
    }
    if (!settings[IMAGE][0]) {
        if (!state || !restore(state)) {
            fprintf(stderr, "DeviceEmulator: no image and no saved state to restore\n");
            return 1;
        }
        restored = state;
    }
    sscanf(settings[VIDEO], "%dx%d", &width, &height);

    if (!(d = XOpenDisplay(NULL))) {
        fprintf(stderr, "DeviceEmulator: cannot open the display\n");
        return 1;
    }
    /* X gives a new client the slot, and so the window id, of the emulator that exited before; a
     * new Windows window gets a new handle, which the plugin relies on. Ids are skipped by the pid
     * (XNoOp's sync handler readies the next id). */
    for (i = getpid() & 0xffff; i > 0; i--) {
        XAllocID(d);
        XNoOp(d);
    }
    w = XCreateSimpleWindow(d, DefaultRootWindow(d), 0, 0, width, height, 0, BlackPixel(d, 0), WhitePixel(d, 0));
    XStoreName(d, w, settings[VMNAME]);
    XSelectInput(d, w, ExposureMask | StructureNotifyMask);
    gc = XCreateGC(d, w, 0, NULL);
    XSetForeground(d, gc, BlackPixel(d, 0));
    message = XInternAtom(d, "USER32_MESSAGE", False);
    XMapWindow(d, w);

    for (;;) {
        XNextEvent(d, &ev);
        if (ev.type == Expose && ev.xexpose.count == 0) {
            draw(d, w, gc, restored);
        } else if (ev.type == DestroyNotify && ev.xdestroywindow.window == w) {
            return 0;
        } else if (ev.type == ClientMessage && ev.xclient.message_type == message) {
            if (ev.xclient.data.l[0] == WM_CHAR) {
                type_char((unsigned long)ev.xclient.data.l[1]);
                draw(d, w, gc, restored);
            } else if (ev.xclient.data.l[0] == WM_COMMAND && ev.xclient.data.l[1] == ID_SAVE_STATE) {
                if (!state || !save(state))
                    fprintf(stderr, "DeviceEmulator: cannot save the state to %s\n", state ? state : "(no /s)");
                XCloseDisplay(d);
                return 0;
            }
        }
    }
}
