/*
 * Stand-in for the Windows kernel32.dll file calls the programs make (Win32Interop, CABCHelper):
 * FindFirstFileW, FindClose, CopyFileW, DeleteFileW, GetLastError and ExitProcess, done with the
 * Linux file calls. Paths come as UTF-16 with the \\?\ or \\?\UNC\ prefix and may hold backslashes.
 */
#include <errno.h>
#include <fcntl.h>
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <unistd.h>

typedef uint16_t WCHAR;
typedef uint32_t DWORD;
typedef int BOOL;

typedef struct { DWORD dwLowDateTime, dwHighDateTime; } FILETIME;

typedef struct {
    DWORD dwFileAttributes;
    FILETIME ftCreationTime, ftLastAccessTime, ftLastWriteTime;
    DWORD nFileSizeHigh, nFileSizeLow, dwReserved0, dwReserved1;
    WCHAR cFileName[260];
    WCHAR cAlternateFileName[14];
} WIN32_FIND_DATAW;

#define INVALID_HANDLE_VALUE ((void *)(intptr_t)-1)
#define FILE_ATTRIBUTE_READONLY 0x01
#define FILE_ATTRIBUTE_DIRECTORY 0x10
#define FILE_ATTRIBUTE_NORMAL 0x80

static __thread DWORD last_error;

/* Win32 error code for errno: file/path not found, access denied, file exists, else general failure. */
static void set_error(int e)
{
    last_error = e == ENOENT ? 2 : e == ENOTDIR ? 3 : (e == EACCES || e == EPERM) ? 5 : e == EEXIST ? 80 : 31;
}

/* UTF-16 path without its \\?\ or \\?\UNC\ prefix, as a UTF-8 Linux path with '/' for '\'. */
static char *linux_path(const WCHAR *w)
{
    static const char unc[] = "\\\\?\\UNC\\", plain[] = "\\\\?\\";
    size_t n = 0, i = 0, o = 0;
    while (w[n]) n++;
    char *s = malloc(n * 3 + 3);
    int is_unc = n >= 8, is_plain = n >= 4;
    for (size_t k = 0; k < 8 && is_unc; k++) is_unc = w[k] == (WCHAR)unc[k];
    for (size_t k = 0; k < 4 && is_plain; k++) is_plain = w[k] == (WCHAR)plain[k];
    if (is_unc) { i = 8; s[o++] = '/'; s[o++] = '/'; }
    else if (is_plain) i = 4;
    for (; i < n; i++) {
        uint32_t c = w[i];
        if (c >= 0xD800 && c < 0xDC00 && i + 1 < n && w[i + 1] >= 0xDC00 && w[i + 1] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (w[++i] - 0xDC00);
        if (c == '\\') c = '/';
        if (c < 0x80) s[o++] = (char)c;
        else if (c < 0x800) { s[o++] = 0xC0 | (c >> 6); s[o++] = 0x80 | (c & 0x3F); }
        else if (c < 0x10000) { s[o++] = 0xE0 | (c >> 12); s[o++] = 0x80 | ((c >> 6) & 0x3F); s[o++] = 0x80 | (c & 0x3F); }
        else { s[o++] = 0xF0 | (c >> 18); s[o++] = 0x80 | ((c >> 12) & 0x3F); s[o++] = 0x80 | ((c >> 6) & 0x3F); s[o++] = 0x80 | (c & 0x3F); }
    }
    s[o] = 0;
    return s;
}

/* Seconds since 1970 as a FILETIME (100 ns steps since 1601). */
static FILETIME filetime(struct timespec t)
{
    uint64_t v = ((uint64_t)t.tv_sec + 11644473600ULL) * 10000000ULL + (uint64_t)t.tv_nsec / 100;
    FILETIME f = { (DWORD)v, (DWORD)(v >> 32) };
    return f;
}

void *FindFirstFileW(const WCHAR *lpFileName, WIN32_FIND_DATAW *lpFindFileData)
{
    char *path = linux_path(lpFileName);
    struct stat st;
    int rc = stat(path, &st);
    if (rc != 0) {
        set_error(errno);
        free(path);
        return INVALID_HANDLE_VALUE;
    }
    memset(lpFindFileData, 0, sizeof *lpFindFileData);
    lpFindFileData->dwFileAttributes = S_ISDIR(st.st_mode) ? FILE_ATTRIBUTE_DIRECTORY
        : access(path, W_OK) != 0 ? FILE_ATTRIBUTE_READONLY : FILE_ATTRIBUTE_NORMAL;
    lpFindFileData->ftCreationTime = filetime(st.st_ctim);
    lpFindFileData->ftLastAccessTime = filetime(st.st_atim);
    lpFindFileData->ftLastWriteTime = filetime(st.st_mtim);
    lpFindFileData->nFileSizeHigh = (DWORD)((uint64_t)st.st_size >> 32);
    lpFindFileData->nFileSizeLow = (DWORD)st.st_size;
    /* cFileName holds the last part of the name, as the input spelled it. */
    size_t n = 0, start = 0;
    while (lpFileName[n]) {
        if (lpFileName[n] == '\\' || lpFileName[n] == '/') start = n + 1;
        n++;
    }
    for (size_t k = 0; start + k < n && k < 259; k++) lpFindFileData->cFileName[k] = lpFileName[start + k];
    free(path);
    last_error = 0;
    return malloc(1);
}

BOOL FindClose(void *hFindFile)
{
    free(hFindFile);
    return 1;
}

BOOL CopyFileW(const WCHAR *lpExistingFileName, const WCHAR *lpNewFileName, BOOL bFailIfExists)
{
    char *src = linux_path(lpExistingFileName), *dst = linux_path(lpNewFileName);
    char buf[65536];
    ssize_t got = 0;
    struct stat st;
    int in = open(src, O_RDONLY), out = -1, err = 0;
    if (in < 0 || fstat(in, &st) != 0) err = errno;
    else if ((out = open(dst, O_WRONLY | O_CREAT | O_TRUNC | (bFailIfExists ? O_EXCL : 0), st.st_mode & 0777)) < 0) err = errno;
    else {
        while ((got = read(in, buf, sizeof buf)) > 0)
            if (write(out, buf, (size_t)got) != got) { err = errno; break; }
        if (got < 0) err = errno;
    }
    if (out >= 0 && close(out) != 0 && !err) err = errno;
    if (in >= 0) close(in);
    free(src);
    free(dst);
    if (err) { set_error(err); return 0; }
    last_error = 0;
    return 1;
}

BOOL DeleteFileW(const WCHAR *lpFileName)
{
    char *path = linux_path(lpFileName);
    int rc = unlink(path);
    if (rc != 0) set_error(errno); else last_error = 0;
    free(path);
    return rc == 0;
}

DWORD GetLastError(void)
{
    return last_error;
}

/* VB's Declare passes the code as a 64-bit Long. */
void ExitProcess(int64_t uExitCode)
{
    fflush(NULL);
    _exit((int)uExitCode);
}
