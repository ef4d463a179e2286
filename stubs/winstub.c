/*
 * winstub.c - a plain stand-in for the Windows host (kernel32, shell32, user32, ComCtl32, ole32),
 * so that the controls in src/ run under Mono on Linux. It is not Windows: it holds only the entry
 * points that the library's Declare statements call, working on this machine's folders.
 *
 * Drives are the entries named like "C:" in the working directory; "C:\data\a.txt" is read as
 * "C:/data/a.txt" relative to it. Loaded with LD_PRELOAD, it also passes the paths that Mono's own
 * file code hands to libc on with "/" in place of "\". Built by the README's commands:
 *   gcc -shared -fPIC -O2 -o stubs/libwinstub.so stubs/winstub.c -ldl
 */
#define _GNU_SOURCE
#include <ctype.h>
#include <dirent.h>
#include <dlfcn.h>
#include <fcntl.h>
#include <fnmatch.h>
#include <limits.h>
#include <stdarg.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <sys/statvfs.h>
#include <time.h>
#include <unistd.h>

typedef struct { uint32_t low, high; } FILETIME;
typedef struct { int16_t year, month, dayofweek, day, hour, minute, second, ms; } SYSTEMTIME;
typedef struct {
    int32_t attributes;
    FILETIME created, accessed, written;
    int32_t size_high, size_low, reserved0, reserved1;
    char name[260];
    char alternate[14];
} WIN32_FIND_DATA;
typedef struct {
    intptr_t icon;
    int32_t icon_index, attributes;
    char display_name[260];
    char type_name[80];
} SHFILEINFO;
typedef struct { int32_t size, major, minor, build, platform; } DLLVERSIONINFO;

#define EPOCH_DIFF 11644473600LL /* seconds from 1601 to 1970 */
#define IMAGE_LIST 0x5100        /* the stand-in's system image-list handle */
enum { ICON_FILE = 1, ICON_FOLDER, ICON_FOLDER_OPEN, ICON_DRIVE, ICON_DESKTOP, ICON_DOCUMENTS,
       ICON_COMPUTER, ICON_RECYCLE };

/* ---- Windows paths ---- */

/* Copies p into buf with every "\" turned to "/"; returns p itself when it holds no "\". */
static const char *unix_path(const char *p, char *buf)
{
    if (!p || !strchr(p, '\\')) return p;
    snprintf(buf, PATH_MAX, "%s", p);
    for (char *c = buf; *c; c++) if (*c == '\\') *c = '/';
    return buf;
}

static int is_drive_root(const char *p)
{
    return isalpha((unsigned char)p[0]) && p[1] == ':' && (p[2] == 0 || (p[2] == '\\' && p[3] == 0));
}

/* Writes "C:" and so on for each drive entry of the working directory, in letter order. */
static int list_drives(char *letters)
{
    int n = 0;
    struct stat st;
    char name[3] = "A:";
    for (char c = 'A'; c <= 'Z'; c++) {
        name[0] = c;
        if (stat(name, &st) == 0 && S_ISDIR(st.st_mode)) letters[n++] = c;
    }
    letters[n] = 0;
    return n;
}

/* Puts the drive entry of a root such as "C:\" into name ("C:"); 0 when no such folder is there. */
static int drive_entry(const char *root, char *name, struct stat *st)
{
    if (!root || !isalpha((unsigned char)root[0]) || root[1] != ':') return 0;
    name[0] = toupper((unsigned char)root[0]);
    name[1] = ':';
    name[2] = 0;
    return stat(name, st) == 0 && S_ISDIR(st->st_mode);
}

static void copy_out(char *dst, int size, const char *src)
{
    if (dst && size > 0) snprintf(dst, size, "%s", src);
}

/* ---- kernel32: drives ---- */

static char labels[26][33];
static int error_mode;

int GetLogicalDriveStringsA(int length, char *buffer)
{
    char letters[27];
    int n = list_drives(letters), need = n * 4;
    if (need + 1 > length) return need + 1;
    for (int i = 0; i < n; i++) memcpy(buffer + i * 4, (char[]){letters[i], ':', '\\', 0}, 4);
    buffer[need] = 0;
    return need;
}

int GetDriveTypeA(const char *root)
{
    struct stat st;
    char name[3];
    return drive_entry(root, name, &st) ? 3 : 1;
}

