/* Stand-in for the Windows security API of AdvAPI32.DLL on Linux, built as libAdvAPI32.DLL.so by
   WindowsApi.targets; LocalFree is in kernel32.c. It serves the four calls that src/NTFS.vb
   declares, and records what they ask rather than enforcing it: an object's security descriptor
   is the text of its extended attribute user.ntfs.sd, in SDDL's shape, "D:", then "P" when the
   DACL is protected, then one "(A;FLAGS;0xMASK;;;ACCOUNT)" per entry. An ACL is the entries'
   part of that text alone. Accounts are this machine's users and groups. */
#include <errno.h>
#include <grp.h>
#include <pwd.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/xattr.h>
#include "block.h"

#define SD_ATTRIBUTE "user.ntfs.sd"
#define NOT_USED_ACCESS 0
#define SET_ACCESS 2
#define DACL_SECURITY_INFORMATION 4
#define PROTECTED_DACL_SECURITY_INFORMATION 0x80000000u

#pragma pack(push, 4)
typedef struct {
    int32_t pMultipleTrustee, MultipleTrusteeOperation, TrusteeForm, TrusteeType;
    char *ptstrName;
} TRUSTEE;

typedef struct {
    int32_t grfAccessPermissions, grfAccessMode, grfInheritance;
    TRUSTEE Trustee;
} EXPLICIT_ACCESS;
#pragma pack(pop)

static const char *inheritance_flags[] = {"", "OI", "CI", "OICI"};

static char *new_block(size_t size)
{
    block_header *h = malloc(sizeof *h + size);

    h->magic = BLOCK_MAGIC;
    h->self = h + 1;
    return h->self;
}

/* A BSTR (UTF-16 units, their byte length in the 4 bytes before them) as malloc'd UTF-8. */
static char *utf8(const uint16_t *s)
{
    uint32_t n = ((const uint32_t *)s)[-1] / 2, i = 0, c;
    unsigned char *out = malloc(n * 3 + 1), *o = out;

    while (i < n) {
        c = s[i++];
        if (c >= 0xD800 && c < 0xDC00 && i < n && s[i] >= 0xDC00 && s[i] < 0xE000)
            c = 0x10000 + ((c - 0xD800) << 10) + (s[i++] - 0xDC00);
        if (c < 0x80) {
            *o++ = c;
        } else if (c < 0x800) {
            *o++ = 0xC0 | c >> 6;
            *o++ = 0x80 | (c & 0x3F);
        } else if (c < 0x10000) {
            *o++ = 0xE0 | c >> 12;
            *o++ = 0x80 | (c >> 6 & 0x3F);
            *o++ = 0x80 | (c & 0x3F);
        } else {
            *o++ = 0xF0 | c >> 18;
            *o++ = 0x80 | (c >> 12 & 0x3F);
            *o++ = 0x80 | (c >> 6 & 0x3F);
            *o++ = 0x80 | (c & 0x3F);
        }
    }
    *o = 0;
    return (char *)out;
}

static int win32_error(int error)
{
    switch (error) {
    case ENOENT: return 2;              /* ERROR_FILE_NOT_FOUND */
    case ENOTDIR: return 3;             /* ERROR_PATH_NOT_FOUND */
    case EACCES: case EPERM: return 5;  /* ERROR_ACCESS_DENIED */
    case ENOTSUP: return 50;            /* ERROR_NOT_SUPPORTED */
    default: return 31;                 /* ERROR_GEN_FAILURE */
    }
}

/* Removes every entry of the account from the ACL text. */
static void drop_account(char *acl, const char *account)
{
    char *entry = acl, *end, *name;

    while ((entry = strchr(entry, '(')) != NULL) {
        end = strchr(entry, ')');
        for (name = end; name[-1] != ';'; name--)
            ;
        if ((size_t)(end - name) == strlen(account) && strncmp(name, account, end - name) == 0)
            memmove(entry, end + 1, strlen(end + 1) + 1);
        else
            entry = end + 1;
    }
}

