/* Stand-in for the Windows C runtime (msvcrt.dll), built as libmsvcrt.so: only printf, which the
 * programs and TDCSL import. It prints and flushes, so that its lines keep their order beside
 * .NET's Console output. Not part of the product. */
#include <stdarg.h>
#include <stdio.h>

int printf(const char *form, ...)
{
	va_list ap;
	int n;
	va_start(ap, form);
	n = vprintf(form, ap);
	va_end(ap);
	fflush(stdout);
	return n;
}
