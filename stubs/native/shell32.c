/* Stand-in for the Windows shell32 call SHGetKnownFolderPath, answering the Downloads folder ($HOME/Downloads). */
#include <iconv.h>
#include <stdint.h>
#include <stdlib.h>
#include <string.h>
#include <sys/stat.h>

static const unsigned char FOLDERID_Downloads[16] = { /* {374DE290-123F-4565-9164-39C4925E467B} as laid out in memory */
    0x90, 0xE2, 0x4D, 0x37, 0x3F, 0x12, 0x65, 0x45, 0x91, 0x64, 0x39, 0xC4, 0x92, 0x5E, 0x46, 0x7B };

/* Returns S_OK and a UTF-16 path that the caller frees (CoTaskMemFree is free() under Mono), or an HRESULT error. */
int SHGetKnownFolderPath(const void *rfid, uint32_t flags, void *token, uint16_t **path)
{
    const char *home = getenv("HOME");
    char *dir, *in, *out;
    size_t in_left, out_left;
    iconv_t cd;
    (void)flags;
    (void)token;
    *path = NULL;
    if (memcmp(rfid, FOLDERID_Downloads, 16) || !home)
        return (int)0x80070002; /* HRESULT_FROM_WIN32(ERROR_FILE_NOT_FOUND) */
    dir = malloc(strlen(home) + sizeof "/Downloads");
    strcat(strcpy(dir, home), "/Downloads");
    mkdir(dir, 0755); /* a Windows profile always has its Downloads folder */
    in = dir;
    in_left = strlen(dir);
    out_left = in_left * 2; /* UTF-16 takes at most two bytes per UTF-8 byte; calloc adds the terminating zero */
    *path = calloc(in_left + 1, 2);
    out = (char *)*path;
    cd = iconv_open("UTF-16LE", "UTF-8");
    iconv(cd, &in, &in_left, &out, &out_left);
    iconv_close(cd);
    free(dir);
    return 0;
}
