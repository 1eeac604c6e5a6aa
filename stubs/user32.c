/* A stand-in for the Windows taskbar (user32), which is not to be had here: the calls jalvedor
 * makes to read the titles of the taskbar's windows. The windows are listed in the plain text
 * file that the environment variable TASKBAR_WINDOWS names, one a line: class, title and 1 or 0
 * for visible, separated by tabs. The file is read again at each enumeration; no file, no
 * windows. Strings are UTF-8, as Mono passes them. Built into libuser32.so. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>

#define TRAY 0x10
#define TASK_LIST 0x20
#define FIRST_WINDOW 0x100
#define MAX_WINDOWS 64

static char classes[MAX_WINDOWS][256], titles[MAX_WINDOWS][1024];
static int visible[MAX_WINDOWS], count;

typedef int (*enum_proc)(long hwnd, int lparam);

static int window(long hwnd)
{
    long i = hwnd - FIRST_WINDOW;
    return i >= 0 && i < count ? (int)i : -1;
}

static int copy_out(const char *text, char *buf, int size)
{
    int n = (int)strlen(text);
    if (size <= 0) return 0;
    if (n > size - 1) n = size - 1;
    memcpy(buf, text, n);
    buf[n] = 0;
    return n;
}

static void read_windows(void)
{
    const char *path = getenv("TASKBAR_WINDOWS");
    char line[1400], *title, *shown;
    FILE *f = path ? fopen(path, "r") : NULL;
    count = 0;
    while (f && count < MAX_WINDOWS && fgets(line, sizeof line, f)) {
        line[strcspn(line, "\r\n")] = 0;
        title = strchr(line, '\t');
        if (!title) continue;
        *title++ = 0;
        shown = strchr(title, '\t');
        if (shown) *shown++ = 0;
        snprintf(classes[count], sizeof classes[0], "%s", line);
        snprintf(titles[count], sizeof titles[0], "%s", title);
        visible[count++] = shown && atoi(shown) != 0;
    }
    if (f) fclose(f);
}

int FindWindowA(const char *class_name, const char *title)
{
    return class_name && strcasecmp(class_name, "Shell_TrayWnd") == 0 ? TRAY : 0;
}

long FindWindowExA(int parent, int after, const char *class_name, const char *title)
{
    return parent == TRAY && class_name && strcasecmp(class_name, "MSTaskListWClass") == 0 ? TASK_LIST : 0;
}

int EnumChildWindows(long parent, enum_proc proc, int lparam)
{
    int i;
    if (parent != TASK_LIST) return 0;
    read_windows();
    for (i = 0; i < count; i++)
        if (!proc(FIRST_WINDOW + i, lparam)) break;
    return 1;
}

int GetClassNameA(long hwnd, char *buf, int size)
{
    int i = window(hwnd);
    return i < 0 ? 0 : copy_out(classes[i], buf, size);
}

int GetWindowTextLengthA(long hwnd)
{
    int i = window(hwnd);
    return i < 0 ? 0 : (int)strlen(titles[i]);
}

int GetWindowTextA(long hwnd, char *buf, int size)
{
    int i = window(hwnd);
    return i < 0 ? copy_out("", buf, size) : copy_out(titles[i], buf, size);
}

int IsWindowVisible(long hwnd)
{
    int i = window(hwnd);
    return i >= 0 && visible[i];
}
