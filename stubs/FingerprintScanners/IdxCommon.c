/* Stand-in for the Identix common library IdxCommon.dll, with the member 005's IdxCommon wrapper
   calls: IdxGetComputerID, the computer ID that the BioEngine's customer ID and licence string are
   tied to. It is worked out from this machine: 16 hex digits of a hash (64-bit FNV-1a) of
   /etc/machine-id, or of the host name where that file can't be read, so it stays the same from
   one start to the next. No licence is checked here: the IdxBioEngine6 stand-in refuses every one. */
#include <stdint.h>
#include <stdio.h>
#include <string.h>
#include <unistd.h>

#define IDX_OK 0u
#define IDX_ERROR_NO_COMPUTER_ID 0xC0000004u
#define COMPUTER_ID_LENGTH 16

uint32_t IdxGetComputerID(char *computerId)
{
    char source[256] = "";
    FILE *f = fopen("/etc/machine-id", "r");
    if (f)
    {
        if (!fgets(source, sizeof source, f)) source[0] = 0;
        fclose(f);
    }
    source[strcspn(source, "\r\n")] = 0;
    if (!source[0] && (gethostname(source, sizeof source - 1) != 0 || !source[0]))
        return IDX_ERROR_NO_COMPUTER_ID;
    uint64_t hash = 14695981039346656037ull;
    for (const unsigned char *c = (const unsigned char *)source; *c; c++)
        hash = (hash ^ *c) * 1099511628211ull;
    char id[COMPUTER_ID_LENGTH + 1];
    snprintf(id, sizeof id, "%016llX", (unsigned long long)hash);
    memcpy(computerId, id, COMPUTER_ID_LENGTH);
    return IDX_OK;
}
