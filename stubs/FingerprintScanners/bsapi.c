/* Stand-in for the AuthenTec BioAPI-like library bsapi (see scanner.h for the sensor): ABSCapture
   waits for a finger, shows it through the callback and returns an ABS BIR whose data is the ANSI
   378 record of the image. */
#include <stdint.h>
#include "scanner.h"

typedef struct { uint32_t id; void *context; void (*callback)(void *op, uint32_t msg, void *data); int32_t timeout; uint32_t flags; } AbsOperation;
typedef struct { uint32_t process; void *image; void *tmpl; } AbsProcessSuccessData;

static int initialized;
static uint32_t connections;
static volatile int cancelled;

int ABSInitialize(void) { if (initialized) return -5003; initialized = 1; return 0; }
int ABSTerminate(void) { if (!initialized) return -5004; initialized = 0; return 0; }
int ABSFree(void *p) { free(p); return 0; }
int ABSClose(uint32_t connection) { return connection ? 0 : -5007; }
int ABSCancelOperation(uint32_t connection, uint32_t operation) { cancelled = 1; return 0; }

int ABSOpen(const char *dsn, uint32_t *connection)
{
    if (!initialized) return -5004;
    if (!scanner_present()) return -5008; /* NO_SUCH_DEVICE */
    *connection = ++connections;
    return 0;
}

int ABSCapture(uint32_t connection, AbsOperation *op, uint32_t purpose, void **tmpl, uint32_t flags)
{
    uint32_t *sample = malloc(20 + SENSOR_W * SENSOR_H);
    unsigned char fmr[FMR_MAX], *bir;
    AbsProcessSuccessData data = { 0, sample, NULL };
    int rc, len;
    cancelled = 0;
    rc = scanner_wait(&cancelled, (unsigned char *)(sample + 5));
    if (rc) { free(sample); return rc == 1 ? -5012 : -5009; }
    sample[0] = SENSOR_W; sample[1] = SENSOR_H; sample[2] = 256; sample[3] = 500; sample[4] = 500;
    if (op->callback) op->callback(op, 0x16000000u, &data);
    len = fmr_from_image((unsigned char *)(sample + 5), fmr);
    free(sample);
    bir = calloc(16 + len, 1);
    *(uint32_t *)bir = 16 + len; /* header: length, version 1, type, owner, format, quality, purpose, factors */
    bir[4] = 1; bir[11] = (unsigned char)purpose;
    memcpy(bir + 16, fmr, len);
    *tmpl = bir;
    return 0;
}
