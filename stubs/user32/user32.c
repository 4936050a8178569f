/*
 * Stand-in for user32 under Mono: only the SendMessageW / SendMessage calls that LastTextBox makes.
 * Windows DLLs are not to be had here, so Mono loads this library (as libuser32.so and
 * libUser32.Dll.so) in place of user32.
 *   EM_SETWORDBREAKPROC stores the word-break procedure of a window, EM_GETWORDBREAKPROC answers it
 *   (0 before anything is stored). EM_GETLINECOUNT asks the TextBox of that window, through Mono's
 *   runtime, how many lines it shows. Other messages answer 0.
 */
#include <stdint.h>
#include <stdlib.h>
#include <mono/metadata/assembly.h>
#include <mono/metadata/class.h>
#include <mono/metadata/image.h>
#include <mono/metadata/object.h>

#define EM_GETLINECOUNT 0xBA
#define EM_SETWORDBREAKPROC 0xD0
#define EM_GETWORDBREAKPROC 0xD1

struct word_break_proc {
    intptr_t hwnd;
    intptr_t proc;
    struct word_break_proc *next;
};

static struct word_break_proc *procs;

static struct word_break_proc *find_proc(intptr_t hwnd)
{
    struct word_break_proc *p;

    for (p = procs; p != NULL; p = p->next) {
        if (p->hwnd == hwnd) {
            return p;
        }
    }
    return NULL;
}

static MonoObject *invoke(MonoObject *obj, MonoClass *klass, const char *name, void **args, int count)
{
    MonoObject *exc = NULL;
    MonoMethod *method = mono_class_get_method_from_name(klass, name, count);
    MonoObject *result = mono_runtime_invoke(method, obj, args, &exc);

    return exc == NULL ? result : NULL;
}

static int line_from_char_index(MonoObject *box, MonoClass *text_box_base, int index)
{
    void *args[1] = { &index };

    return *(int *)mono_object_unbox(invoke(box, text_box_base, "GetLineFromCharIndex", args, 1));
}

/* The lines from the first character to the end of the text, as the control lays them out. */
static intptr_t line_count(intptr_t hwnd)
{
    MonoImage *forms = mono_image_loaded("System.Windows.Forms");
    MonoClass *control = mono_class_from_name(forms, "System.Windows.Forms", "Control");
    MonoClass *text_box_base = mono_class_from_name(forms, "System.Windows.Forms", "TextBoxBase");
    void *args[1] = { &hwnd };
    MonoObject *box = invoke(NULL, control, "FromHandle", args, 1);

    if (box == NULL || !mono_object_isinst(box, text_box_base)) {
        return 0;
    }
    int length = *(int *)mono_object_unbox(invoke(box, text_box_base, "get_TextLength", NULL, 0));
    return line_from_char_index(box, text_box_base, length) - line_from_char_index(box, text_box_base, 0) + 1;
}

intptr_t SendMessageW(intptr_t hwnd, int msg, intptr_t wparam, intptr_t lparam)
{
    struct word_break_proc *p = find_proc(hwnd);

    switch (msg) {
    case EM_GETLINECOUNT:
        return line_count(hwnd);
    case EM_GETWORDBREAKPROC:
        return p == NULL ? 0 : p->proc;
    case EM_SETWORDBREAKPROC:
        if (p == NULL) {
            p = calloc(1, sizeof *p);
            p->hwnd = hwnd;
            p->next = procs;
            procs = p;
        }
        p->proc = lparam;
        return 0;
    }
    return 0;
}

intptr_t SendMessage(intptr_t hwnd, int msg, intptr_t wparam, intptr_t lparam)
{
    return SendMessageW(hwnd, msg, wparam, lparam);
}