void BuildExplicitAccessWithName(EXPLICIT_ACCESS *pExplicitAccess, uint16_t **pTrusteeName,
                                 int32_t AccessPermissions, int16_t AccessMode, int32_t Inheritance)
{
    pExplicitAccess->grfAccessPermissions = AccessPermissions;
    pExplicitAccess->grfAccessMode = AccessMode;
    pExplicitAccess->grfInheritance = Inheritance;
    pExplicitAccess->Trustee.pMultipleTrustee = 0;
    pExplicitAccess->Trustee.MultipleTrusteeOperation = 0; /* NO_MULTIPLE_TRUSTEE */
    pExplicitAccess->Trustee.TrusteeForm = 1;              /* TRUSTEE_IS_NAME */
    pExplicitAccess->Trustee.TrusteeType = 0;              /* TRUSTEE_IS_UNKNOWN */
    pExplicitAccess->Trustee.ptstrName = utf8(*pTrusteeName);
}

int32_t SetEntriesInAcl(int32_t cCountOfExplicitEntries, EXPLICIT_ACCESS *pListOfExplicitEntries,
                        const char *OldAcl, char **NewAcl)
{
    size_t size = (OldAcl ? strlen(OldAcl) : 0) + 1;
    EXPLICIT_ACCESS *e;
    char *acl;
    int i;

    for (i = 0; i < cCountOfExplicitEntries; i++) {
        e = &pListOfExplicitEntries[i];
        if (e->grfAccessMode == NOT_USED_ACCESS)
            continue;
        if (e->grfAccessMode != SET_ACCESS || e->Trustee.ptstrName == NULL)
            return 87; /* ERROR_INVALID_PARAMETER: only SET_ACCESS by name is served */
        if (getpwnam(e->Trustee.ptstrName) == NULL && getgrnam(e->Trustee.ptstrName) == NULL)
            return 1332; /* ERROR_NONE_MAPPED */
        size += strlen(e->Trustee.ptstrName) + 32;
    }
    acl = new_block(size);
    strcpy(acl, OldAcl ? OldAcl : "");
    for (i = 0; i < cCountOfExplicitEntries; i++) {
        e = &pListOfExplicitEntries[i];
        if (e->grfAccessMode == NOT_USED_ACCESS)
            continue;
        drop_account(acl, e->Trustee.ptstrName);
        sprintf(acl + strlen(acl), "(A;%s;0x%x;;;%s)", inheritance_flags[e->grfInheritance & 3],
                (unsigned)e->grfAccessPermissions, e->Trustee.ptstrName);
    }
    *NewAcl = acl;
    return 0;
}

int32_t GetNamedSecurityInfo(uint16_t **pObjectName, int32_t ObjectType, int32_t SecurityInfo,
                             void **ppsidOwner, void **ppsidGroup, char **ppDacl, void **ppSacl,
                             char **ppSecurityDescriptor)
{
    char *path = utf8(*pObjectName), *sd, *dacl;
    ssize_t size = getxattr(path, SD_ATTRIBUTE, NULL, 0);

    if (size < 0 && errno != ENODATA) {
        free(path);
        return win32_error(errno);
    }
    if (size < 0) {
        sd = new_block(3);
        strcpy(sd, "D:"); /* no descriptor stored yet: an empty, unprotected DACL */
    } else {
        sd = new_block(size + 1);
        size = getxattr(path, SD_ATTRIBUTE, sd, size);
        sd[size < 0 ? 0 : size] = 0;
    }
    free(path);
    dacl = strchr(sd, '(');
    *ppDacl = dacl ? dacl : sd + strlen(sd);
    *ppSecurityDescriptor = sd;
    return 0;
}

int32_t SetNamedSecurityInfo(uint16_t **pObjectName, int32_t ObjectType, uint32_t SecurityInfo,
                             void *psidOwner, void *psidGroup, const char *pDacl, void *pSacl)
{
    const char *dacl = pDacl ? pDacl : "";
    char *path, *sd;
    int32_t result = 0;

    if (!(SecurityInfo & DACL_SECURITY_INFORMATION))
        return 0;
    path = utf8(*pObjectName);
    sd = malloc(strlen(dacl) + 4);
    sprintf(sd, "D:%s%s", SecurityInfo & PROTECTED_DACL_SECURITY_INFORMATION ? "P" : "", dacl);
    if (setxattr(path, SD_ATTRIBUTE, sd, strlen(sd), 0) != 0)
        result = win32_error(errno);
    free(sd);
    free(path);
    return result;
}
