/* Stand-in for the Lumidigm sensor that the capture plug-in stand-in drives (see
   ../FingerprintScanners/scanner.h for the sensor): LumiCapture waits for a finger and writes its
   ANSI 378 record (FMR_MAX bytes at most), returning its length, or -1 with no scanner, -2 when
   cancelled, -3 on time-out; LumiCancel stops the wait. */
#include "../FingerprintScanners/scanner.h"

static volatile int cancelled;

int LumiCapture(unsigned char *record)
{
    unsigned char img[SENSOR_W * SENSOR_H];
    int rc;
    if (!scanner_present()) return -1;
    cancelled = 0;
    rc = scanner_wait(&cancelled, img);
    return rc ? -1 - rc : fmr_from_image(img, record);
}

void LumiCancel(void) { cancelled = 1; }
