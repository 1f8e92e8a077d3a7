/* Stand-in for the Windows DLL functions PMHost calls: kernel32.dll GetPrivateProfileString
 * (start-up version check, Util.GetINIValue) and user32.dll GetCursorPos (tray icon click).
 * Mono maps both DLL names to this library with <dllmap> in PMHost.exe.config.
 * Build: gcc -shared -fPIC -O2 -o libwin32shim.so win32shim.c -ldl */
#include <stdio.h>
#include <string.h>
#include <strings.h>
#include <ctype.h>
#include <dlfcn.h>

static char *trim(char *s)
{
    char *e;
    while (isspace((unsigned char)*s)) s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1])) *--e = 0;
    return s;
}

/* INI file: [section] and key=value lines, names compared without case, as on Windows. */
int GetPrivateProfileString(const char *app, const char *key, const char *def,
                            char *ret, int size, const char *file)
{
    char path[4096], line[4096], *p, *v;
    int insec = 0, n;
    const char *found = NULL;
    FILE *fp;

    if (size <= 0) return 0;
    snprintf(path, sizeof path, "%s", file ? file : "");
    for (p = path; *p; p++) if (*p == '\\') *p = '/';
    fp = (app && key) ? fopen(path, "r") : NULL;
    if (fp) {
        while (!found && fgets(line, sizeof line, fp)) {
            p = trim(line);
            if (*p == '[') {
                v = strchr(p, ']');
                if (v) *v = 0;
                insec = strcasecmp(trim(p + 1), app) == 0;
            } else if (insec && (v = strchr(p, '=')) != NULL) {
                *v = 0;
                if (strcasecmp(trim(p), key) == 0) {
                    found = trim(v + 1);
                    n = (int)strlen(found);
                    if (n >= 2 && (found[0] == '"' || found[0] == '\'') && found[n - 1] == found[0]) {
                        ((char *)found)[n - 1] = 0;
                        found++;
                    }
                }
            }
        }
        fclose(fp);
    }
    if (!found) found = def ? def : "";
    n = (int)strlen(found);
    if (n > size - 1) n = size - 1;
    memcpy(ret, found, n);
    ret[n] = 0;
    return n;
}

int GetPrivateProfileStringA(const char *a, const char *k, const char *d, char *r, int s, const char *f)
{
    return GetPrivateProfileString(a, k, d, r, s, f);
}

typedef struct { int x, y; } POINT;

/* Screen position of the pointer on the X display, read through libX11. */
int GetCursorPos(POINT *pt)
{
    typedef void *(*open_t)(const char *);
    typedef unsigned long (*root_t)(void *);
    typedef int (*query_t)(void *, unsigned long, unsigned long *, unsigned long *,
                           int *, int *, int *, int *, unsigned int *);
    typedef int (*close_t)(void *);
    void *lib = dlopen("libX11.so.6", RTLD_LAZY), *dpy;
    unsigned long rw, cw;
    int rx = 0, ry = 0, wx, wy, ok = 0;
    unsigned int mask;

    if (!lib || !pt) return 0;
    dpy = ((open_t)dlsym(lib, "XOpenDisplay"))(NULL);
    if (dpy) {
        ok = ((query_t)dlsym(lib, "XQueryPointer"))(dpy, ((root_t)dlsym(lib, "XDefaultRootWindow"))(dpy),
                                                     &rw, &cw, &rx, &ry, &wx, &wy, &mask);
        ((close_t)dlsym(lib, "XCloseDisplay"))(dpy);
    }
    pt->x = rx;
    pt->y = ry;
    return ok ? 1 : 0;
}
