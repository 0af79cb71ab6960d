/*
 * Stand-in for kernel32, the Windows DLL that clsFile and clsSftp declare and that can't be had
 * under Mono: only the five functions the jobs call, built as libkernel32.so by stubs/setup.sh.
 * A "process handle" here is the process id that Shell returned.
 */
#include <ctype.h>
#include <errno.h>
#include <signal.h>
#include <stdio.h>
#include <string.h>
#include <strings.h>
#include <time.h>

#define WAIT_TIMEOUT 0x102

static char *trim(char *s)
{
    char *e;

    while (isspace((unsigned char)*s))
        s++;
    e = s + strlen(s);
    while (e > s && isspace((unsigned char)e[-1]))
        *--e = '\0';
    return s;
}

/* The value of key in [section] of an INI file whose path is written with "\", else the default. */
int GetPrivateProfileStringA(const char *section, const char *key, const char *def,
                             char *out, int size, const char *file)
{
    char path[4096], line[1024], *p, *eq;
    const char *val = def;
    int in = 0, n;
    FILE *fp;

    snprintf(path, sizeof path, "%s", file);
    for (p = path; *p; p++)
        if (*p == '\\')
            *p = '/';
    fp = fopen(path, "r");
    while (fp && fgets(line, sizeof line, fp)) {
        p = trim(line);
        if (*p == '[') {
            if ((eq = strchr(p, ']')) != NULL)
                *eq = '\0';
            in = strcasecmp(p + 1, section) == 0;
        } else if (in && (eq = strchr(p, '=')) != NULL) {
            *eq = '\0';
            if (strcasecmp(trim(p), key) == 0) {
                val = trim(eq + 1);
                break;
            }
        }
    }
    n = snprintf(out, size, "%s", val);
    if (fp)
        fclose(fp);
    return n < size ? n : size - 1;
}

int OpenProcess(int access, int inherit, int pid)
{
    return pid;
}

void Sleep(int ms)
{
    struct timespec t = { ms / 1000, (long)(ms % 1000) * 1000000 };

    nanosleep(&t, NULL);
}

/* 0 once the process has ended (Mono reaps its own children), WAIT_TIMEOUT when ms run out. */
int WaitForSingleObject(int pid, int ms)
{
    unsigned waited = 0;

    while (!(kill(pid, 0) == -1 && errno == ESRCH)) {
        if (waited >= (unsigned)ms)
            return WAIT_TIMEOUT;
        Sleep(10);
        waited += 10;
    }
    return 0;
}

int CloseHandle(int handle)
{
    return 1;
}
