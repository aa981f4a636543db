/* 代替品: Windows API（kernel32 / PSAPI.DLL / user32）の置き換え。
 * Windows の DLL はこのマシンにないため、Module1 と Form1 が呼ぶ関数だけを持ち、
 * 答えはすべて呼ばれた時点のこのマシン（/proc、uname、DISPLAY の X サーバー）から作る。
 * App.config の dllmap で４つの DLL 名をこのライブラリ（libwinapi.so）に向ける。
 * プロセスのハンドルはその PID、スナップショットのハンドルは SNAP_BASE 以上。 */
#include <ctype.h>
#include <dirent.h>
#include <limits.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/resource.h>
#include <sys/utsname.h>
#include <unistd.h>
#include <X11/Xlib.h>
#include <X11/Xatom.h>
#include <X11/extensions/XRes.h>

typedef int INT32;

typedef struct { INT32 cb, PageFaultCount, PeakWorkingSetSize, WorkingSetSize,
    QuotaPeakPagedPoolUsage, QuotaPagedPoolUsage, QuotaPeakNonPagedPoolUsage,
    QuotaNonPagedPoolUsage, PagefileUsage, PeakPagefileUsage; } PROCESS_MEMORY_COUNTERS;
typedef struct { INT32 dwLength, dwMemoryLoad, dwTotalPhys, dwAvailPhys, dwTotalPageFile,
    dwAvailPageFile, dwTotalVirtual, dwAvailVirtual; } MEMORYSTATUS;
typedef struct { INT32 dwOSVersionInfoSize, dwMajorVersion, dwMinorVersion, dwBuildNumber,
    dwPlatformId; char szCSDVersion[128]; } OSVERSIONINFO;
typedef struct { INT32 dwSize, cntUsage, th32ProcessID, th32DefaultHeapID, th32ModuleID,
    cntThreads, th32ParentProcessID, pcPriClassBase, dwFlags; char szExeFile[260]; } PROCESSENTRY32;

#define SNAP_BASE 0x40000000
#define MAX_SNAPS 16

static INT32 clamp(long long v) { return v > INT_MAX ? INT_MAX : (v < 0 ? 0 : (INT32)v); }

static int pid_exists(int pid)
{
    char path[64];
    snprintf(path, sizeof path, "/proc/%d", pid);
    return pid > 0 && access(path, F_OK) == 0;
}

/* /proc/PID/exe の指す実行ファイルのパス（読めなければ -1） */
static int exe_path(int pid, char *buf, size_t size)
{
    char link[64];
    ssize_t n;
    snprintf(link, sizeof link, "/proc/%d/exe", pid);
    n = readlink(link, buf, size - 1);
    if (n < 0) return -1;
    buf[n] = 0;
    return (int)n;
}

/* "Name:   1234 kB" の形の行の値（キロバイト） */
static long long status_kb(int pid, const char *key)
{
    char path[64], line[256];
    long long v = 0;
    size_t k = strlen(key);
    FILE *f;
    snprintf(path, sizeof path, "/proc/%d/status", pid);
    if (!(f = fopen(path, "r"))) return 0;
    while (fgets(line, sizeof line, f))
        if (strncmp(line, key, k) == 0 && line[k] == ':') { v = atoll(line + k + 1); break; }
    fclose(f);
    return v;
}

/* /proc/PID/stat の n 番目の欄（3 = state、コマンド名の後ろから数える） */
static long long stat_field(int pid, int n)
{
    char path[64], buf[1024], *p;
    FILE *f;
    size_t len;
    int i;
    snprintf(path, sizeof path, "/proc/%d/stat", pid);
    if (!(f = fopen(path, "r"))) return 0;
    len = fread(buf, 1, sizeof buf - 1, f);
    fclose(f);
    buf[len] = 0;
    if (!(p = strrchr(buf, ')'))) return 0;
    for (i = 2; i < n && p; i++) p = strchr(p + 1, ' ');
    return p ? atoll(p + 1) : 0;
}

static long long meminfo_kb(const char *key)
{
    char line[256];
    long long v = 0;
    size_t k = strlen(key);
    FILE *f = fopen("/proc/meminfo", "r");
    if (!f) return 0;
    while (fgets(line, sizeof line, f))
        if (strncmp(line, key, k) == 0 && line[k] == ':') { v = atoll(line + k + 1); break; }
    fclose(f);
    return v;
}

/* ---------------- PSAPI.DLL ---------------- */

int EnumProcesses(INT32 *pids, INT32 cb, INT32 *needed)
{
    DIR *d = opendir("/proc");
    struct dirent *e;
    int n = 0, max = cb / 4;
    if (!d) return 0;
    while (n < max && (e = readdir(d)))
        if (isdigit((unsigned char)e->d_name[0])) pids[n++] = atoi(e->d_name);
    closedir(d);
    *needed = n * 4;
    return 1;
}

