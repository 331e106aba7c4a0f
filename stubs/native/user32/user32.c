/*
 * Stand-in for Windows' user32 window messages under Mono: SendMessage and PostMessage hand the message to Mono's
 * Windows Forms (System.Windows.Forms.XplatUI.SendMessage / PostMessage, through Mono's embedding API, found in the
 * running process), which deliver it to the window's procedure on the window's thread as Windows does. Only the
 * functions that built code calls.
 */
#include <dlfcn.h>
#include <stddef.h>
#include <stdint.h>

typedef void *(*lookup_fn)(void *, const char *, const char *);
typedef void *(*method_fn)(void *, const char *, int);
typedef void *(*invoke_fn)(void *, void *, void **, void **);
typedef void *(*image_fn)(const char *);
typedef void *(*unbox_fn)(void *);

static void *forms_method(const char *name)
{
    image_fn image_loaded = (image_fn)dlsym(RTLD_DEFAULT, "mono_image_loaded");
    lookup_fn class_from_name = (lookup_fn)dlsym(RTLD_DEFAULT, "mono_class_from_name");
    method_fn method_from_name = (method_fn)dlsym(RTLD_DEFAULT, "mono_class_get_method_from_name");
    if (!image_loaded || !class_from_name || !method_from_name) return NULL;
    void *image = image_loaded("System.Windows.Forms");
    void *xplatui = image ? class_from_name(image, "System.Windows.Forms", "XplatUI") : NULL;
    return xplatui ? method_from_name(xplatui, name, 4) : NULL;
}

static intptr_t deliver(const char *name, void *window, int message, intptr_t wParam, intptr_t lParam)
{
    invoke_fn runtime_invoke = (invoke_fn)dlsym(RTLD_DEFAULT, "mono_runtime_invoke");
    unbox_fn object_unbox = (unbox_fn)dlsym(RTLD_DEFAULT, "mono_object_unbox");
    void *method = forms_method(name);
    if (!runtime_invoke || !object_unbox || !method) return 0;
    void *exception = NULL;
    void *args[4] = { &window, &message, &wParam, &lParam };
    void *result = runtime_invoke(method, NULL, args, &exception);
    if (exception || !result) return 0;
    return *(intptr_t *)object_unbox(result);
}

int SendMessage(void *window, int message, int wParam, int lParam)
{
    return (int)deliver("SendMessage", window, message, wParam, lParam);
}

int PostMessage(void *window, int message, int wParam, int lParam)
{
    deliver("PostMessage", window, message, wParam, lParam);
    return 1;
}
