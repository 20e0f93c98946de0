/* Stand-in for the Identix image library IdxMedia.dll, with the members 005's IdxMedia wrapper
   calls: an image handle holds the bytes of the image file read into it. The Identix matcher
   reaches these only behind the BioEngine licence, which the IdxBioEngine6 stand-in refuses. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>

#define IDX_OK 0u
#define IDX_ERROR_INVALID_HANDLE 0xC0000001u
#define IDX_ERROR_FILE 0xC0000003u
#define MAX_HANDLES 16

static struct { int open; unsigned char *bytes; long length; } images[MAX_HANDLES];

static int valid(int32_t handle) { return handle >= 1 && handle <= MAX_HANDLES && images[handle - 1].open; }

uint32_t IdxCreateImageHandle(int32_t *handle)
{
    for (int i = 0; i < MAX_HANDLES; i++)
        if (!images[i].open) { images[i].open = 1; *handle = i + 1; return IDX_OK; }
    *handle = 0;
    return IDX_ERROR_INVALID_HANDLE;
}

uint32_t IdxDestroyImageHandle(int32_t handle)
{
    if (!valid(handle)) return IDX_ERROR_INVALID_HANDLE;
    free(images[handle - 1].bytes);
    images[handle - 1].bytes = NULL;
    images[handle - 1].open = 0;
    return IDX_OK;
}

uint32_t IdxReadImageFile(int32_t handle, const char *fileName)
{
    if (!valid(handle)) return IDX_ERROR_INVALID_HANDLE;
    FILE *f = fileName ? fopen(fileName, "rb") : NULL;
    if (!f) return IDX_ERROR_FILE;
    fseek(f, 0, SEEK_END);
    long length = ftell(f);
    unsigned char *bytes = length > 0 ? malloc(length) : NULL;
    fseek(f, 0, SEEK_SET);
    int ok = bytes && fread(bytes, 1, length, f) == (size_t)length;
    fclose(f);
    if (!ok) { free(bytes); return IDX_ERROR_FILE; }
    free(images[handle - 1].bytes);
    images[handle - 1].bytes = bytes;
    images[handle - 1].length = length;
    return IDX_OK;
}