int EnumProcessModules(INT32 h, INT32 *modules, INT32 cb, INT32 *needed)
{
    char path[PATH_MAX];
    if (exe_path(h, path, sizeof path) < 0) return 0;
    if (cb >= 4) modules[0] = 1;
    *needed = 4;
    return 1;
}

int GetModuleFileNameExA(INT32 h, INT32 module, char *name, INT32 size)
{
    char path[PATH_MAX];
    int n, i;
    if (size <= 0 || (n = exe_path(h, path, sizeof path)) < 0) return 0;
    if (n > size - 1) n = size - 1;
    for (i = 0; i < n; i++) name[i] = path[i] == '/' ? '\\' : path[i];
    name[n] = 0;
    return n;
}

int GetProcessMemoryInfo(INT32 h, PROCESS_MEMORY_COUNTERS *c, INT32 cb)
{
    if (!pid_exists(h)) return 0;
    memset(c, 0, sizeof *c);
    c->cb = cb;
    c->PageFaultCount = clamp(stat_field(h, 10) + stat_field(h, 12));
    c->WorkingSetSize = clamp(status_kb(h, "VmRSS") * 1024);
    c->PeakWorkingSetSize = clamp(status_kb(h, "VmHWM") * 1024);
    c->PagefileUsage = clamp(status_kb(h, "VmSize") * 1024);
    c->PeakPagefileUsage = clamp(status_kb(h, "VmPeak") * 1024);
    return 1;
}

/* ---------------- kernel32 ---------------- */

int OpenProcess(INT32 access_, INT32 inherit, INT32 pid)
{
    return pid_exists(pid) ? pid : 0;
}

static PROCESSENTRY32 *snaps[MAX_SNAPS];
static int snap_count[MAX_SNAPS], snap_pos[MAX_SNAPS];

int CloseHandle(INT32 h)
{
    int s = h - SNAP_BASE;
    if (s >= 0 && s < MAX_SNAPS) { free(snaps[s]); snaps[s] = NULL; }
    return 1;
}

void GlobalMemoryStatus(MEMORYSTATUS *m)
{
    long long total = meminfo_kb("MemTotal") * 1024, avail = meminfo_kb("MemAvailable") * 1024;
    long long swap = meminfo_kb("SwapTotal") * 1024, swapfree = meminfo_kb("SwapFree") * 1024;
    long long vtotal = 1LL << 47;
    struct rlimit rl;
    if (getrlimit(RLIMIT_AS, &rl) == 0 && rl.rlim_cur != RLIM_INFINITY) vtotal = (long long)rl.rlim_cur;
    m->dwLength = sizeof *m;
    m->dwMemoryLoad = total > 0 ? (INT32)((total - avail) * 100 / total) : 0;
    m->dwTotalPhys = clamp(total);
    m->dwAvailPhys = clamp(avail);
    m->dwTotalPageFile = clamp(total + swap);
    m->dwAvailPageFile = clamp(avail + swapfree);
    m->dwTotalVirtual = clamp(vtotal);
    m->dwAvailVirtual = clamp(vtotal - status_kb(getpid(), "VmSize") * 1024);
}

short GetVersionExA(OSVERSIONINFO *v)
{
    struct utsname u;
    if (uname(&u) != 0) return 0;
    v->dwPlatformId = 2;
    v->dwMajorVersion = v->dwMinorVersion = v->dwBuildNumber = 0;
    sscanf(u.release, "%d.%d.%d", &v->dwMajorVersion, &v->dwMinorVersion, &v->dwBuildNumber);
    return 1;
}

int CreateToolhelp32Snapshot(INT32 flags, INT32 pid)
{
    static INT32 pids[32768];
    INT32 needed;
    char path[PATH_MAX], *name;
    int s, i, n;
    FILE *f;
    for (s = 0; s < MAX_SNAPS && snaps[s]; s++) ;
    if (s == MAX_SNAPS || !EnumProcesses(pids, sizeof pids, &needed)) return -1;
    n = needed / 4;
    snaps[s] = calloc(n ? n : 1, sizeof(PROCESSENTRY32));
    snap_count[s] = n;
    snap_pos[s] = 0;
    for (i = 0; i < n; i++) {
        PROCESSENTRY32 *e = &snaps[s][i];
        e->dwSize = sizeof *e;
        e->th32ProcessID = pids[i];
        e->th32ParentProcessID = (INT32)stat_field(pids[i], 4);
        e->cntThreads = (INT32)stat_field(pids[i], 20);
        if (exe_path(pids[i], path, sizeof path) >= 0) {
            name = strrchr(path, '/');
            snprintf(e->szExeFile, sizeof e->szExeFile, "%s", name ? name + 1 : path);
        } else {
            snprintf(path, sizeof path, "/proc/%d/comm", pids[i]);
            if ((f = fopen(path, "r"))) {
                if (fgets(e->szExeFile, sizeof e->szExeFile, f)) e->szExeFile[strcspn(e->szExeFile, "\n")] = 0;
                fclose(f);
            }
        }
    }
    return SNAP_BASE + s;
}

