/*
 * Stand-in for HAMLOG's input window and for the two user32 calls that Form1 makes to reach it.
 * HAMLOG and Windows' user32 are not to be had here: this library plays both, so that the
 * program's own code runs under Mono. It is not HAMLOG.
 *
 * FindWindowA("TThwin") finds the window unless HAMLOG_STUB_CLOSED is set. A WM_COPYDATA sent to
 * it is taken as HAMLOG takes input from another program: code 16 clears its fields, 65537 sets
 * the call, 8 sets the number, and 101 answers the window handle that came as wParam with a
 * WM_COPYDATA of code 1 that carries the call it holds. Each message taken is printed to stderr.
 *
 * The answer reaches Form1.WndProc through Mono's own XplatUI.SendMessage, called with the
 * embedding API that the mono executable exports.
 *
 * Build: gcc -shared -fPIC -o libuser32.so user32.c
 */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define WM_COPYDATA 74

typedef struct {
    intptr_t dwData;
    int32_t cbData;
    void *lpData;
} COPYDATASTRUCT;

/* Mono's embedding API, resolved against the mono executable that loads this library. */
void *mono_image_loaded(const char *name);
void *mono_class_from_name(void *image, const char *name_space, const char *name);
void *mono_class_get_method_from_name(void *klass, const char *name, int param_count);
void *mono_runtime_invoke(void *method, void *obj, void **params, void **exc);

static const intptr_t window = 0x7448;
static char call[64];
static char number[64];

void *FindWindowA(const char *class_name, const char *window_name)
{
    (void)window_name;
    if (class_name == NULL || strcmp(class_name, "TThwin") != 0 || getenv("HAMLOG_STUB_CLOSED"))
        return NULL;
    return (void *)window;
}

/* Hands a WM_COPYDATA carrying text to the managed window hwnd. */
static void answer(intptr_t hwnd, intptr_t code, const char *text)
{
    COPYDATASTRUCT data = {code, (int32_t)strlen(text) + 1, (void *)text};
    void *image = mono_image_loaded("System.Windows.Forms");
    void *klass = image ? mono_class_from_name(image, "System.Windows.Forms", "XplatUI") : NULL;
    void *method = klass ? mono_class_get_method_from_name(klass, "SendMessage", 4) : NULL;
    if (method == NULL) {
        fprintf(stderr, "HAMLOG stand-in: XplatUI.SendMessage not found\n");
        return;
    }
    int32_t msg = WM_COPYDATA;
    intptr_t from = window, lparam = (intptr_t)&data;
    void *params[] = {&hwnd, &msg, &from, &lparam};
    void *exc = NULL;
    mono_runtime_invoke(method, NULL, params, &exc);
    if (exc)
        fprintf(stderr, "HAMLOG stand-in: the answer threw\n");
}

intptr_t SendMessageA(void *hwnd, uint32_t msg, intptr_t wparam, COPYDATASTRUCT *data)
{
    if ((intptr_t)hwnd != window || msg != WM_COPYDATA || data == NULL)
        return 0;
    char text[64] = "";
    if (data->lpData && data->cbData > 0) {
        size_t n = (size_t)data->cbData < sizeof text ? (size_t)data->cbData : sizeof text - 1;
        memcpy(text, data->lpData, n);
        text[n] = '\0';
    }
    fprintf(stderr, "HAMLOG stand-in: code %ld \"%s\"\n", (long)data->dwData, text);
    switch (data->dwData) {
    case 16:
        call[0] = number[0] = '\0';
        break;
    case 1 | 0x10000:
        snprintf(call, sizeof call, "%s", text);
        break;
    case 8:
        snprintf(number, sizeof number, "%s", text);
        break;
    case 101:
        answer(wparam, 1, call);
        break;
    default:
        return 0;
    }
    return 1;
}
