/*
 * Stand-in for the native Windows functions the two programs declare: user32's FindWindow and
 * ShowWindow (desktop) and coredll's ExtractIconEx, Shell_NotifyIcon, FindWindow, ShowWindow and
 * SetForegroundWindow (device). Built twice by stubs/native/native.targets, as libuser32.so and
 * libcoredll.so, and placed beside each program, where Mono finds it.
 * A window handle is an X11 window id. The device shell's tray is not rebuilt: Shell_NotifyIcon
 * reports success and ExtractIconEx extracts no icon.
 */
#include <string.h>
#include <stdlib.h>
#include <X11/Xlib.h>
#include <X11/Xatom.h>
#include <X11/Xutil.h>

static Display *open_display(void)
{
	static Display *display = NULL;
	if (display == NULL)
		display = XOpenDisplay(NULL);
	return display;
}

/* Whether the window's title (_NET_WM_NAME, else WM_NAME) is the given text. */
static int has_title(Display *display, Window window, const char *title)
{
	Atom utf8 = XInternAtom(display, "UTF8_STRING", False);
	Atom net_wm_name = XInternAtom(display, "_NET_WM_NAME", False);
	Atom type;
	int format, same = 0;
	unsigned long count, after;
	unsigned char *value = NULL;
	char *name = NULL;

	if (XGetWindowProperty(display, window, net_wm_name, 0, 1024, False, utf8, &type, &format,
			&count, &after, &value) == Success && value != NULL) {
		same = strcmp((char *)value, title) == 0;
		XFree(value);
		return same;
	}
	if (XFetchName(display, window, &name) && name != NULL) {
		same = strcmp(name, title) == 0;
		XFree(name);
	}
	return same;
}

/* Searches the top-level windows, and the frames a window manager puts around them. */
static Window find_titled(Display *display, Window parent, const char *title, int depth)
{
	Window root, up, *children = NULL, found = 0;
	unsigned int count, i;

	if (!XQueryTree(display, parent, &root, &up, &children, &count))
		return 0;
	for (i = 0; i < count && found == 0; i++) {
		if (has_title(display, children[i], title))
			found = children[i];
		else if (depth < 2)
			found = find_titled(display, children[i], title, depth + 1);
	}
	if (children != NULL)
		XFree(children);
	return found;
}

/* Finds a top-level window by its title; the class name is not looked at. 0 when none is found. */
void *FindWindow(const char *class_name, const char *window_name)
{
	Display *display = open_display();
	(void)class_name;
	if (display == NULL || window_name == NULL)
		return NULL;
	return (void *)find_titled(display, DefaultRootWindow(display), window_name, 0);
}

/* Maps the window and raises it over the others. */
int ShowWindow(void *window, int show)
{
	Display *display = open_display();
	(void)show;
	if (display == NULL || window == NULL)
		return 0;
	XMapRaised(display, (Window)window);
	XFlush(display);
	return 1;
}

int SetForegroundWindow(void *window)
{
	return ShowWindow(window, 5);
}

void *ExtractIconEx(const char *file, int index, int large, void **icon, unsigned int count)
{
	(void)file; (void)index; (void)large; (void)count;
	if (icon != NULL)
		*icon = NULL;
	return NULL;
}

int Shell_NotifyIcon(int message, void *data)
{
	(void)message; (void)data;
	return 1;
}
