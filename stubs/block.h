/* Part of the stand-in for the Windows API (see advapi32.c). Every block that advapi32.c hands
   out starts with this header, so that LocalFree in kernel32.c knows its blocks from any other
   pointer. */
#include <stdint.h>

#define BLOCK_MAGIC 0x4b4c424c41434f4cULL

typedef struct {
    uint64_t magic;
    void *self; /* the address handed out, just past this header */
} block_header;
