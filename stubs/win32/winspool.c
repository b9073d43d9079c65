/*
 * Stand-in for the Windows Winspool.drv call SetDefaultPrinter (CUtilites): makes the named
 * queue the CUPS default with `lpadmin -d <name>` and returns whether that worked.
 */
#include <stdint.h>
#include <stdlib.h>
#include <sys/wait.h>
#include <unistd.h>

typedef uint16_t WCHAR;

int SetDefaultPrinter(const WCHAR *pszPrinter)
{
    size_t n = 0, o = 0;
    while (pszPrinter && pszPrinter[n]) n++;
    char *name = malloc(n * 3 + 1);
    for (size_t i = 0; i < n; i++) {
        uint32_t c = pszPrinter[i];
        if (c < 0x80) name[o++] = (char)c;
        else if (c < 0x800) { name[o++] = 0xC0 | (c >> 6); name[o++] = 0x80 | (c & 0x3F); }
        else { name[o++] = 0xE0 | (c >> 12); name[o++] = 0x80 | ((c >> 6) & 0x3F); name[o++] = 0x80 | (c & 0x3F); }
    }
    name[o] = 0;
    int status = -1;
    pid_t pid = fork();
    if (pid == 0) {
        execlp("lpadmin", "lpadmin", "-d", name, (char *)NULL);
        _exit(127);
    }
    if (pid > 0) waitpid(pid, &status, 0);
    free(name);
    return pid > 0 && WIFEXITED(status) && WEXITSTATUS(status) == 0;
}
