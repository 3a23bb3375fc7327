/* Stand-in for 7-zip32.dll: its export SevenZip alone, which hands the command line to
   Debian's 7-Zip (7zz), with no standard input, and copies its output into the buffer.
   Found by LoadLibrary("7-zip32.dll") through LD_LIBRARY_PATH. */
#include <fcntl.h>
#include <stdlib.h>
#include <string.h>
#include <sys/wait.h>
#include <unistd.h>

int SevenZip(void *hwnd, const char *cmdLine, char *output, int size)
{
    char *line = strdup(cmdLine), *argv[64] = {"7zz"}, *p = line, *w;
    int argc = 1, fd[2], n = 0, r, status = -1;
    /* Words part at blanks; double quotes keep blanks inside a word. */
    while (*p && argc < 63) {
        while (*p == ' ' || *p == '\t') p++;
        if (!*p) break;
        argv[argc++] = w = p;
        for (int quoted = 0; *p && (quoted || (*p != ' ' && *p != '\t')); p++)
            if (*p == '"') quoted = !quoted; else *w++ = *p;
        if (*p) p++;
        *w = 0;
    }
    pipe(fd);
    pid_t pid = fork();
    if (pid == 0) {
        dup2(open("/dev/null", O_RDONLY), 0);
        dup2(fd[1], 1);
        dup2(fd[1], 2);
        execvp("7zz", argv);
        _exit(127);
    }
    close(fd[1]);
    char chunk[4096];
    while ((r = read(fd[0], chunk, sizeof chunk)) > 0)
        for (int i = 0; i < r && n < size - 1; i++) output[n++] = chunk[i];
    if (size > 0) output[n] = 0;
    close(fd[0]);
    waitpid(pid, &status, 0);
    free(line);
    return status != 0;
}