/* The type of the file system mounted at the longest mount point holding the folder. */
static void mount_type(const char *folder, char *type, int size)
{
    char real[PATH_MAX], dir[PATH_MAX], fs[256];
    size_t best = 0;
    FILE *mounts = fopen("/proc/self/mounts", "r");
    copy_out(type, size, "");
    if (!mounts || !realpath(folder, real)) { if (mounts) fclose(mounts); return; }
    while (fscanf(mounts, "%*s %4095s %255s %*[^\n]", dir, fs) == 2) {
        size_t len = strlen(dir);
        if (strncmp(real, dir, len) == 0 && (real[len] == '/' || real[len] == 0 || len == 1) && len >= best) {
            best = len;
            copy_out(type, size, fs);
        }
    }
    fclose(mounts);
}

int GetVolumeInformationA(const char *root, char *label, int label_size, int32_t *serial, int32_t *max_length,
                          int32_t *flags, char *file_system, int file_system_size)
{
    struct stat st;
    char name[3];
    if (!drive_entry(root, name, &st)) return 0;
    copy_out(label, label_size, labels[name[0] - 'A']);
    if (serial) *serial = (int32_t)(((uint32_t)st.st_dev << 16) ^ (uint32_t)st.st_ino);
    if (max_length) *max_length = 255;
    if (flags) *flags = 0;
    mount_type(name, file_system, file_system_size);
    return 1;
}

int GetDiskFreeSpaceExA(const char *folder, uint64_t *available, uint64_t *total, uint64_t *free_bytes)
{
    char buf[PATH_MAX];
    struct statvfs vfs;
    if (!folder || statvfs(unix_path(folder, buf), &vfs) != 0) return 0;
    if (available) *available = (uint64_t)vfs.f_bavail * vfs.f_frsize;
    if (total) *total = (uint64_t)vfs.f_blocks * vfs.f_frsize;
    if (free_bytes) *free_bytes = (uint64_t)vfs.f_bfree * vfs.f_frsize;
    return 1;
}

/* NTFS holds a label of at most 32 characters; a longer one is refused. */
int SetVolumeLabelA(const char *root, const char *label)
{
    struct stat st;
    char name[3];
    if (!drive_entry(root, name, &st)) return 0;
    if (label && strlen(label) > 32) return 0;
    snprintf(labels[name[0] - 'A'], sizeof labels[0], "%s", label ? label : "");
    return 1;
}

int SetErrorMode(int mode)
{
    int old = error_mode;
    error_mode = mode;
    return old;
}

/* ---- kernel32: finding files ---- */

#define MAX_FINDS 64
static struct { struct dirent **names; int count, next; char folder[PATH_MAX]; char pattern[260]; } finds[MAX_FINDS];

/* NTFS lists a folder in name order, without regard to case. */
static int by_name(const struct dirent **a, const struct dirent **b) { return strcasecmp((*a)->d_name, (*b)->d_name); }

static FILETIME to_filetime(struct timespec t)
{
    uint64_t v = (uint64_t)(t.tv_sec + EPOCH_DIFF) * 10000000ULL + t.tv_nsec / 100;
    return (FILETIME){(uint32_t)v, (uint32_t)(v >> 32)};
}

/* Fills data with the next entry that matches the handle's pattern; 0 when there is none. */
static int next_match(int h, WIN32_FIND_DATA *data)
{
    while (finds[h].next < finds[h].count) {
        struct dirent *e = finds[h].names[finds[h].next++];
        if (strcmp(finds[h].pattern, "*.*") != 0 && fnmatch(finds[h].pattern, e->d_name, FNM_CASEFOLD) != 0)
            continue;
        char path[PATH_MAX * 2];
        struct stat st;
        snprintf(path, sizeof path, "%s/%s", finds[h].folder, e->d_name);
        if (stat(path, &st) != 0 && lstat(path, &st) != 0) continue;
        memset(data, 0, sizeof *data);
        data->attributes = S_ISDIR(st.st_mode) ? 0x10 : 0;
        if (e->d_name[0] == '.') data->attributes |= 0x2;
        if (!data->attributes) data->attributes = 0x80;
        data->created = to_filetime(st.st_ctim);
        data->accessed = to_filetime(st.st_atim);
        data->written = to_filetime(st.st_mtim);
        data->size_high = (int32_t)((uint64_t)st.st_size >> 32);
        data->size_low = (int32_t)(uint32_t)st.st_size;
        snprintf(data->name, sizeof data->name, "%s", e->d_name);
        return 1;
    }
    return 0;
}

int FindClose(int h)
{
    if (h <= 0 || h >= MAX_FINDS || !finds[h].names) return 0;
    while (finds[h].count > 0) free(finds[h].names[--finds[h].count]);
    free(finds[h].names);
    finds[h].names = NULL;
    return 1;
}

