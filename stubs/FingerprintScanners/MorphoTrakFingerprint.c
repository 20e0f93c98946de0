/* Stand-in for MorphoTrakFingerprint.dll (see scanner.h for the sensor): the capture waits for a
   finger, shows it through the callback and returns its ANSI 378 record; CompareTemplates scores
   two records 0-10000 by the share of minutiae of one type within 12 pixels of each other. */
#include <stdint.h>
#include "scanner.h"

static volatile int cancelled;

int CaptureTemplateCallback(unsigned char **tmpl, uint32_t *length, void (*callback)(unsigned char *, uint16_t, uint16_t))
{
    unsigned char img[SENSOR_W * SENSOR_H];
    int rc;
    *tmpl = NULL; *length = 0;
    if (!scanner_present()) return -3; /* error connecting to device */
    cancelled = 0;
    rc = scanner_wait(&cancelled, img);
    if (rc) return rc == 1 ? -26 : -19;
    if (callback) callback(img, SENSOR_W, SENSOR_H);
    *tmpl = malloc(FMR_MAX);
    *length = fmr_from_image(img, *tmpl);
    return 0;
}

int FreeTemplate(unsigned char *tmpl) { free(tmpl); return 0; }
void CancelCapture(void) { cancelled = 1; }

static int minutiae(const unsigned char *r, uint32_t len, const unsigned char **m)
{
    int pos;
    if (len < 30 || memcmp(r, "FMR", 4)) return -1;
    pos = r[8] == 0 && r[9] == 0 ? 30 : 26;
    if (pos + 4 > (int)len) return -1;
    *m = r + pos + 4;
    return (int)(len - pos - 4) / 6 < r[pos + 3] ? (int)(len - pos - 4) / 6 : r[pos + 3];
}

int CompareTemplates(const unsigned char *t1, uint32_t l1, const unsigned char *t2, uint32_t l2, uint32_t *score)
{
    const unsigned char *a, *b;
    int na = minutiae(t1, l1, &a), nb = minutiae(t2, l2, &b), i, j, hits = 0;
    *score = 0;
    if (na < 0 || nb < 0) return -5;
    for (i = 0; i < na; i++)
        for (j = 0; j < nb; j++) {
            const unsigned char *p = a + 6 * i, *q = b + 6 * j;
            int ddx = ((p[0] & 0x3F) << 8 | p[1]) - ((q[0] & 0x3F) << 8 | q[1]);
            int ddy = ((p[2] & 0x3F) << 8 | p[3]) - ((q[2] & 0x3F) << 8 | q[3]);
            if ((p[0] >> 6) == (q[0] >> 6) && abs(ddx) <= 12 && abs(ddy) <= 12) { hits++; break; }
        }
    if (na && nb) *score = (uint32_t)(10000.0 * hits * hits / ((double)na * nb));
    return 0;
}
