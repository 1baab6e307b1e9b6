/*
 * Stand-in for USER32.dll: SendMessage only.
 * Runs the window's WndProc on the window's UI thread and returns when it was handled,
 * through Mono's embedding API. The mono runtime is already loaded in the process:
 * the mono_* symbols are resolved from it, so this library does not link libmono.
 */
#include <stdint.h>
#include <mono/jit/jit.h>
#include <mono/metadata/assembly.h>
#include <mono/metadata/object.h>
#include <mono/metadata/threads.h>

#define SWF "System.Windows.Forms"

/* Exported by the runtime, not in the installed headers. A P/Invoke runs GC-safe; the
   embedding calls below must run GC-unsafe. */
void *mono_threads_enter_gc_unsafe_region(void **stackdata);
void mono_threads_exit_gc_unsafe_region(void *cookie, void **stackdata);

static MonoMethod *method(MonoImage *img, const char *ns, const char *cls, const char *name, int nargs)
{
	return mono_class_get_method_from_name(mono_class_from_name(img, ns, cls), name, nargs);
}

static MonoObject *field(MonoObject *obj, const char *name)
{
	MonoObject *v = NULL;

	if (obj)
		mono_field_get_value(obj, mono_class_get_field_from_name(mono_object_get_class(obj), name), &v);
	return v;
}

static intptr_t dispatch(MonoDomain *dom, intptr_t hWnd, int msg, intptr_t wp, intptr_t lp)
{
	MonoAssemblyName *an;
	MonoAssembly *as;
	MonoImage *swf;
	MonoObject *ctl, *del, *res, *exc = NULL;
	MonoArray *args;
	void *a[4] = { &hWnd, &msg, &wp, &lp };

	an = mono_assembly_name_new(SWF);
	as = mono_assembly_loaded(an);
	mono_assembly_name_free(an);
	if (!as)
		return 0;
	swf = mono_assembly_get_image(as);

	/* On the window's own thread (its X11 event queue's thread): dispatch now */
	res = mono_runtime_invoke(method(swf, SWF, "Hwnd", "ObjectFromHandle", 1), NULL, a, &exc);
	if (exc || !res)
		return 0;
	if (field(field(res, "queue"), "thread") == (MonoObject *)mono_thread_current()) {
		res = mono_runtime_invoke(method(swf, SWF, "NativeWindow", "WndProc", 4), NULL, a, &exc);
		return exc || !res ? 0 : *(intptr_t *)mono_object_unbox(res);
	}

	/* Otherwise: ctl.EndInvoke(ctl.BeginInvoke(del, new object[] { hWnd, (Msg)msg, wp, lp })),
	   del = (XplatUIDriver.WndProc)NativeWindow.WndProc(IntPtr, Msg, IntPtr, IntPtr) */
	ctl = mono_runtime_invoke(method(swf, SWF, "Control", "FromHandle", 1), NULL, a, &exc);
	if (exc || !ctl)
		return 0;
	a[0] = mono_type_get_object(dom, mono_class_get_type(mono_class_from_name(swf, SWF, "XplatUIDriver/WndProc")));
	a[1] = mono_method_get_object(dom, method(swf, SWF, "NativeWindow", "WndProc", 4), NULL);
	del = mono_runtime_invoke(method(mono_get_corlib(), "System", "Delegate", "CreateDelegate", 2), NULL, a, &exc);
	if (exc || !del)
		return 0;
	args = mono_array_new(dom, mono_get_object_class(), 4);
	mono_array_setref(args, 0, mono_value_box(dom, mono_get_intptr_class(), &hWnd));
	mono_array_setref(args, 1, mono_value_box(dom, mono_class_from_name(swf, SWF, "Msg"), &msg));
	mono_array_setref(args, 2, mono_value_box(dom, mono_get_intptr_class(), &wp));
	mono_array_setref(args, 3, mono_value_box(dom, mono_get_intptr_class(), &lp));
	a[0] = del;
	a[1] = args;
	a[0] = mono_runtime_invoke(method(swf, SWF, "Control", "BeginInvoke", 2), ctl, a, &exc);
	if (exc || !a[0])
		return 0;
	res = mono_runtime_invoke(method(swf, SWF, "Control", "EndInvoke", 1), ctl, a, &exc);
	return exc || !res ? 0 : *(intptr_t *)mono_object_unbox(res);
}

intptr_t SendMessage(intptr_t hWnd, int msg, intptr_t wp, intptr_t lp)
{
	MonoDomain *dom = mono_domain_get();
	void *stackdata, *cookie;
	intptr_t r;

	if (!dom)
		mono_thread_attach(dom = mono_get_root_domain());
	cookie = mono_threads_enter_gc_unsafe_region(&stackdata);
	r = dispatch(dom, hWnd, msg, wp, lp);
	mono_threads_exit_gc_unsafe_region(cookie, &stackdata);
	return r;
}