int FindFirstFileA(const char *spec, WIN32_FIND_DATA *data)
{
    char buf[PATH_MAX];
    int h = 1;
    while (h < MAX_FINDS && finds[h].names) h++;
    if (!spec || h == MAX_FINDS) return -1;
    const char *path = unix_path(spec, buf), *slash = strrchr(path, '/');
    if (slash) {
        snprintf(finds[h].folder, PATH_MAX, "%.*s", (int)(slash - path), path);
        if (!finds[h].folder[0]) strcpy(finds[h].folder, "/");
    } else strcpy(finds[h].folder, ".");
    snprintf(finds[h].pattern, sizeof finds[h].pattern, "%s", slash ? slash + 1 : path);
    finds[h].next = 0;
    if ((finds[h].count = scandir(finds[h].folder, &finds[h].names, NULL, by_name)) < 0) return -1;
    if (!next_match(h, data)) { FindClose(h); return -1; }
    return h;
}

int FindNextFileA(int h, WIN32_FIND_DATA *data)
{
    if (h <= 0 || h >= MAX_FINDS || !finds[h].names) return 0;
    return next_match(h, data);
}

/* ---- kernel32: times ---- */

static time_t filetime_seconds(const FILETIME *ft, long *rest)
{
    uint64_t v = ((uint64_t)ft->high << 32) | ft->low;
    *rest = (long)(v % 10000000ULL);
    return (time_t)(v / 10000000ULL) - EPOCH_DIFF;
}

int FileTimeToLocalFileTime(const FILETIME *utc, FILETIME *local)
{
    long rest;
    struct tm tm;
    time_t t = filetime_seconds(utc, &rest);
    localtime_r(&t, &tm);
    uint64_t v = (((uint64_t)utc->high << 32) | utc->low) + (int64_t)tm.tm_gmtoff * 10000000LL;
    *local = (FILETIME){(uint32_t)v, (uint32_t)(v >> 32)};
    return 1;
}

int FileTimeToSystemTime(const FILETIME *ft, SYSTEMTIME *st)
{
    long rest;
    struct tm tm;
    time_t t = filetime_seconds(ft, &rest);
    if (!gmtime_r(&t, &tm)) return 0;
    *st = (SYSTEMTIME){tm.tm_year + 1900, tm.tm_mon + 1, tm.tm_wday, tm.tm_mday, tm.tm_hour, tm.tm_min,
                       tm.tm_sec, rest / 10000};
    return 1;
}

static int format_time(const SYSTEMTIME *st, const char *format, char *out, int size)
{
    char text[128];
    struct tm tm = {.tm_year = st->year - 1900, .tm_mon = st->month - 1, .tm_mday = st->day,
                    .tm_wday = st->dayofweek, .tm_hour = st->hour, .tm_min = st->minute, .tm_sec = st->second};
    int n = (int)strftime(text, sizeof text, format, &tm) + 1;
    if (!out || size == 0) return n;
    if (n > size) return 0;
    memcpy(out, text, n);
    return n;
}

int GetDateFormatA(int locale, int flags, const SYSTEMTIME *st, const char *format, char *out, int size)
{
    return format_time(st, "%x", out, size);
}

int GetTimeFormatA(int locale, int flags, const SYSTEMTIME *st, const char *format, char *out, int size)
{
    return format_time(st, "%H:%M", out, size);
}

/* ---- shell32 and ole32 ---- */

/* An item-ID handle is the CSIDL plus one. */
int SHGetSpecialFolderLocation(int owner, int csidl, int32_t *pidl)
{
    if (csidl != 0 && csidl != 5 && csidl != 10 && csidl != 17) return (int)0x80070057;
    *pidl = csidl + 1;
    return 0;
}

void CoTaskMemFree(int pidl) {}

int SHGetPathFromIDListA(int pidl, char *path)
{
    char letters[27];
    const char *name = pidl == 1 ? "Desktop" : pidl == 6 ? "My Documents" : NULL;
    if (!name || !list_drives(letters)) return 0;
    sprintf(path, "%c:\\%s", letters[0], name);
    return 1;
}

#define SHGFI_DISPLAYNAME 0x200
#define SHGFI_TYPENAME 0x400
#define SHGFI_SYSICONINDEX 0x4000
#define SHGFI_OPENICON 0x2
#define SHGFI_PIDL 0x8
#define SHGFI_USEFILEATTRIBUTES 0x10

