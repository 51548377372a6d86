/* Stand-in for Sonda.exe and KillALot.exe, other programs of this product that are not in this
 * repository: it only keeps running until it is killed, so that the watchdog sees it. */
#include <unistd.h>

int main(void)
{
    for (;;)
        pause();
}
