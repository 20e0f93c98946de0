/* Stand-in for PACSBio.dll, only the member that 029 calls on a capture: check2Images, which the
   U.are.U and Futronic scanners ask whether a new frame is the image they took last (the same
   finger still lying on the sensor: keep scanning) or another one (take it). Built with gcc as
   libPACSBio.so beside the assembly that loads it, where Mono looks for "PACSBio.dll". */
#include <math.h>
#include <stddef.h>
#include <stdint.h>

/* A finger left on the sensor may move this many pixels between two frames. */
#define MAX_SHIFT 4
/* Correlation of the two images' grey levels from which they are the same print. */
#define SAME_PRINT 0.9

/* 1 when pimg2 is pimg1 again, up to sensor noise and a shift of MAX_SHIFT pixels; 2 when it is
   another image; 0 when there is not enough to compare (no image, or no contrast in it). */
int check2Images(const unsigned char *pimg1, const unsigned char *pimg2, int width, int height)
{
    int dx, dy, x, y, compared = 0;
    double best = -1;
    if (pimg1 == NULL || pimg2 == NULL || width <= 2 * MAX_SHIFT || height <= 2 * MAX_SHIFT)
        return 0;
    for (dy = -MAX_SHIFT; dy <= MAX_SHIFT; dy++)
        for (dx = -MAX_SHIFT; dx <= MAX_SHIFT; dx++)
        {
            /* normalised cross-correlation over the part where pimg2, shifted by dx, dy, overlaps pimg1 */
            int64_t n = 0, s1 = 0, s2 = 0, s11 = 0, s22 = 0, s12 = 0;
            double v1, v2, r;
            for (y = dy < 0 ? -dy : 0; y < height && y + dy < height; y++)
            {
                const unsigned char *row1 = pimg1 + (int64_t)y * width, *row2 = pimg2 + (int64_t)(y + dy) * width + dx;
                for (x = dx < 0 ? -dx : 0; x < width && x + dx < width; x++)
                {
                    int a = row1[x], b = row2[x];
                    n++; s1 += a; s2 += b; s11 += a * a; s22 += b * b; s12 += a * b;
                }
            }
            v1 = (double)(n * s11 - s1 * s1);
            v2 = (double)(n * s22 - s2 * s2);
            if (v1 <= 0 || v2 <= 0)
                continue;
            compared = 1;
            r = (n * s12 - s1 * s2) / sqrt(v1 * v2);
            if (r > best)
                best = r;
        }
    if (!compared)
        return 0;
    return best >= SAME_PRINT ? 1 : 2;
}
