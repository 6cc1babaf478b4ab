/* Stand-in for Windows CE's coredll.dll, which can't be had here: it exports PlaySound only.
 * Each call writes one line, the file name (or <stop> when the name is null) and the flags,
 * to the file named by COREDLL_LOG, else to standard output, and returns 1.
 * Build: gcc -shared -fPIC -o libcoredll.so coredll.c */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>

/* Writes the UTF-16 name that the Unicode P/Invoke hands over as UTF-8. */
static void write_name(FILE *out, const uint16_t *name)
{
    for (; *name; name++) {
        unsigned c = *name;
        if (c < 0x80) {
            fputc(c, out);
        } else if (c < 0x800) {
            fputc(0xC0 | (c >> 6), out);
            fputc(0x80 | (c & 0x3F), out);
        } else {
            fputc(0xE0 | (c >> 12), out);
            fputc(0x80 | ((c >> 6) & 0x3F), out);
            fputc(0x80 | (c & 0x3F), out);
        }
    }
}

int PlaySound(const uint16_t *name, void *module, uint32_t flags)
{
    const char *path = getenv("COREDLL_LOG");
    FILE *out = path ? fopen(path, "a") : stdout;
    (void)module;
    if (!out)
        return 0;
    if (name)
        write_name(out, name);
    else
        fputs("<stop>", out);
    fprintf(out, " 0x%x\n", (unsigned)flags);
    if (out == stdout)
        fflush(out);
    else
        fclose(out);
    return 1;
}
