/* Stand-in for the Identix BioEngine 6 library IdxBioEngine6.dll, with the members 005's
   IdxBioEngine6 wrapper calls. IdxSetBioEngineLicense, the vendor's customer licence check, always
   refuses: no licence is made for it. The matcher reaches the other members only behind the
   licence: verify handles are plain working handles, and IdxVerifyFinger holds no matcher and
   returns the licence error, since no licence is ever set. */
#include <stdint.h>

#define IDX_OK 0u
#define IDX_ERROR_INVALID_HANDLE 0xC0000001u
#define IDX_ERROR_NOT_LICENSED 0xC0000002u
#define MAX_HANDLES 16

static int open_handles[MAX_HANDLES];

uint32_t IdxCreateFingerVerifyHandle(int32_t *handle, int32_t threads)
{
    for (int i = 0; i < MAX_HANDLES; i++)
        if (!open_handles[i]) { open_handles[i] = 1; *handle = i + 1; return IDX_OK; }
    *handle = 0;
    return IDX_ERROR_INVALID_HANDLE;
}

uint32_t IdxDestroyFingerVerifyHandle(int32_t handle)
{
    if (handle < 1 || handle > MAX_HANDLES || !open_handles[handle - 1]) return IDX_ERROR_INVALID_HANDLE;
    open_handles[handle - 1] = 0;
    return IDX_OK;
}

uint32_t IdxSetBioEngineLicense(const char *customerId, const char *licenseString)
{
    return IDX_ERROR_NOT_LICENSED;
}

uint32_t IdxVerifyFinger(int32_t handle, int32_t templateType, const unsigned char *fingerTemplate, int32_t image, int32_t dpi, int32_t position, int32_t impression, float *score)
{
    *score = 0;
    return IDX_ERROR_NOT_LICENSED;
}
