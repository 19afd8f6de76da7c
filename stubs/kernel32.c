/* Stand-in for Windows' kernel32, built into libkernel32.so beside VisioHelper.exe, where Mono
 * finds it for the "kernel32" of Win32Interop and CCommon. It holds only the functions that the
 * helper calls, each done with POSIX calls. Paths arrive as UTF-16 with the "\\?\" or "\\?\UNC\"
 * prefix; the prefix is taken off and backslashes are read as slashes. Handles are file
 * descriptors, -1 standing for INVALID_HANDLE_VALUE. POSIX has no share modes: they are not
 * enforced. */
#define _GNU_SOURCE
#include <errno.h>
#include <fcntl.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>

typedef uint16_t WCHAR;
typedef struct { uint32_t dwLowDateTime, dwHighDateTime; } FILETIME;
typedef struct {
    uint32_t dwFileAttributes;
    FILETIME ftCreationTime, ftLastAccessTime, ftLastWriteTime;
    uint32_t nFileSizeHigh, nFileSizeLow, dwReserved0, dwReserved1;
    WCHAR cFileName[260];
    WCHAR cAlternateFileName[14];
} WIN32_FIND_DATAW;

static __thread uint32_t last_error;

/* Win32 error codes for the usual errno values. */
static int fail(void) {
    switch (errno) {
    case ENOENT: case ENOTDIR: last_error = 2; break;   /* ERROR_FILE_NOT_FOUND */
    case EACCES: case EPERM: last_error = 5; break;     /* ERROR_ACCESS_DENIED */
    case EEXIST: last_error = 80; break;                /* ERROR_FILE_EXISTS */
    default: last_error = 31;                           /* ERROR_GEN_FAILURE */
    }
    return 0;
}

