/* Stand-in for the Windows kernel32.dll, built as libkernel32.so: only Sleep(ms), which VBIo
 * imports. Not part of the product. */
#include <unistd.h>

void Sleep(unsigned int ms)
{
	usleep((useconds_t)ms * 1000);
}
