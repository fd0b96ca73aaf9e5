/* Stand-in for Windows' kernel32 on Linux: only Sleep, which src/Module1.vb declares. */
#include <time.h>

void Sleep(unsigned int ms)
{
    struct timespec t = { ms / 1000, ms % 1000 * 1000000L };
    while (nanosleep(&t, &t))
        ;
}
