/* Stand-in for the KIShowMsg.exe companion message program, a Windows program that cannot run
 * here. Instead of showing a window it appends its argument, "heading|text", as one line to
 * KIShowMsg.log beside the executable, so the messages can be read. */
#include <stdio.h>
#include <string.h>
#include <unistd.h>

int main(int argc, char **argv)
{
    char path[4096];
    ssize_t n = readlink("/proc/self/exe", path, sizeof path - 32);
    if (n < 0)
        return 1;
    path[n] = '\0';
    strcpy(strrchr(path, '/') + 1, "KIShowMsg.log");
    FILE *log = fopen(path, "a");
    if (!log)
        return 1;
    fprintf(log, "%s\n", argc > 1 ? argv[1] : "");
    fclose(log);
    return 0;
}
