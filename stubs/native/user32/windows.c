/* Stand-in for the user32 calls with which the Revit add-in's dialog hooks (057 Hooks.cs, over ProjectPlugin's
 * WinHooks) find and drive the host's dialogs: an in-memory table of windows (parent, dialog item id, visibility,
 * window procedure, class and title, the thread that made it) and the thread's hooks; a CBT hook is called when a
 * top-level window is shown (activated). A window of Mono's Windows Forms (the host's main window) is a window too,
 * and may be a parent in the table. The Office add-in (045) finds the application's window by its title (FindWindowEx)
 * and checks that it is its own process's and enabled. A window of Windows Forms may be subclassed too (the Revit
 * add-in's hook on the host's main window): SendMessage then hands its messages to that procedure first, whose
 * original procedure is Windows Forms' own (forms_window_proc, user32.c). The CAD plug-in's file dialog hook sets and
 * reads a dialog's texts, and its messages go to the window's procedure at once. No drawing, no message queue. Handles
 * are table slots above WINDOW_BASE. */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <stdint.h>
#include <strings.h>
#include <unistd.h>
#include <sys/syscall.h>

#define MAX_WINDOWS 1024
#define MAX_HOOKS 64
#define WINDOW_BASE 0x10000
#define WS_CHILD 0x40000000u
#define WS_VISIBLE 0x10000000u
#define WS_DISABLED 0x08000000u
#define WH_CBT 5
#define HCBT_ACTIVATE 5
#define GWL_WNDPROC (-4)
#define GWL_STYLE (-16)

typedef intptr_t (*HOOKPROC)(int code, uintptr_t wParam, intptr_t lParam);
typedef intptr_t (*WNDPROC)(uintptr_t hWnd, uint32_t msg, uintptr_t wParam, intptr_t lParam);
typedef int (*WNDENUMPROC)(uintptr_t hWnd, intptr_t lParam);

struct window { int used; uintptr_t parent; intptr_t id; uint32_t style; WNDPROC proc; char cls[64]; char title[256]; uint32_t thread; };
struct hook { int used; int type; HOOKPROC proc; };

static struct window windows[MAX_WINDOWS];
static struct hook hooks[MAX_HOOKS];

/* Windows of Windows Forms given a window procedure of their own (subclassed), with that procedure. */
#define MAX_SUBCLASSED 16
static struct { uintptr_t hWnd; WNDPROC proc; } subclassed[MAX_SUBCLASSED];

intptr_t forms_window_proc(uintptr_t hWnd, uint32_t msg, uintptr_t wParam, intptr_t lParam);

static struct window *find(uintptr_t hWnd)
{
    if (hWnd < WINDOW_BASE || hWnd - WINDOW_BASE >= MAX_WINDOWS || !windows[hWnd - WINDOW_BASE].used)
        return 0;
    return &windows[hWnd - WINDOW_BASE];
}

/* Whether Mono's Windows Forms holds the window (System.Windows.Forms.Hwnd.ObjectFromHandle, through Mono's
 * embedding API, found in the running process). */
static int forms_window(uintptr_t hWnd)
{
    void *(*image_loaded)(const char *) = dlsym(RTLD_DEFAULT, "mono_image_loaded");
    void *(*class_from_name)(void *, const char *, const char *) = dlsym(RTLD_DEFAULT, "mono_class_from_name");
    void *(*method_from_name)(void *, const char *, int) = dlsym(RTLD_DEFAULT, "mono_class_get_method_from_name");
    void *(*runtime_invoke)(void *, void *, void **, void **) = dlsym(RTLD_DEFAULT, "mono_runtime_invoke");
    void *image = image_loaded ? image_loaded("System.Windows.Forms") : 0;
    void *hwnd = image && class_from_name ? class_from_name(image, "System.Windows.Forms", "Hwnd") : 0;
    void *method = hwnd && method_from_name ? method_from_name(hwnd, "ObjectFromHandle", 1) : 0;
    void *exception = 0, *args[1] = { &hWnd };
    return method && runtime_invoke && runtime_invoke(method, 0, args, &exception) && !exception;
}

/* A UTF-16 name as UTF-8 (cut to the size), as the callers that find windows marshal theirs. */
static void utf8(char *out, int size, const uint16_t *s)
{
    int o = 0;
    for (; s && *s && o < size - 3; s++)
        if (*s < 0x80) out[o++] = (char)*s;
        else if (*s < 0x800) { out[o++] = 0xC0 | (*s >> 6); out[o++] = 0x80 | (*s & 0x3F); }
        else { out[o++] = 0xE0 | (*s >> 12); out[o++] = 0x80 | ((*s >> 6) & 0x3F); out[o++] = 0x80 | (*s & 0x3F); }
    out[o] = 0;
}

/* What a window of the table does with a message it gets: nothing (the host's windows do not draw here). */
static intptr_t default_proc(uintptr_t hWnd, uint32_t msg, uintptr_t wParam, intptr_t lParam) { return 0; }

