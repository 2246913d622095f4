/* Stand-in for the Windows kernel32/user32 functions and the guixt.dll exports that ixrefen calls.
 * Mono's dllmap (ixrefen.dll.config) maps kernel32.dll and user32.dll to this library. The GuiXT
 * host stand-in registers a managed function for each name with guixtshim_register; every export
 * here forwards to it. LoadLibraryA("guixt.dll") and GetProcAddress hand out the guixtinter_*
 * functions. The global atom table is kept here for the process. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <strings.h>
#include <unistd.h>

#define MAXFN 128
static const char *names[MAXFN];
static void *fns[MAXFN];
static int nfn;

void guixtshim_register(const char *name, void *fn) {
    for (int i = 0; i < nfn; i++)
        if (strcmp(names[i], name) == 0) { fns[i] = fn; return; }
    if (nfn < MAXFN) { names[nfn] = strdup(name); fns[nfn++] = fn; }
}

static void *lookup(const char *name) {
    for (int i = 0; i < nfn; i++)
        if (strcmp(names[i], name) == 0) return fns[i];
    return NULL;
}

/* kernel32 */
void *LoadLibraryA(const char *file) {
    const char *base = strrchr(file, '\\');
    base = base ? base + 1 : file;
    if (strcasecmp(base, "guixt.dll") == 0 && lookup("guixtinter_getvariable")) return (void *)0x6775;
    return NULL;
}

/* The guixtinter_* functions are handed out as native trampolines to the registered functions, so
 * that the runtime builds a fresh delegate of the caller's type for each of them. */
#define TRAMP(ret, name, params, args) \
    static ret t_##name params { ret (*fn_) params = (ret (*) params)lookup(#name); return fn_ args; }
typedef void *P;
TRAMP(P, guixtinter_getvariable, (int h, P a), (h, a))
TRAMP(int, guixtinter_setvariable, (int h, P a, P b), (h, a, b))
TRAMP(P, guixtinter_gettext, (int h, P a), (h, a))
TRAMP(int, guixtinter_settext, (int h, P a, P b), (h, a, b))
TRAMP(P, guixtinter_value, (int h, P a), (h, a))
TRAMP(P, guixtinter_filepath, (int h, P a, int c), (h, a, c))
TRAMP(int, guixtinter_input, (int h, P a), (h, a))
TRAMP(P, guixtinter_process, (int h, P f, int n, P v), (h, f, n, v))
TRAMP(int, guixtinter_seteventhandler, (int h, P a, P b), (h, a, b))
TRAMP(int, guixtinter_writelog, (int h, P a), (h, a))
TRAMP(int, guixtinter_embedform, (int c, int p), (c, p))
TRAMP(P, guixtinter_getcontrol, (int h, P id, int n), (h, id, n))
TRAMP(P, guixtinter_getcontrolwindow, (int h, P id, int n), (h, id, n))
TRAMP(P, guixtinter_invokecontrolmethod, (int h, P c, P m, int mode, P p1, P p2, P p3, P p4, P p5, P p6, P p7, P p8),
      (h, c, m, mode, p1, p2, p3, p4, p5, p6, p7, p8))
TRAMP(int, guixtinter_retry, (int h, int f), (h, f))
TRAMP(int, guixtinter_no_inputscript_processing, (int h, int f), (h, f))
TRAMP(int, guixtinter_doevents, (int h), (h))
TRAMP(P, guixtinter_dec, (int h, P a, P k), (h, a, k))
TRAMP(P, guixtinter_enc, (int h, P a, P k), (h, a, k))
TRAMP(P, guixtinter_info, (int h, int n), (h, n))
TRAMP(int, guixtinter_logfile_ai_tools, (int h, P a), (h, a))

static const struct { const char *name; void *fn; } exports[] = {
#define E(n) { #n, (void *)t_##n },
    E(guixtinter_getvariable) E(guixtinter_setvariable) E(guixtinter_gettext) E(guixtinter_settext)
    E(guixtinter_value) E(guixtinter_filepath) E(guixtinter_input) E(guixtinter_process)
    E(guixtinter_seteventhandler) E(guixtinter_writelog) E(guixtinter_embedform) E(guixtinter_getcontrol)
    E(guixtinter_getcontrolwindow) E(guixtinter_invokecontrolmethod) E(guixtinter_retry)
    E(guixtinter_no_inputscript_processing) E(guixtinter_doevents) E(guixtinter_dec) E(guixtinter_enc)
    E(guixtinter_info) E(guixtinter_logfile_ai_tools)
};

void *GetProcAddress(void *module, const char *name) {
    if (module != (void *)0x6775) return NULL;
    for (size_t i = 0; i < sizeof exports / sizeof exports[0]; i++)
        if (strcmp(exports[i].name, name) == 0 && lookup(name)) return exports[i].fn;
    return NULL;
}

typedef struct { uint32_t cb, PageFaultCount; uintptr_t PeakWorkingSetSize, WorkingSetSize, QuotaPeakPagedPoolUsage,
    QuotaPagedPoolUsage, QuotaPeakNonPagedPoolUsage, QuotaNonPagedPoolUsage, PagefileUsage, PeakPagefileUsage, PrivateUsage; } PMC;

