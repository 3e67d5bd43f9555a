/*
 * Stand-in for Windows' user32.dll keyboard hook, for running GlobalHotkey under Mono on an
 * X server. It holds only the functions that GlobalHook calls. SetWindowsHookExW records
 * every key press and release on the display with the X RECORD extension, translates the X
 * key to its Windows virtual key code and calls the hook procedure with WM_KEYDOWN or
 * WM_KEYUP. A recorded X key cannot be swallowed: what the hook procedure returns is ignored.
 * Build: gcc -shared -fPIC -o stubs/libuser32.so stubs/user32.c -lXtst -lX11 -lpthread
 */
#include <X11/XKBlib.h>
#include <X11/keysym.h>
#include <X11/extensions/record.h>
#include <pthread.h>
#include <stdint.h>

#define WH_KEYBOARD_LL 13
#define WM_KEYDOWN 0x100
#define WM_KEYUP 0x101

typedef intptr_t (*HOOKPROC)(int nCode, uintptr_t wParam, intptr_t lParam);

typedef struct {
    uint32_t vkCode, scanCode, flags, time;
    uintptr_t dwExtraInfo;
} KBDLLHOOKSTRUCT;

static Display *control_display, *record_display;
static XRecordContext record_context;
static pthread_t record_thread;
static HOOKPROC hook_proc;
static unsigned char virtual_key_of[256];   /* X key code -> virtual key code */
static volatile unsigned char key_down[256]; /* virtual key code -> held */

static int virtual_key(KeySym plain, KeySym shifted)
{
    if (shifted >= XK_KP_0 && shifted <= XK_KP_9) return 96 + (int)(shifted - XK_KP_0);
    if (plain >= XK_a && plain <= XK_z) return 'A' + (int)(plain - XK_a);
    if (plain >= XK_0 && plain <= XK_9) return '0' + (int)(plain - XK_0);
    if (plain >= XK_F1 && plain <= XK_F12) return 112 + (int)(plain - XK_F1);
    switch (plain) {
    case XK_Tab: return 9;
    case XK_Return: case XK_KP_Enter: return 13;
    case XK_Escape: return 27;
    case XK_space: return 32;
    case XK_Prior: return 33;
    case XK_Next: return 34;
    case XK_End: return 35;
    case XK_Home: return 36;
    case XK_Left: return 37;
    case XK_Up: return 38;
    case XK_Right: return 39;
    case XK_Down: return 40;
    case XK_Insert: return 45;
    case XK_Delete: return 46;
    case XK_KP_Multiply: return 106;
    case XK_KP_Add: return 107;
    case XK_KP_Subtract: return 109;
    case XK_KP_Delete: case XK_KP_Decimal: return 110;
    case XK_KP_Divide: return 111;
    case XK_Shift_L: return 160;
    case XK_Shift_R: return 161;
    case XK_Control_L: return 162;
    case XK_Control_R: return 163;
    case XK_Alt_L: return 164;
    case XK_Alt_R: return 165;
    case XK_semicolon: return 186;
    case XK_equal: return 187;
    case XK_comma: return 188;
    case XK_minus: return 189;
    case XK_period: return 190;
    case XK_slash: return 191;
    case XK_grave: return 192;
    case XK_bracketleft: return 219;
    case XK_backslash: return 220;
    case XK_bracketright: return 221;
    case XK_apostrophe: return 222;
    }
    return 0;
}

/* Runs on the recording connection: no Xlib call on a display may be made from here. */
static void on_record(XPointer closure, XRecordInterceptData *data)
{
    (void)closure;
    if (data->category == XRecordFromServer) {
        int type = data->data[0] & 0x7f;
        int vk = virtual_key_of[data->data[1]];
        if (vk && (type == KeyPress || type == KeyRelease)) {
            KBDLLHOOKSTRUCT key = { vk, data->data[1] - 8, type == KeyRelease ? 0x80 : 0, data->server_time, 0 };
            key_down[vk] = type == KeyPress;
            hook_proc(0, type == KeyPress ? WM_KEYDOWN : WM_KEYUP, (intptr_t)&key);
        }
    }
    XRecordFreeData(data);
}

static void *record_keys(void *unused)
{
    (void)unused;
    XRecordEnableContext(record_display, record_context, on_record, NULL);
    return NULL;
}

void *SetWindowsHookExW(int idHook, HOOKPROC lpfn, void *hMod, uint32_t dwThreadId)
{
    XRecordClientSpec clients = XRecordAllClients;
    XRecordRange *range;
    int code;
    (void)hMod; (void)dwThreadId;
    if (idHook != WH_KEYBOARD_LL || hook_proc) return NULL;
    control_display = XOpenDisplay(NULL);
    record_display = XOpenDisplay(NULL);
    if (!control_display || !record_display) return NULL;

    /* the key code table is built here, since the record callback may not call Xlib */
    for (code = 8; code < 256; code++)
        virtual_key_of[code] = virtual_key(XkbKeycodeToKeysym(control_display, code, 0, 0),
                                           XkbKeycodeToKeysym(control_display, code, 0, 1));

    range = XRecordAllocRange();
    range->device_events.first = KeyPress;
    range->device_events.last = KeyRelease;
    record_context = XRecordCreateContext(control_display, 0, &clients, 1, &range, 1);
    XFree(range);
    XSync(control_display, False);
    if (!record_context) return NULL;
    hook_proc = lpfn;
    pthread_create(&record_thread, NULL, record_keys, NULL);
    return (void *)record_context;
}

int UnhookWindowsHookEx(void *hhk)
{
    if (!hook_proc || hhk != (void *)record_context) return 0;
    XRecordDisableContext(control_display, record_context);
    XSync(control_display, False);
    pthread_join(record_thread, NULL);
    XRecordFreeContext(control_display, record_context);
    XCloseDisplay(record_display);
    XCloseDisplay(control_display);
    hook_proc = NULL;
    return 1;
}

intptr_t CallNextHookEx(void *hhk, int nCode, uintptr_t wParam, intptr_t lParam)
{
    (void)hhk; (void)nCode; (void)wParam; (void)lParam;
    return 0;
}

/* The high bit is set while the key is held; 16, 17 and 18 stand for either Shift, Ctrl or Alt. */
short GetKeyState(int nVirtKey)
{
    int held = 0;
    if (nVirtKey >= 16 && nVirtKey <= 18)
        held = key_down[160 + 2 * (nVirtKey - 16)] || key_down[161 + 2 * (nVirtKey - 16)];
    else if (nVirtKey >= 0 && nVirtKey < 256)
        held = key_down[nVirtKey];
    return held ? (short)0x8000 : 0;
}