int Process32Next(INT32 h, PROCESSENTRY32 *e)
{
    int s = h - SNAP_BASE;
    if (s < 0 || s >= MAX_SNAPS || !snaps[s] || snap_pos[s] >= snap_count[s]) return 0;
    *e = snaps[s][snap_pos[s]++];
    return 1;
}

int Process32First(INT32 h, PROCESSENTRY32 *e)
{
    int s = h - SNAP_BASE;
    if (s < 0 || s >= MAX_SNAPS || !snaps[s]) return 0;
    snap_pos[s] = 0;
    return Process32Next(h, e);
}

/* ---------------- user32（DISPLAY の X サーバー） ---------------- */

static Display *dpy;
static int (*old_handler)(Display *, XErrorEvent *);

static int ignore_error(Display *d, XErrorEvent *e) { return 0; }

/* X を使う前後で呼ぶ：消えたウィンドウのエラーでプロセスを落とさない */
static Display *x_begin(void)
{
    if (!dpy && !(dpy = XOpenDisplay(NULL))) return NULL;
    old_handler = XSetErrorHandler(ignore_error);
    return dpy;
}

static void x_end(void)
{
    XSync(dpy, False);
    XSetErrorHandler(old_handler);
}

int GetDesktopWindow(void)
{
    int w;
    if (!x_begin()) return 0;
    w = (int)DefaultRootWindow(dpy);
    x_end();
    return w;
}

int GetWindow(INT32 hwnd, INT32 cmd)
{
    Window root, parent, *kids = NULL;
    unsigned int n = 0, i;
    int r = 0;
    if (hwnd == 0 || !x_begin()) return 0;
    if (cmd == 5) {            /* GW_CHILD */
        if (XQueryTree(dpy, (Window)hwnd, &root, &parent, &kids, &n) && n > 0) r = (int)kids[0];
    } else if (cmd == 2) {     /* GW_HWNDNEXT */
        if (XQueryTree(dpy, (Window)hwnd, &root, &parent, &kids, &n)) {
            if (kids) XFree(kids);
            kids = NULL;
            n = 0;
            if (parent && XQueryTree(dpy, parent, &root, &parent, &kids, &n))
                for (i = 0; i + 1 < n; i++)
                    if (kids[i] == (Window)hwnd) { r = (int)kids[i + 1]; break; }
        }
    }
    if (kids) XFree(kids);
    x_end();
    return r;
}

int GetWindowTextA(INT32 hwnd, char *text, INT32 size)
{
    Atom type;
    int format, n = 0;
    unsigned long count, after;
    unsigned char *prop = NULL;
    char *name = NULL;
    if (size <= 0) return 0;
    text[0] = 0;
    if (!x_begin()) return 0;
    if (XGetWindowProperty(dpy, (Window)hwnd, XInternAtom(dpy, "_NET_WM_NAME", False), 0, 1024, False,
                           XInternAtom(dpy, "UTF8_STRING", False), &type, &format, &count, &after, &prop) == Success
        && prop && count > 0) {
        n = snprintf(text, size, "%s", (char *)prop);
    } else if (XFetchName(dpy, (Window)hwnd, &name) && name) {
        n = snprintf(text, size, "%s", name);
    }
    if (prop) XFree(prop);
    if (name) XFree(name);
    x_end();
    return n > size - 1 ? size - 1 : n;
}

int GetWindowThreadProcessId(INT32 hwnd, INT32 *pid)
{
    XResClientIdSpec spec;
    XResClientIdValue *ids = NULL;
    long count = 0, i;
    int r = 0;
    if (!x_begin()) return 0;
    spec.client = (XID)hwnd;
    spec.mask = XRES_CLIENT_ID_PID_MASK;
    if (XResQueryClientIds(dpy, 1, &spec, &count, &ids) == Success) {
        for (i = 0; i < count; i++)
            if (XResGetClientPid(&ids[i]) > 0) { r = XResGetClientPid(&ids[i]); break; }
        XResClientIdsDestroy(count, ids);
    }
    x_end();
    if (r && pid) *pid = r;
    return r;
}
