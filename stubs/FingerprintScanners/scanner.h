/* Stand-in fingerprint sensor shared by the native scanner stand-ins (bsapi, itf32,
   MorphoTrakFingerprint, TCI, and ../Lumidigm's LumidigmScanner): the scanner is plugged in while $FINGERPRINT_SCANNER names a file,
   and a finger lies on it while that file holds a 256x360 binary PGM (P5) image. Templates are
   ANSI INCITS 378 records of the ridge endings and bifurcations of the thinned image. */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <unistd.h>

#define SENSOR_W 256
#define SENSOR_H 360
#define MAX_MINUTIAE 60
#define FMR_MAX (26 + 4 + 6 * MAX_MINUTIAE + 2)

static int scanner_present(void)
{
    const char *path = getenv("FINGERPRINT_SCANNER");
    return path != NULL && path[0] != 0;
}

/* The finger's pixels (SENSOR_W * SENSOR_H bytes) into img; 0 when no finger lies on the sensor. */
static int scanner_read(unsigned char *img)
{
    int w, h, max, ok = 0;
    FILE *f;
    if (!scanner_present() || (f = fopen(getenv("FINGERPRINT_SCANNER"), "rb")) == NULL)
        return 0;
    if (fscanf(f, "P5 %d %d %d", &w, &h, &max) == 3 && w == SENSOR_W && h == SENSOR_H && fgetc(f) != EOF)
        ok = fread(img, 1, SENSOR_W * SENSOR_H, f) == SENSOR_W * SENSOR_H;
    fclose(f);
    return ok;
}

/* Waits up to 30 s for a finger: 0 when one is read, 1 when *cancel is set, 2 on time-out. */
static int scanner_wait(volatile int *cancel, unsigned char *img)
{
    int i;
    for (i = 0; i < 1500; i++)
    {
        if (*cancel)
            return 1;
        if (scanner_read(img))
            return 0;
        usleep(20000);
    }
    return 2;
}

static void put16(unsigned char *p, int v) { p[0] = (unsigned char)(v >> 8); p[1] = (unsigned char)v; }

/* Binarizes (dark = ridge), thins (Zhang-Suen) and reads the crossing number of each ridge pixel. */
static int fmr_from_image(const unsigned char *img, unsigned char *out)
{
    static const int dx[8] = { 0, 1, 1, 1, 0, -1, -1, -1 }, dy[8] = { -1, -1, 0, 1, 1, 1, 0, -1 };
    int w = SENSOR_W, h = SENSOR_H, x, y, k, n = 0, changed, pass;
    unsigned char *b = calloc(w * h, 1), *del = calloc(w * h, 1), *p = out + 30;
    for (k = 0; k < w * h; k++)
        b[k] = img[k] < 128;
    do {
        changed = 0;
        for (pass = 0; pass < 2; pass++) {
            for (y = 1; y < h - 1; y++)
                for (x = 1; x < w - 1; x++) {
                    int v[8], cnt = 0, trans = 0;
                    if (!b[y * w + x]) continue;
                    for (k = 0; k < 8; k++) { v[k] = b[(y + dy[k]) * w + x + dx[k]]; cnt += v[k]; }
                    for (k = 0; k < 8; k++) trans += !v[k] && v[(k + 1) % 8];
                    if (cnt < 2 || cnt > 6 || trans != 1) continue;
                    if (pass == 0 ? (v[0] && v[2] && v[4]) || (v[2] && v[4] && v[6]) : (v[0] && v[2] && v[6]) || (v[0] && v[4] && v[6])) continue;
                    del[y * w + x] = 1;
                }
            for (k = 0; k < w * h; k++)
                if (del[k]) { b[k] = 0; del[k] = 0; changed = 1; }
        }
    } while (changed);
    for (y = 8; y < h - 8 && n < MAX_MINUTIAE; y++)
        for (x = 8; x < w - 8 && n < MAX_MINUTIAE; x++) {
            int cn = 0, last = 0, type, angle = 0;
            if (!b[y * w + x]) continue;
            for (k = 0; k < 8; k++) {
                int a = b[(y + dy[k]) * w + x + dx[k]], c = b[(y + dy[(k + 1) % 8]) * w + x + dx[(k + 1) % 8]];
                cn += a != c;
                if (a) last = k;
            }
            cn /= 2;
            if (cn != 1 && cn != 3) continue;
            type = cn == 1 ? 1 : 2;
            if (cn == 1) angle = ((last + 4) % 8) * 45; /* pointing away from the ridge */
            p[0] = (unsigned char)(type << 6 | x >> 8); p[1] = (unsigned char)x;
            p[2] = (unsigned char)(y >> 8); p[3] = (unsigned char)y;
            p[4] = (unsigned char)(angle / 2); p[5] = 60;
            p += 6; n++;
        }
    free(b); free(del);
    memset(out, 0, 30);
    memcpy(out, "FMR\0 20\0", 8);
    put16(out + 8, 30 + 6 * n + 2);
    put16(out + 16, w); put16(out + 18, h); put16(out + 20, 197); put16(out + 22, 197);
    out[24] = 1; out[28] = 60; out[29] = (unsigned char)n;
    put16(p, 0);
    return 30 + 6 * n + 2;
}
