/* Stand-in for winspool.drv, the spooler calls that RawPrinterHelper declares. A printer is a
 * device: each document's bytes are appended to the file "<printer name>.prn" in the working
 * directory. Mapped by dllmap in App.config. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define MAX_PRINTERS 64

static char *printers[MAX_PRINTERS];

/* Returns 0 for an empty printer name, as the spooler does for a printer it cannot open. */
int OpenPrinterA(const char *name, int64_t *handle, void *defaults)
{
    (void)defaults;
    if (!name || !*name || !handle) return 0;
    for (int i = 0; i < MAX_PRINTERS; i++) {
        if (!printers[i]) {
            printers[i] = malloc(strlen(name) + 5);
            strcpy(printers[i], name);
            for (char *c = printers[i]; *c; c++)
                if (*c == '\\' || *c == '/') *c = '_';
            strcat(printers[i], ".prn");
            *handle = i + 1;
            return 1;
        }
    }
    return 0;
}

static const char *printer(int64_t handle)
{
    return handle > 0 && handle <= MAX_PRINTERS ? printers[handle - 1] : NULL;
}

int StartDocPrinterA(int64_t handle, int level, void *docinfo)
{
    (void)level;
    (void)docinfo;
    return printer(handle) ? (int)handle : 0;
}

int StartPagePrinter(int64_t handle) { return printer(handle) != NULL; }
int EndPagePrinter(int64_t handle) { return printer(handle) != NULL; }
int EndDocPrinter(int64_t handle) { return printer(handle) != NULL; }

int WritePrinter(int64_t handle, const void *data, int count, int *written)
{
    const char *file = printer(handle);
    FILE *f = file ? fopen(file, "ab") : NULL;
    if (written) *written = 0;
    if (!f) return 0;
    size_t n = count > 0 ? fwrite(data, 1, (size_t)count, f) : 0;
    fclose(f);
    if (written) *written = (int)n;
    return 1;
}

int ClosePrinter(int64_t handle)
{
    if (!printer(handle)) return 0;
    free(printers[handle - 1]);
    printers[handle - 1] = NULL;
    return 1;
}
