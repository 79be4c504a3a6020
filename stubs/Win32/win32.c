/* Stand-in for the Windows API entries that the engine's jobs call under Mono (kernel32, the
 * spooler winspool.drv and shlwapi), found through <dllmap> entries in the assemblies' .config
 * files. Paths arrive as UTF-16; the \\?\ and \\?\UNC\ prefixes are stripped and backslashes are
 * taken as this system's separators. CreateFileW opens the file through Mono's own MonoIO.Open, as
 * Mono's FileStream takes only a handle of its own. The spooler hands the raw job to CUPS.
 * Errors are set as Windows error codes in errno, which Mono keeps for GetLastWin32Error. */
#include <cups/cups.h>
#include <dlfcn.h>
#include <errno.h>
#include <fcntl.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>

#define API __attribute__((visibility("default")))
typedef uint16_t WCHAR;

enum { ERROR_FILE_NOT_FOUND = 2, ERROR_PATH_NOT_FOUND = 3, ERROR_ACCESS_DENIED = 5,
       ERROR_GEN_FAILURE = 31, ERROR_FILE_EXISTS = 80, ERROR_DISK_FULL = 112,
       ERROR_INVALID_PRINTER_NAME = 1801 };

static int fail(int winerr) { errno = winerr; return 0; }

static int fail_errno(void)
{
    switch (errno) {
    case ENOENT: return fail(ERROR_FILE_NOT_FOUND);
    case ENOTDIR: return fail(ERROR_PATH_NOT_FOUND);
    case EACCES: case EPERM: case EROFS: case EISDIR: return fail(ERROR_ACCESS_DENIED);
    case EEXIST: return fail(ERROR_FILE_EXISTS);
    case ENOSPC: return fail(ERROR_DISK_FULL);
    default: return fail(ERROR_GEN_FAILURE);
    }
}

