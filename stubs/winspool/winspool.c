/*
 * Stand-in for winspool.drv, the Windows print spooler DLL, which this machine does not have.
 * It holds only the spooler functions that Printing's RawPrinterHelper calls. Each document it
 * receives is stored byte for byte as one file in the spool folder that the environment
 * variable WINSPOOL_DIR names (default /tmp/winspool); the file is named after the printer.
 * Mono finds it as libwinspool.drv.so beside the assembly.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>
#include <time.h>
#include <unistd.h>

typedef struct {
	char *pDocName;
	char *pOutputFile;
	char *pDatatype;
} DOC_INFO_1A;

typedef struct {
	char printer[256];
	FILE *doc;
} Printer;

static int jobs;

int OpenPrinterA(const char *name, void **handle, void *defaults)
{
	Printer *p;
	char *c;
	if (name == NULL || handle == NULL)
		return 0;
	p = calloc(1, sizeof *p);
	snprintf(p->printer, sizeof p->printer, "%s", name);
	for (c = p->printer; *c; c++)
		if (*c == '/' || *c == '\\' || *c == ' ')
			*c = '_';
	*handle = p;
	return 1;
}

int StartDocPrinterA(void *handle, int level, DOC_INFO_1A *info)
{
	Printer *p = handle;
	const char *dir = getenv("WINSPOOL_DIR");
	char path[4096];
	if (p == NULL || p->doc != NULL)
		return 0;
	if (dir == NULL || *dir == '\0')
		dir = "/tmp/winspool";
	mkdir(dir, 0777);
	snprintf(path, sizeof path, "%s/%s-%ld-%d-%d.prn", dir, p->printer, (long)time(NULL), (int)getpid(), ++jobs);
	p->doc = fopen(path, "wb");
	return p->doc != NULL ? jobs : 0;
}

int WritePrinter(void *handle, const void *bytes, unsigned count, unsigned *written)
{
	Printer *p = handle;
	if (p == NULL || p->doc == NULL)
		return 0;
	*written = (unsigned)fwrite(bytes, 1, count, p->doc);
	return *written == count;
}

int EndDocPrinter(void *handle)
{
	Printer *p = handle;
	if (p == NULL || p->doc == NULL)
		return 0;
	fclose(p->doc);
	p->doc = NULL;
	return 1;
}

int ClosePrinter(void *handle)
{
	Printer *p = handle;
	if (p == NULL)
		return 0;
	if (p->doc != NULL)
		fclose(p->doc);
	free(p);
	return 1;
}
