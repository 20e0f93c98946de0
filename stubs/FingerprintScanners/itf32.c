/* Stand-in for the Identix DFR-500 frame grabber itf32.dll (see scanner.h for the sensor): an FBI
   PIV compliant grabber whose frames are the finger's image, or EmptyFrame with no finger. */
#include <stdint.h>
#include "scanner.h"

static int initialized;

int16_t ItfInit(void) { if (!scanner_present()) return 1; initialized = 1; return 0; }
int16_t ItfDone(void) { initialized = 0; return 0; }
int16_t ItfSetMode(int16_t mode) { return initialized ? 0 : 2; }
int16_t ItfStartCapture(int16_t channel) { return initialized ? 0 : 2; }
int16_t ItfStopCapture(void) { return 0; }
int16_t ItfPIVCalibrate(void) { return initialized ? 0 : 2; }
int16_t ItfGetCaptureEquipmentCompliance(uint8_t *compliance) { *compliance = 8; return initialized ? 0 : 2; }
int16_t ItfGetImageDimensions(int16_t *w, int16_t *h) { *w = SENSOR_W; *h = SENSOR_H; return initialized ? 0 : 2; }

int16_t ItfCaptureFrame(int16_t channel, unsigned char *image, uint16_t options)
{
    if (!initialized) return 2;
    return scanner_read(image) ? 0 : 11; /* EmptyFrame */
}
