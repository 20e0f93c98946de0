/* Stand-in for the UPEK TouchChip library TCI.dll (see scanner.h for the sensor). STAuthentify,
   the vendor's algorithm-ID key check, always refuses: no key is made for it. */
#include "scanner.h"

int STInitialize(int fingerPresent, int fingerLeft) { return scanner_present() ? 0 : -3; /* STERR_NODEVICE */ }
int STAuthentify(const void *algorithm, const char *authData) { return -1; /* STERR_NOTAUTHORIZED */ }
int STClose(void) { return 0; }
int STTerminate(void) { return 0; }