/* A child window's menu argument is its dialog item id; its parent a window of the table or of Windows Forms. */
uintptr_t CreateWindowExW(uint32_t exStyle, const uint16_t *className, const uint16_t *windowName, uint32_t style,
                          int x, int y, int width, int height, uintptr_t parent, intptr_t menu, void *instance, void *param)
{
    int i;
    if (parent && !find(parent) && !forms_window(parent))
        return 0;
    for (i = 0; i < MAX_WINDOWS; i++)
        if (!windows[i].used) {
            windows[i].used = 1;
            windows[i].parent = parent;
            windows[i].id = (style & WS_CHILD) ? menu : 0;
            windows[i].style = style;
            windows[i].proc = default_proc;
            utf8(windows[i].cls, sizeof windows[i].cls, className);
            utf8(windows[i].title, sizeof windows[i].title, windowName);
            windows[i].thread = (uint32_t)syscall(SYS_gettid);
            return WINDOW_BASE + i;
        }
    return 0;
}

int DestroyWindow(uintptr_t hWnd)
{
    int i;
    struct window *w = find(hWnd);
    if (!w)
        return 0;
    for (i = 0; i < MAX_WINDOWS; i++)
        if (windows[i].used && windows[i].parent == hWnd)
            DestroyWindow(WINDOW_BASE + i);
    w->used = 0;
    return 1;
}

int IsWindow(uintptr_t hWnd) { return find(hWnd) != 0 || forms_window(hWnd); }

/* A window takes input unless made with the disabled style; a window of Windows Forms does. */
int IsWindowEnabled(uintptr_t hWnd)
{
    struct window *w = find(hWnd);
    return w ? !(w->style & WS_DISABLED) : forms_window(hWnd);
}

/* Every window of the table below the parent (children, their children, ...) until the callback answers 0. */
int EnumChildWindows(uintptr_t parent, WNDENUMPROC proc, intptr_t lParam)
{
    int i;
    struct window *w;
    for (i = 0; i < MAX_WINDOWS; i++)
        for (w = windows[i].used ? &windows[i] : 0; w; w = find(w->parent))
            if (w->parent == parent) {
                if (!proc(WINDOW_BASE + i, lParam))
                    return 1;
                break;
            }
    return 1;
}

/* The window procedure (GWL_WNDPROC) and the style (GWL_STYLE) of a window of the table; a window of Windows Forms
 * has its procedure (the one it was subclassed with, else Windows Forms' own); 0 otherwise. */
intptr_t GetWindowLongPtr(uintptr_t hWnd, int index)
{
    int i;
    struct window *w = find(hWnd);
    if (!w && index == GWL_WNDPROC && forms_window(hWnd)) {
        for (i = 0; i < MAX_SUBCLASSED; i++)
            if (subclassed[i].hWnd == hWnd)
                return (intptr_t)subclassed[i].proc;
        return (intptr_t)forms_window_proc;
    }
    if (!w)
        return 0;
    return index == GWL_WNDPROC ? (intptr_t)w->proc : index == GWL_STYLE ? (intptr_t)w->style : 0;
}

/* Sets the window procedure (subclassing) or the style; the value before. A window of Windows Forms given back its
 * own procedure is no longer subclassed. */
intptr_t SetWindowLongPtr(uintptr_t hWnd, int index, intptr_t value)
{
    int i, free = -1;
    intptr_t old = GetWindowLongPtr(hWnd, index);
    struct window *w = find(hWnd);
    if (w && index == GWL_WNDPROC)
        w->proc = (WNDPROC)value;
    else if (w && index == GWL_STYLE)
        w->style = (uint32_t)value;
    else if (!w && old && index == GWL_WNDPROC) {
        for (i = 0; i < MAX_SUBCLASSED && subclassed[i].hWnd != hWnd; i++)
            if (free < 0 && !subclassed[i].hWnd)
                free = i;
        if (i < MAX_SUBCLASSED)
            free = i;
        if (free >= 0) {
            subclassed[free].hWnd = value == (intptr_t)forms_window_proc ? 0 : hWnd;
            subclassed[free].proc = (WNDPROC)value;
        }
    }
    return old;
}

intptr_t CallWindowProc(WNDPROC proc, uintptr_t hWnd, uint32_t msg, uintptr_t wParam, intptr_t lParam)
{
    return proc ? proc(hWnd, msg, wParam, lParam) : 0;
}

/* Visible when it and all its parents have the visible style. */
int IsWindowVisible(uintptr_t hWnd)
{
    struct window *w = find(hWnd);
    for (; w; w = find(w->parent))
        if (!(w->style & WS_VISIBLE))
            return 0;
        else if (!w->parent)
            return 1;
    return 0;
}

uintptr_t GetDlgItem(uintptr_t hDlg, int id)
{
    int i;
    if (!find(hDlg))
        return 0;
    for (i = 0; i < MAX_WINDOWS; i++)
        if (windows[i].used && windows[i].parent == hDlg && windows[i].id == id)
            return WINDOW_BASE + i;
    return 0;
}

/* SW_HIDE (0) hides, any other command shows; a top-level window shown is activated: the CBT hooks see it. A window
 * of Windows Forms shown (a form, which the host shows itself) is activated too. */
