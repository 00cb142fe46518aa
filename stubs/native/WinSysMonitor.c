/* Stand-in for the WinSysMonitor.exe companion monitor program, a Windows program that cannot run
 * here. It only stays running until it is ended, so the service's login watch can start it and
 * its liveness watch can find it by name. */
#include <unistd.h>

int main(void)
{
    for (;;)
        pause();
}