intptr_t SHGetFileInfoA(const char *item, int attributes, SHFILEINFO *info, int size, int flags)
{
    char display[260], type[80], buf[PATH_MAX];
    int icon;
    struct stat st;
    if (flags & SHGFI_PIDL) {
        int pidl = (int)(intptr_t)item;
        static const char *names[] = {"Desktop", "My Documents", "Recycle Bin", "My Computer"};
        int k = pidl == 1 ? 0 : pidl == 6 ? 1 : pidl == 11 ? 2 : pidl == 18 ? 3 : -1;
        if (k < 0) return 0;
        strcpy(display, names[k]);
        strcpy(type, k == 3 ? "System Folder" : "File Folder");
        icon = ICON_DESKTOP + k;
    } else {
        if (!item || !*item) {
            /* Mono gives "" for the System folder, whose icon GetFolderIconIndex asks for;
               Windows gives that folder the folder icon. */
            if (!(flags & SHGFI_SYSICONINDEX)) return 0;
            info->icon_index = flags & SHGFI_OPENICON ? ICON_FOLDER_OPEN : ICON_FOLDER;
            return IMAGE_LIST;
        }
        const char *path = unix_path(item, buf);
        int exists = stat(path, &st) == 0, folder = exists ? S_ISDIR(st.st_mode) : (attributes & 0x10);
        if (!exists && !(flags & SHGFI_USEFILEATTRIBUTES)) return 0;
        size_t len = strlen(item);
        while (len > 1 && (item[len - 1] == '\\' || item[len - 1] == '/')) len--;
        const char *last = item + len;
        while (last > item && last[-1] != '\\' && last[-1] != '/') last--;
        snprintf(display, sizeof display, "%.*s", (int)(item + len - last), last);
        if (is_drive_root(item)) {
            const char *label = labels[toupper((unsigned char)item[0]) - 'A'];
            snprintf(display, sizeof display, "%s (%c:)", *label ? label : "Local Disk", toupper((unsigned char)item[0]));
            strcpy(type, "Local Disk");
            icon = ICON_DRIVE;
        } else if (folder) {
            strcpy(type, "File Folder");
            icon = flags & SHGFI_OPENICON ? ICON_FOLDER_OPEN : ICON_FOLDER;
        } else {
            const char *dot = strrchr(display, '.');
            if (dot && dot[1]) {
                snprintf(type, sizeof type, "%s File", dot + 1);
                for (char *c = type; *c != ' '; c++) *c = toupper((unsigned char)*c);
            } else strcpy(type, "File");
            icon = ICON_FILE;
        }
    }
    if (flags & SHGFI_DISPLAYNAME) strcpy(info->display_name, display);
    if (flags & SHGFI_TYPENAME) strcpy(info->type_name, type);
    info->icon_index = icon;
    return flags & SHGFI_SYSICONINDEX ? IMAGE_LIST : 1;
}

/* ---- user32 and ComCtl32 ---- */

int GetDesktopWindow(void) { return 0x10010; }

/* Mono draws the controls itself: no native window gets the message. */
int SendMessageA(int window, int message, int wparam, intptr_t lparam) { return 0; }

/* Version 5.82, as for a program without visual styles. */
int DllGetVersion(DLLVERSIONINFO *info)
{
    if (!info || info->size != sizeof *info) return (int)0x80070057;
    *info = (DLLVERSIONINFO){sizeof *info, 5, 82, 0, 1};
    return 0;
}

/* ---- libc calls of Mono's file code, loaded with LD_PRELOAD ---- */

#define NEXT(name) static __typeof__(name) *next; if (!next) next = dlsym(RTLD_NEXT, #name)
#define WRAP1(ret, name, T1)                                                                   \
    ret name(const char *p, T1 a) { char b[PATH_MAX]; NEXT(name); return next(unix_path(p, b), a); }
#define WRAP2(name)                                                                            \
    int name(const char *p, const char *q)                                                     \
    { char b[PATH_MAX], c[PATH_MAX]; NEXT(name); return next(unix_path(p, b), unix_path(q, c)); }

WRAP1(int, stat, struct stat *)
WRAP1(int, lstat, struct stat *)
WRAP1(int, access, int)
WRAP1(int, mkdir, mode_t)
WRAP1(int, chmod, mode_t)
WRAP2(rename)
WRAP2(link)

int rmdir(const char *p) { char b[PATH_MAX]; NEXT(rmdir); return next(unix_path(p, b)); }
int unlink(const char *p) { char b[PATH_MAX]; NEXT(unlink); return next(unix_path(p, b)); }
DIR *opendir(const char *p) { char b[PATH_MAX]; NEXT(opendir); return next(unix_path(p, b)); }

int open(const char *p, int flags, ...)
{
    char b[PATH_MAX];
    mode_t mode = 0;
    NEXT(open);
    if (flags & (O_CREAT | O_TMPFILE)) {
        va_list ap;
        va_start(ap, flags);
        mode = va_arg(ap, mode_t);
        va_end(ap);
    }
    return next(unix_path(p, b), flags, mode);
}