int ShowWindow(uintptr_t hWnd, int cmdShow)
{
    int i, wasVisible;
    struct window *w = find(hWnd);
    if (!w && cmdShow != 0 && forms_window(hWnd))
        for (i = 0; i < MAX_HOOKS; i++)
            if (hooks[i].used && hooks[i].type == WH_CBT)
                hooks[i].proc(HCBT_ACTIVATE, hWnd, 0);
    if (!w)
        return 0;
    wasVisible = (w->style & WS_VISIBLE) != 0;
    if (cmdShow == 0)
        w->style &= ~WS_VISIBLE;
    else
        w->style |= WS_VISIBLE;
    if (cmdShow != 0 && !w->parent)
        for (i = 0; i < MAX_HOOKS; i++)
            if (hooks[i].used && hooks[i].type == WH_CBT)
                hooks[i].proc(HCBT_ACTIVATE, hWnd, 0);
    return wasVisible;
}

void *SetWindowsHookExA(int idHook, HOOKPROC proc, void *module, uint32_t threadId)
{
    int i;
    for (i = 0; i < MAX_HOOKS; i++)
        if (!hooks[i].used) {
            hooks[i].used = 1;
            hooks[i].type = idHook;
            hooks[i].proc = proc;
            return (void *)(intptr_t)(i + 1);
        }
    return 0;
}

int UnhookWindowsHookEx(void *hook)
{
    intptr_t i = (intptr_t)hook - 1;
    if (i < 0 || i >= MAX_HOOKS || !hooks[i].used)
        return 0;
    hooks[i].used = 0;
    return 1;
}

/* Every hook of the chain is called by ShowWindow in turn, so there is no next one to call here. */
intptr_t CallNextHookEx(void *hook, int code, uintptr_t wParam, intptr_t lParam) { return 0; }

/* The next window of the table after childAfter (from the first when 0) below the parent (0: the top-level windows)
 * whose class and title are those given (either may be null: any); 0 when there is none. */
uintptr_t FindWindowEx(uintptr_t parent, uintptr_t childAfter, const char *cls, const char *title)
{
    int i = find(childAfter) ? (int)(childAfter - WINDOW_BASE) + 1 : 0;
    for (; i < MAX_WINDOWS; i++)
        if (windows[i].used && windows[i].parent == parent && (!cls || !strcasecmp(cls, windows[i].cls))
            && (!title || !strcasecmp(title, windows[i].title)))
            return WINDOW_BASE + i;
    return 0;
}

/* The thread that made a window of the table, and its process (this one); 0 for another window. */
uint32_t GetWindowThreadProcessId(uintptr_t hWnd, uint32_t *processId)
{
    struct window *w = find(hWnd);
    if (processId)
        *processId = w ? (uint32_t)getpid() : 0;
    return w ? w->thread : 0;
}

/* A UTF-8 name of the table as UTF-16, cut to the size; its length. */
static int utf16(uint16_t *out, int size, const char *s)
{
    int o = 0;
    const unsigned char *p = (const unsigned char *)s;
    while (*p && o < size - 1) {
        if (*p < 0x80) out[o++] = *p++;
        else if ((*p & 0xE0) == 0xC0 && p[1]) { out[o++] = (uint16_t)(((p[0] & 0x1F) << 6) | (p[1] & 0x3F)); p += 2; }
        else if (p[1] && p[2]) { out[o++] = (uint16_t)(((p[0] & 0x0F) << 12) | ((p[1] & 0x3F) << 6) | (p[2] & 0x3F)); p += 3; }
        else break;
    }
    if (size > 0)
        out[o] = 0;
    return o;
}

/* The text (title) and class of a window of the table, which the CAD plug-in's file dialog hook sets and reads. */
int SetWindowTextW(uintptr_t hWnd, const uint16_t *text)
{
    struct window *w = find(hWnd);
    if (!w)
        return 0;
    utf8(w->title, sizeof w->title, text);
    return 1;
}

int GetWindowTextW(uintptr_t hWnd, uint16_t *text, int maxCount)
{
    struct window *w = find(hWnd);
    if (!w) {
        if (maxCount > 0)
            text[0] = 0;
        return 0;
    }
    return utf16(text, maxCount, w->title);
}

int GetWindowTextLengthW(uintptr_t hWnd)
{
    uint16_t text[256];
    return GetWindowTextW(hWnd, text, 256);
}

int GetClassNameW(uintptr_t hWnd, uint16_t *name, int maxCount)
{
    struct window *w = find(hWnd);
    return w ? utf16(name, maxCount, w->cls) : 0;
}

/* A message to a window of the table goes to its window procedure at once (there is no message queue): 1 and its
 * answer; 0 for another window. */
int table_message(uintptr_t hWnd, uint32_t msg, intptr_t wParam, intptr_t lParam, intptr_t *answer)
{
    struct window *w = find(hWnd);
    if (!w)
        return 0;
    *answer = w->proc(hWnd, msg, (uintptr_t)wParam, lParam);
    return 1;
}
