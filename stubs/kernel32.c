/* Stand-in for kernel32's LocalFree on Linux, built as libkernel32.so by WindowsApi.targets. It
   frees the blocks that the stand-in of AdvAPI32.DLL (advapi32.c) hands out and returns 0; any
   other pointer is left alone and returned unchanged, as the real call reports a failure. */
#include <stdlib.h>
#include "block.h"

intptr_t LocalFree(void *hMem)
{
    block_header *h = (block_header *)hMem - 1;

    if (hMem == NULL || h->magic != BLOCK_MAGIC || h->self != hMem)
        return (intptr_t)hMem;
    h->magic = 0;
    free(h);
    return 0;
}
