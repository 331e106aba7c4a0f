/*
 * Stand-in for Windows' user32 window messages under Mono: SendMessage and PostMessage hand the message to Mono's
 * Windows Forms (System.Windows.Forms.XplatUI.SendMessage / PostMessage, through Mono's embedding API, found in the
 * running process), which deliver it to the window's procedure on the window's thread as Windows does. A message sent
 * from another thread waits, as on Windows, for the window's thread to answer it (Mono's SendMessage would queue it and
 * answer 0 at once): the window's control runs it there (Control.Invoke). A window with a procedure of its own (one of
 * the table in windows.c, or one of Windows Forms that was subclassed) gets a message sent to it there, the procedure
 * of Windows Forms being forms_window_proc; a message posted to a window of the table goes to its procedure at once.
 * Only the functions that built code calls.
 */
#include <dlfcn.h>
#include <stddef.h>
#include <stdint.h>

typedef void *(*lookup_fn)(void *, const char *, const char *);
typedef void *(*method_fn)(void *, const char *, int);
typedef void *(*invoke_fn)(void *, void *, void **, void **);
typedef void *(*image_fn)(const char *);
typedef void *(*unbox_fn)(void *);
typedef void *(*get_fn)(void);
typedef void *(*object_fn)(void *, void *);
typedef void *(*method_object_fn)(void *, void *, void *);
typedef void *(*box_fn)(void *, void *, void *);
typedef void *(*array_fn)(void *, void *, uintptr_t);
typedef void *(*array_addr_fn)(void *, int, uintptr_t);
typedef void (*set_ref_fn)(void *, void *, void *);

#define MONO(type, name) type name = (type)dlsym(RTLD_DEFAULT, "mono_" #name)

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

/* Runs XplatUI.SendMessage on the thread of the window's control and returns its answer; -1 where the window has no
 * control or the caller is on its thread (the message goes straight to the window). */
static int send_across(void *window, int message, intptr_t wParam, intptr_t lParam, intptr_t *answer)
{
    MONO(image_fn, image_loaded); MONO(lookup_fn, class_from_name); MONO(method_fn, class_get_method_from_name);
    MONO(invoke_fn, runtime_invoke); MONO(unbox_fn, object_unbox); MONO(get_fn, domain_get); MONO(get_fn, get_corlib);
    MONO(unbox_fn, class_get_type); MONO(object_fn, type_get_object); MONO(method_object_fn, method_get_object);
    MONO(box_fn, value_box); MONO(get_fn, get_object_class); MONO(get_fn, get_intptr_class); MONO(array_fn, array_new);
    MONO(array_addr_fn, array_addr_with_size); MONO(set_ref_fn, gc_wbarrier_set_arrayref);
    if (!image_loaded || !class_from_name || !class_get_method_from_name || !runtime_invoke || !object_unbox || !domain_get || !get_corlib
        || !class_get_type || !type_get_object || !method_get_object || !value_box || !get_object_class || !get_intptr_class
        || !array_new || !array_addr_with_size || !gc_wbarrier_set_arrayref)
        return -1;
    void *image = image_loaded("System.Windows.Forms"), *exception = NULL;
    void *control_class = image ? class_from_name(image, "System.Windows.Forms", "Control") : NULL;
    void *delegate_class = image ? class_from_name(image, "System.Windows.Forms", "XplatUIX11/WndProcDelegate") : NULL;
    void *msg_class = image ? class_from_name(image, "System.Windows.Forms", "Msg") : NULL;
    void *send = forms_method("SendMessage");
    if (!control_class || !delegate_class || !msg_class || !send) return -1;
    void *args[2] = { &window };
    void *control = runtime_invoke(class_get_method_from_name(control_class, "FromHandle", 1), NULL, args, &exception);
    if (exception || !control) return -1;
    void *required = runtime_invoke(class_get_method_from_name(control_class, "get_InvokeRequired", 0), control, NULL, &exception);
    if (exception || !required || !*(unsigned char *)object_unbox(required)) return -1;

    /* a WndProcDelegate for XplatUI.SendMessage, and its arguments */
    void *domain = domain_get();
    args[0] = type_get_object(domain, class_get_type(delegate_class));
    args[1] = method_get_object(domain, send, NULL);
    void *create = class_get_method_from_name(class_from_name(get_corlib(), "System", "Delegate"), "CreateDelegate", 2);
    void *delegate = runtime_invoke(create, NULL, args, &exception);
    if (exception || !delegate) return -1;
    void *values = array_new(domain, get_object_class(), 4);
    void *boxed[4] = { value_box(domain, get_intptr_class(), &window), value_box(domain, msg_class, &message),
                       value_box(domain, get_intptr_class(), &wParam), value_box(domain, get_intptr_class(), &lParam) };
    for (uintptr_t i = 0; i < 4; ++i)
        gc_wbarrier_set_arrayref(values, array_addr_with_size(values, sizeof(void *), i), boxed[i]);

    args[0] = delegate;
    args[1] = values;
    void *result = runtime_invoke(class_get_method_from_name(control_class, "Invoke", 2), control, args, &exception);
    *answer = exception || !result ? 0 : *(intptr_t *)object_unbox(result);
    return 0;
}

/* Windows Forms' own window procedure: the message delivered by XplatUI. */
intptr_t forms_window_proc(uintptr_t window, uint32_t message, uintptr_t wParam, intptr_t lParam)
{
    intptr_t answer;
    if (0 == send_across((void *)window, (int)message, (intptr_t)wParam, lParam, &answer))
        return answer;
    return deliver("SendMessage", (void *)window, (int)message, (intptr_t)wParam, lParam);
}

int table_message(uintptr_t hWnd, uint32_t msg, intptr_t wParam, intptr_t lParam, intptr_t *answer);

typedef intptr_t (*WNDPROC)(uintptr_t hWnd, uint32_t msg, uintptr_t wParam, intptr_t lParam);
intptr_t GetWindowLongPtr(uintptr_t hWnd, int index);

intptr_t SendMessage(void *window, int message, intptr_t wParam, intptr_t lParam)
{
    WNDPROC proc = (WNDPROC)GetWindowLongPtr((uintptr_t)window, -4 /* GWL_WNDPROC */);
    return (proc ? proc : forms_window_proc)((uintptr_t)window, (uint32_t)message, (uintptr_t)wParam, lParam);
}

int PostMessage(void *window, int message, int wParam, int lParam)
{
    intptr_t answer;
    if (table_message((uintptr_t)window, (uint32_t)message, wParam, lParam, &answer))
        return 1;
    deliver("PostMessage", window, message, wParam, lParam);
    return 1;
}
