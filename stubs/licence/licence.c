/* Stand-in for the native licensing library System.Data.Silverlight.File_x64.dll, which can't be
 * had here. It exports only Bit_Login and, as the stand-in of a licence service, always refuses:
 * a non-zero status, with the session handle left as it was given (0). */
#include <stdint.h>

#define BIT_REFUSED 1

int Bit_Login(const char *p0, const char *p1, const unsigned char *p2, uint32_t *p3, int p4)
{
    (void)p0; (void)p1; (void)p2; (void)p3; (void)p4;
    return BIT_REFUSED;
}