int K32GetProcessMemoryInfo(void *process, PMC *pmc, uint32_t cb) {
    unsigned long size, resident, shared, text, lib, data;
    FILE *f = fopen("/proc/self/statm", "r");
    if (!f || cb < sizeof(PMC)) { if (f) fclose(f); return 0; }
    int n = fscanf(f, "%lu %lu %lu %lu %lu %lu", &size, &resident, &shared, &text, &lib, &data);
    fclose(f);
    if (n != 6) return 0;
    long page = sysconf(_SC_PAGESIZE);
    pmc->WorkingSetSize = pmc->PeakWorkingSetSize = resident * page;
    pmc->PrivateUsage = pmc->PagefileUsage = pmc->PeakPagefileUsage = data * page;
    return 1;
}

/* Global atom table: atoms 0xC000 and up, names compared case-insensitively, with a use count. */
#define MAXATOM 4096
static char *atoms[MAXATOM];
static int atomrefs[MAXATOM];

int GlobalFindAtomA(const char *s) {
    for (int i = 0; i < MAXATOM; i++)
        if (atoms[i] && strcasecmp(atoms[i], s) == 0) return 0xC000 + i;
    return 0;
}

int GlobalAddAtomA(const char *s) {
    int a = GlobalFindAtomA(s);
    if (a) { atomrefs[a - 0xC000]++; return a; }
    for (int i = 0; i < MAXATOM; i++)
        if (!atoms[i]) { atoms[i] = strndup(s, 255); atomrefs[i] = 1; return 0xC000 + i; }
    return 0;
}

int GlobalDeleteAtom(int atom) {
    int i = atom - 0xC000;
    if (i < 0 || i >= MAXATOM || !atoms[i]) return atom;
    if (--atomrefs[i] == 0) { free(atoms[i]); atoms[i] = NULL; }
    return 0;
}

int GlobalGetAtomNameA(int atom, char *buf, int size) {
    int i = atom - 0xC000;
    if (i < 0 || i >= MAXATOM || !atoms[i] || size <= 0) return 0;
    strncpy(buf, atoms[i], size - 1);
    buf[size - 1] = 0;
    /* Windows counts characters of the ANSI code page; Mono's ANSI is UTF-8, so count characters,
     * not the continuation bytes. */
    int n = 0;
    for (char *p = buf; *p; p++)
        if ((*p & 0xC0) != 0x80) n++;
    return n;
}

/* user32: each forwards to the managed function registered under its name. */
#define FWD(ret, name, params, args) \
    ret name params { ret (*f) params = (ret (*) params)lookup(#name); return f ? f args : (ret)0; }

FWD(intptr_t, FindWindowEx, (intptr_t parent, intptr_t after, const char *cls, const char *title), (parent, after, cls, title))
FWD(intptr_t, FindWindow, (const char *cls, const char *title), (cls, title))
FWD(int, PostMessageA, (intptr_t hwnd, int msg, uint32_t wparam, intptr_t lparam), (hwnd, msg, wparam, lparam))
FWD(intptr_t, SendMessageA, (intptr_t hwnd, int msg, uint32_t wparam, intptr_t lparam), (hwnd, msg, wparam, lparam))
FWD(intptr_t, GetWindow, (intptr_t hwnd, int cmd), (hwnd, cmd))
FWD(intptr_t, GetParent, (intptr_t hwnd), (hwnd))
FWD(int, GetClassNameA, (intptr_t hwnd, char *buf, int max), (hwnd, buf, max))
FWD(int, GetWindowTextA, (intptr_t hwnd, char *buf, int max), (hwnd, buf, max))
FWD(int, IsWindow, (intptr_t hwnd), (hwnd))
FWD(int, IsWindowVisible, (intptr_t hwnd), (hwnd))
FWD(int, IsWindowEnabled, (intptr_t hwnd), (hwnd))
FWD(int, SetForegroundWindow, (intptr_t hwnd), (hwnd))
FWD(int, BringWindowToTop, (intptr_t hwnd), (hwnd))
FWD(intptr_t, GetForegroundWindow, (void), ())
FWD(int, ShowWindow, (intptr_t hwnd, intptr_t cmd), (hwnd, cmd))
FWD(int, SetWindowPos, (intptr_t hwnd, intptr_t after, int x, int y, int cx, int cy, int flags), (hwnd, after, x, y, cx, cy, flags))
FWD(int, GetWindowLong, (intptr_t hwnd, int index), (hwnd, index))
FWD(int, SetWindowLong, (intptr_t hwnd, int index, int value), (hwnd, index, value))
FWD(void, mouse_event, (int flags, int dx, int dy, int buttons, intptr_t extra), (flags, dx, dy, buttons, extra))

int GetWindowThreadProcessId(intptr_t hwnd, int *pid) {
    int (*f)(intptr_t) = (int (*)(intptr_t))lookup("IsWindow");
    if (!f || !f(hwnd)) return 0;
    if (pid) *pid = (int)getpid();
    return (int)getpid();
}