/* UTF-16 to UTF-8; with is_path, the long-path prefixes go and backslashes become slashes. */
static char *utf8(const WCHAR *w, int is_path)
{
    if (!w) return NULL;
    if (is_path && w[0] == '\\' && w[1] == '\\' && w[2] == '?' && w[3] == '\\') {
        w += 4;
        if ((w[0] | 32) == 'u' && (w[1] | 32) == 'n' && (w[2] | 32) == 'c' && w[3] == '\\')
            w += 3; /* \\?\UNC\srv\share -> \srv\share, as Mono takes \\srv\share */
    }
    size_t n = 0;
    while (w[n]) n++;
    char *s = malloc(n * 3 + 1), *o = s;
    if (!s) return NULL;
    for (size_t i = 0; i < n; i++) {
        uint32_t c = w[i];
        if (c >= 0xD800 && c < 0xDC00 && w[i + 1] >= 0xDC00 && w[i + 1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (w[++i] - 0xDC00);
        if (is_path && c == '\\') c = '/';
        if (c < 0x80) *o++ = (char)c;
        else if (c < 0x800) { *o++ = (char)(0xC0 | c >> 6); *o++ = (char)(0x80 | (c & 63)); }
        else if (c < 0x10000) { *o++ = (char)(0xE0 | c >> 12); *o++ = (char)(0x80 | (c >> 6 & 63)); *o++ = (char)(0x80 | (c & 63)); }
        else { *o++ = (char)(0xF0 | c >> 18); *o++ = (char)(0x80 | (c >> 12 & 63)); *o++ = (char)(0x80 | (c >> 6 & 63)); *o++ = (char)(0x80 | (c & 63)); }
    }
    *o = 0;
    return s;
}

/* ---------- kernel32 ---------- */

API int CopyFileW(const WCHAR *existing, const WCHAR *newname, int fail_if_exists)
{
    char *src = utf8(existing, 1), *dst = utf8(newname, 1);
    int in = -1, out = -1, ok = 0;
    struct stat st;
    char buf[65536];
    ssize_t n = 0;
    if (!src || !dst) { fail(ERROR_PATH_NOT_FOUND); goto done; }
    if ((in = open(src, O_RDONLY)) < 0 || fstat(in, &st) < 0) { fail_errno(); goto done; }
    if ((out = open(dst, O_WRONLY | O_CREAT | (fail_if_exists ? O_EXCL : O_TRUNC), st.st_mode & 0777)) < 0) { fail_errno(); goto done; }
    while ((n = read(in, buf, sizeof buf)) > 0)
        if (write(out, buf, (size_t)n) != n) { n = -1; break; }
    if (n < 0) { fail_errno(); goto done; }
    /* CopyFile keeps the source's times. */
    struct timespec times[2] = { st.st_atim, st.st_mtim };
    futimens(out, times);
    ok = 1;
done:
    if (in >= 0) close(in);
    if (out >= 0 && close(out) < 0 && ok) ok = fail_errno();
    free(src); free(dst);
    return ok;
}

API int DeleteFileW(const WCHAR *name)
{
    char *path = utf8(name, 1);
    int ok = path && unlink(path) == 0 ? 1 : fail_errno();
    free(path);
    return ok;
}

/* Mono's embedding API, exported by the runtime that loaded this library. */
typedef void *(*get_corlib_fn)(void);
typedef void *(*class_from_name_fn)(void *, const char *, const char *);
typedef void *(*desc_new_fn)(const char *, int);
typedef void *(*desc_search_fn)(void *, void *);
typedef void *(*domain_get_fn)(void);
typedef void *(*string_new_fn)(void *, const char *);
typedef void *(*runtime_invoke_fn)(void *, void *, void **, void **);
typedef void *(*object_unbox_fn)(void *);

#define INVALID_HANDLE ((intptr_t)-1)

/* dwDesiredAccess, dwShareMode, dwCreationDisposition and the FILE_FLAG_ options map onto
 * FileAccess, FileShare, FileMode and FileOptions, whose values are Windows' own. */
API intptr_t CreateFileW(const WCHAR *name, uint32_t access, uint32_t share, void *security,
                         uint32_t disposition, uint32_t flags, void *tmpl)
{
    static void *open_method;
    domain_get_fn domain_get = (domain_get_fn)dlsym(RTLD_DEFAULT, "mono_domain_get");
    string_new_fn string_new = (string_new_fn)dlsym(RTLD_DEFAULT, "mono_string_new");
    runtime_invoke_fn invoke = (runtime_invoke_fn)dlsym(RTLD_DEFAULT, "mono_runtime_invoke");
    object_unbox_fn unbox = (object_unbox_fn)dlsym(RTLD_DEFAULT, "mono_object_unbox");
    if (!open_method) {
        get_corlib_fn get_corlib = (get_corlib_fn)dlsym(RTLD_DEFAULT, "mono_get_corlib");
        class_from_name_fn class_from_name = (class_from_name_fn)dlsym(RTLD_DEFAULT, "mono_class_from_name");
        desc_new_fn desc_new = (desc_new_fn)dlsym(RTLD_DEFAULT, "mono_method_desc_new");
        desc_search_fn desc_search = (desc_search_fn)dlsym(RTLD_DEFAULT, "mono_method_desc_search_in_class");
        if (get_corlib && class_from_name && desc_new && desc_search) {
            void *monoio = class_from_name(get_corlib(), "System.IO", "MonoIO");
            void *desc = desc_new("MonoIO:Open(string,FileMode,FileAccess,FileShare,FileOptions,MonoIOError&)", 0);
            if (monoio && desc) open_method = desc_search(desc, monoio);
        }
    }
    if (!open_method || !domain_get || !string_new || !invoke || !unbox) { fail(ERROR_GEN_FAILURE); return INVALID_HANDLE; }

    char *path = utf8(name, 1);
    if (!path) { fail(ERROR_PATH_NOT_FOUND); return INVALID_HANDLE; }
    int32_t mode = (int32_t)disposition;
    int32_t file_access = ((access & 0x90000001u) ? 1 : 0) | ((access & 0x50000006u) ? 2 : 0);
    int32_t file_share = (int32_t)(share & 7);
    int32_t options = (int32_t)(flags & 0xDC000000u);
    int32_t error = 0;
    void *args[] = { string_new(domain_get(), path), &mode, &file_access, &file_share, &options, &error };
    void *exc = NULL;
    void *boxed = invoke(open_method, NULL, args, &exc);
    free(path);
    intptr_t h = (!exc && boxed) ? *(intptr_t *)unbox(boxed) : INVALID_HANDLE;
    if (h == INVALID_HANDLE) fail(error ? error : ERROR_GEN_FAILURE);
    return h;
}

/* ---------- winspool.drv: a raw job handed to CUPS ---------- */

typedef struct { char *printer; int job; } printer_t;
typedef struct { WCHAR *pDocName, *pOutputFile, *pDatatype; } DOC_INFO_1W;

API int OpenPrinterW(const WCHAR *name, printer_t **handle, void *defaults)
{
    char *printer = utf8(name, 0);
    cups_dest_t *dest = printer ? cupsGetNamedDest(CUPS_HTTP_DEFAULT, printer, NULL) : NULL;
    if (!dest) { free(printer); return fail(ERROR_INVALID_PRINTER_NAME); }
    cupsFreeDests(1, dest);
    *handle = calloc(1, sizeof **handle);
    (*handle)->printer = printer;
    return 1;
}

API int StartDocPrinterW(printer_t *p, uint32_t level, const DOC_INFO_1W *info)
{
    char *title = utf8(info->pDocName, 0);
    p->job = cupsCreateJob(CUPS_HTTP_DEFAULT, p->printer, title ? title : "", 0, NULL);
    if (p->job && cupsStartDocument(CUPS_HTTP_DEFAULT, p->printer, p->job, title, CUPS_FORMAT_RAW, 1) != HTTP_STATUS_CONTINUE) {
        cupsCancelJob2(CUPS_HTTP_DEFAULT, p->printer, p->job, 0);
        p->job = 0;
    }
    free(title);
    return p->job ? p->job : fail(ERROR_GEN_FAILURE);
}

API int StartPagePrinter(printer_t *p) { return p->job ? 1 : fail(ERROR_GEN_FAILURE); }

API int EndPagePrinter(printer_t *p) { return p->job ? 1 : fail(ERROR_GEN_FAILURE); }

API int WritePrinter(printer_t *p, const void *buf, uint32_t count, uint32_t *written)
{
    *written = 0;
    if (!p->job || cupsWriteRequestData(CUPS_HTTP_DEFAULT, buf, count) != HTTP_STATUS_CONTINUE)
        return fail(ERROR_GEN_FAILURE);
    *written = count;
    return 1;
}

API int EndDocPrinter(printer_t *p)
{
    int ok = p->job && cupsFinishDocument(CUPS_HTTP_DEFAULT, p->printer) == IPP_STATUS_OK;
    p->job = 0;
    return ok ? 1 : fail(ERROR_GEN_FAILURE);
}

API int ClosePrinter(printer_t *p)
{
    free(p->printer);
    free(p);
    return 1;
}

/* ---------- shlwapi ---------- */

/* IsOS (ordinal 437): this machine is a workstation, so it is no server (OS_ANYSERVER 29). */
API int IsOS(uint32_t os) { return 0; }
