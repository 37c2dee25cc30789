/*
 * Stand-in for the Windows spooler (winspool.drv), so that ATools' LabelPrinter runs off Windows.
 * It stands in for the printer, a device: each document's bytes are appended to a file named after
 * the printer, in the folder that the environment variable WINSPOOL_DIR names. Only the calls that
 * LabelPrinter declares and makes are here. Built by .ci/run into libwinspool.drv.so, which Mono
 * finds through LD_LIBRARY_PATH.
 */
#include <stdio.h>
#include <stdlib.h>

/* Fails, as the spooler does for an unknown printer, when the printer's file can't be opened. */
int OpenPrinterA(const char *name, FILE **handle, void *defaults)
{
    const char *dir = getenv("WINSPOOL_DIR");
    char path[4096];
    (void)defaults;
    if (dir == NULL || name == NULL)
        return 0;
    snprintf(path, sizeof path, "%s/%s", dir, name);
    *handle = fopen(path, "ab");
    return *handle != NULL;
}

int ClosePrinter(FILE *printer)
{
    return fclose(printer) == 0;
}

/* Returns a job id; any non-zero value means the document was started. */
int StartDocPrinterA(FILE *printer, int level, void *docInfo)
{
    static int jobs = 0;
    (void)printer; (void)level; (void)docInfo;
    return ++jobs;
}

int StartPagePrinter(FILE *printer)
{
    (void)printer;
    return 1;
}

int WritePrinter(FILE *printer, const void *bytes, int count, int *written)
{
    *written = (int)fwrite(bytes, 1, (size_t)count, printer);
    return *written == count;
}

int EndPagePrinter(FILE *printer)
{
    (void)printer;
    return 1;
}

int EndDocPrinter(FILE *printer)
{
    return fflush(printer) == 0;
}
