/* Stand-in for the Windows psapi.dll call EmptyWorkingSet, for Mono on machines without
   Windows: it gives the process's free heap back to the system. */
#include <malloc.h>

int EmptyWorkingSet(void *hProcess)
{
    (void)hProcess;
    malloc_trim(0);
    return 1;
}