/* A UTF-16 Windows path as a UTF-8 POSIX path; the caller frees it. */
static char *posix_path(const WCHAR *w) {
    size_t n = 0;
    while (w[n]) n++;
    char *s = malloc(3 * n + 1), *p = s;
    for (; *w; w++) {
        uint32_t c = *w;
        if (c >= 0xD800 && c < 0xDC00 && w[1] >= 0xDC00 && w[1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (*++w - 0xDC00);
        if (c < 0x80) *p++ = c == '\\' ? '/' : (char)c;
        else if (c < 0x800) { *p++ = 0xC0 | c >> 6; *p++ = 0x80 | (c & 0x3F); }
        else if (c < 0x10000) { *p++ = 0xE0 | c >> 12; *p++ = 0x80 | (c >> 6 & 0x3F); *p++ = 0x80 | (c & 0x3F); }
        else { *p++ = 0xF0 | c >> 18; *p++ = 0x80 | (c >> 12 & 0x3F); *p++ = 0x80 | (c >> 6 & 0x3F); *p++ = 0x80 | (c & 0x3F); }
    }
    *p = 0;
    if (!strncmp(s, "//?/UNC/", 8)) memmove(s + 2, s + 8, strlen(s + 8) + 1);
    else if (!strncmp(s, "//?/", 4)) memmove(s, s + 4, strlen(s + 4) + 1);
    return s;
}

static FILETIME filetime(time_t t) {
    uint64_t n = ((uint64_t)t + 11644473600ULL) * 10000000ULL; /* 100 ns since 1601 */
    FILETIME f = { (uint32_t)n, (uint32_t)(n >> 32) };
    return f;
}

intptr_t FindFirstFileW(const WCHAR *lpFileName, WIN32_FIND_DATAW *data) {
    char *path = posix_path(lpFileName);
    struct stat st;
    int fd = open(path, O_PATH);
    if (fd < 0 || fstat(fd, &st)) { fail(); if (fd >= 0) close(fd); free(path); return -1; }
    memset(data, 0, sizeof *data);
    data->dwFileAttributes = S_ISDIR(st.st_mode) ? 0x10 : 0x80; /* DIRECTORY or NORMAL */
    data->ftCreationTime = filetime(st.st_ctime);
    data->ftLastAccessTime = filetime(st.st_atime);
    data->ftLastWriteTime = filetime(st.st_mtime);
    data->nFileSizeHigh = (uint32_t)((uint64_t)st.st_size >> 32);
    data->nFileSizeLow = (uint32_t)st.st_size;
    const char *name = strrchr(path, '/') ? strrchr(path, '/') + 1 : path;
    for (int i = 0; *name && i < 259; i++) { /* the name back to UTF-16 */
        uint32_t c = (unsigned char)*name++;
        int more = c >= 0xF0 ? 3 : c >= 0xE0 ? 2 : c >= 0xC0 ? 1 : 0;
        c &= more ? 0x3F >> more : 0x7F;
        while (more-- && *name) c = c << 6 | (*name++ & 0x3F);
        if (c >= 0x10000 && i < 258) { c -= 0x10000; data->cFileName[i++] = 0xD800 + (c >> 10); c = 0xDC00 + (c & 0x3FF); }
        data->cFileName[i] = (WCHAR)c;
    }
    free(path);
    return fd;
}

int FindClose(intptr_t hFindFile) { return close((int)hFindFile) ? fail() : 1; }

int CloseHandle(intptr_t hObject) { return close((int)hObject) ? fail() : 1; }

intptr_t CreateFileW(const WCHAR *lpFileName, uint32_t dwDesiredAccess, uint32_t dwShareMode, void *lpSecurityAttributes,
                     uint32_t dwCreationDisposition, uint32_t dwFlagsAndAttributes, intptr_t hTemplateFile) {
    /* CREATE_NEW 1, CREATE_ALWAYS 2, OPEN_EXISTING 3, OPEN_ALWAYS 4, TRUNCATE_EXISTING 5 */
    static const int dispositions[] = { 0, O_CREAT | O_EXCL, O_CREAT | O_TRUNC, 0, O_CREAT, O_TRUNC };
    int reads = dwDesiredAccess & 0x90000001u, writes = dwDesiredAccess & 0x50000002u; /* GENERIC_ALL, GENERIC_ and FILE_ bits */
    int flags = (reads && writes ? O_RDWR : writes ? O_WRONLY : O_RDONLY) | (dwCreationDisposition < 6 ? dispositions[dwCreationDisposition] : 0);
    char *path = posix_path(lpFileName);
    int fd = open(path, flags, 0666);
    if (fd < 0) fail();
    free(path);
    (void)dwShareMode, (void)lpSecurityAttributes, (void)dwFlagsAndAttributes, (void)hTemplateFile;
    return fd;
}

int CopyFileW(const WCHAR *lpExistingFileName, const WCHAR *lpNewFileName, int bFailIfExists) {
    char *src = posix_path(lpExistingFileName), *dst = posix_path(lpNewFileName), buf[65536];
    struct stat st;
    int in = open(src, O_RDONLY), out = -1, ok = 0;
    ssize_t n = 0;
    if (in >= 0 && !fstat(in, &st)) {
        if (S_ISDIR(st.st_mode)) errno = EACCES;
        else out = open(dst, O_WRONLY | O_CREAT | O_TRUNC | (bFailIfExists ? O_EXCL : 0), st.st_mode & 0777);
    }
    if (out >= 0) {
        while ((n = read(in, buf, sizeof buf)) > 0 && write(out, buf, n) == n) {}
        ok = n == 0;
    }
    if (!ok) fail();
    if (in >= 0) close(in);
    if (out >= 0 && close(out)) ok = fail();
    free(src);
    free(dst);
    return ok;
}

uint32_t GetLastError(void) { return last_error; }

int DeleteFileW(const WCHAR *lpFileName) {
    char *path = posix_path(lpFileName);
    int ok = unlink(path) ? fail() : 1;
    free(path);
    return ok;
}

int GetFileSizeEx(intptr_t hFile, int64_t *lpFileSize) {
    struct stat st;
    if (fstat((int)hFile, &st)) return fail();
    *lpFileSize = st.st_size;
    return 1;
}

void ExitProcess(uint32_t uExitCode) {
    fflush(NULL);
    _exit((int)uExitCode);
}
