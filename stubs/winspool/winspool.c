/* Stand-in for Windows' winspool.Drv (the 7 entry points RawPrinterHelper declares).
 * Each document's bytes go to a file in the print spool folder ($PRINT_SPOOL, default
 * /tmp/clientapp-spool), named <printer>-<unique>.prn.
 * Build: gcc -shared -fPIC -o stubs/winspool/libwinspool.Drv.so stubs/winspool/winspool.c */
#include <stdio.h>
#include <stdlib.h>
#include <stdint.h>
#include <string.h>
#include <time.h>
#include <unistd.h>
#include <sys/stat.h>

typedef struct {
	char name[1024];
	FILE *file;
} Printer;

static int counter;

/* UTF-16LE (Mono's wchar for CharSet.Unicode) to UTF-8 */
static void to_utf8(const uint16_t *pText, char *pOut, size_t pSize)
{
	size_t n = 0;
	for (; *pText && n + 4 < pSize; pText++) {
		uint32_t c = *pText;
		if (c >= 0xD800 && c < 0xDC00 && pText[1] >= 0xDC00 && pText[1] < 0xE000) {
			c = 0x10000 + ((c - 0xD800) << 10) + (*++pText - 0xDC00);
		}
		if (c < 0x80) {
			pOut[n++] = c;
		} else if (c < 0x800) {
			pOut[n++] = 0xC0 | (c >> 6);
			pOut[n++] = 0x80 | (c & 0x3F);
		} else if (c < 0x10000) {
			pOut[n++] = 0xE0 | (c >> 12);
			pOut[n++] = 0x80 | ((c >> 6) & 0x3F);
			pOut[n++] = 0x80 | (c & 0x3F);
		} else {
			pOut[n++] = 0xF0 | (c >> 18);
			pOut[n++] = 0x80 | ((c >> 12) & 0x3F);
			pOut[n++] = 0x80 | ((c >> 6) & 0x3F);
			pOut[n++] = 0x80 | (c & 0x3F);
		}
	}
	pOut[n] = 0;
}

int OpenPrinterW(const uint16_t *pName, Printer **pPrinter, void *pDefault)
{
	if (pName == NULL || pName[0] == 0) return 0;
	Printer *printer = calloc(1, sizeof(Printer));
	to_utf8(pName, printer->name, sizeof(printer->name));
	*pPrinter = printer;
	return 1;
}

int ClosePrinter(Printer *pPrinter)
{
	if (pPrinter == NULL) return 0;
	if (pPrinter->file) fclose(pPrinter->file);
	free(pPrinter);
	return 1;
}

int StartDocPrinterW(Printer *pPrinter, int pLevel, void *pDocInfo)
{
	if (pPrinter == NULL || pPrinter->file) return 0;
	const char *spool = getenv("PRINT_SPOOL");
	if (spool == NULL || spool[0] == 0) spool = "/tmp/clientapp-spool";
	mkdir(spool, 0777);
	char path[2048];
	struct timespec now;
	clock_gettime(CLOCK_REALTIME, &now);
	snprintf(path, sizeof(path), "%s/%s-%ld%09ld-%d-%d.prn", spool, pPrinter->name,
		(long)now.tv_sec, now.tv_nsec, (int)getpid(), ++counter);
	pPrinter->file = fopen(path, "wb");
	return pPrinter->file != NULL;
}

int EndDocPrinter(Printer *pPrinter)
{
	if (pPrinter == NULL || pPrinter->file == NULL) return 0;
	fclose(pPrinter->file);
	pPrinter->file = NULL;
	return 1;
}

int StartPagePrinter(Printer *pPrinter)
{
	return pPrinter != NULL && pPrinter->file != NULL;
}

int EndPagePrinter(Printer *pPrinter)
{
	return pPrinter != NULL && pPrinter->file != NULL;
}

int WritePrinter(Printer *pPrinter, const void *pBytes, int pCount, int *pWritten)
{
	if (pPrinter == NULL || pPrinter->file == NULL) return 0;
	*pWritten = fwrite(pBytes, 1, pCount, pPrinter->file);
	return *pWritten == pCount;
}
