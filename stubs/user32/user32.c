/* Stand-in for Windows' user32.dll, for running LookupEQSL under Mono on Linux.
 * It exports the four functions that Module1 declares and hands each call to a handler that
 * the Logger32 stand-in (stubs/Logger32) registers with L32_SetHandler. Logger32 "is running"
 * while the environment variable LOGGER32 names the stand-in's assembly: on the first call the
 * assembly is loaded into the running Mono and its Logger32.Logger32.Start is called. Without
 * LOGGER32 nothing is found and nothing is sent.
 * Build: cc -shared -fPIC -o libuser32.so user32.c (Mono finds it through LD_LIBRARY_PATH). */
#include <stdint.h>
#include <stdlib.h>

/* Mono's embedding functions; the mono executable exports them, so libmono is not linked. */
void *mono_domain_get(void);
void *mono_domain_assembly_open(void *domain, const char *name);
void *mono_assembly_get_image(void *assembly);
void *mono_class_from_name(void *image, const char *name_space, const char *name);
void *mono_class_get_method_from_name(void *klass, const char *name, int param_count);
void *mono_runtime_invoke(void *method, void *obj, void **params, void **exc);

enum { CALL_FIND_WINDOW, CALL_REGISTER_MESSAGE, CALL_POST, CALL_SEND };

typedef intptr_t (*handler_t)(int call, intptr_t hwnd, intptr_t msg, intptr_t wparam,
                              intptr_t lparam, const char *text);

static handler_t handler;
static int tried;

void L32_SetHandler(handler_t h) { handler = h; }

static handler_t logger32(void)
{
    const char *path = getenv("LOGGER32");
    if (path == NULL || *path == 0)
        return NULL;
    if (handler == NULL && !tried) {
        tried = 1;
        void *assembly = mono_domain_assembly_open(mono_domain_get(), path);
        void *klass = assembly ? mono_class_from_name(mono_assembly_get_image(assembly), "Logger32", "Logger32") : NULL;
        void *start = klass ? mono_class_get_method_from_name(klass, "Start", 0) : NULL;
        if (start)
            mono_runtime_invoke(start, NULL, NULL, NULL);
    }
    return handler;
}

intptr_t FindWindowA(const char *class_name, const char *window_name)
{
    handler_t h = logger32();
    (void)class_name;
    return h ? h(CALL_FIND_WINDOW, 0, 0, 0, 0, window_name) : 0;
}

intptr_t RegisterWindowMessageA(const char *name)
{
    handler_t h = logger32();
    return h ? h(CALL_REGISTER_MESSAGE, 0, 0, 0, 0, name) : 0;
}

intptr_t PostMessageA(intptr_t hwnd, intptr_t msg, intptr_t wparam, intptr_t lparam)
{
    handler_t h = logger32();
    return h ? h(CALL_POST, hwnd, msg, wparam, lparam, NULL) : 0;
}

intptr_t SendMessageA(intptr_t hwnd, intptr_t msg, intptr_t wparam, const char *text)
{
    handler_t h = logger32();
    return h ? h(CALL_SEND, hwnd, msg, wparam, (intptr_t)text, text) : 0;
}
