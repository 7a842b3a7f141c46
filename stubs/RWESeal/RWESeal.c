/* Stand-in for the smart card's RWESeal.dll (a device, which is not rebuilt): the card's sign
   file is one file, the path in RWESEAL_CARD, else RWESeal.card in the temporary folder.
   Only the functions src/RWHexFileInCard.vb calls; VB.NET's Long is 64-bit, ByVal String an
   8-bit buffer the callee may fill. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define CARD_SIZE 31999 /* what ReadHexStrInCard's 32000-character buffer holds before its NUL */

static const char *card_path(void)
{
    static char path[4096];
    const char *p = getenv("RWESEAL_CARD");
    const char *tmp = getenv("TMPDIR");
    if (p && *p)
        return p;
    snprintf(path, sizeof path, "%s/RWESeal.card", tmp && *tmp ? tmp : "/tmp");
    return path;
}

/* Creates the sign file, or keeps the one the card holds. */
int64_t CreateSignFile(void)
{
    FILE *f = fopen(card_path(), "ab");
    if (!f)
        return 0;
    return fclose(f) == 0;
}

int64_t WriteSignFile(const char *inData, const char *PINCode)
{
    size_t n = strlen(inData);
    FILE *f;
    if (!*PINCode || n > CARD_SIZE)
        return 0;
    f = fopen(card_path(), "wb");
    if (!f)
        return 0;
    if (fwrite(inData, 1, n, f) != n) {
        fclose(f);
        return 0;
    }
    return fclose(f) == 0;
}

int64_t ReadSignFile(char *oData, const char *PINCode)
{
    size_t n;
    FILE *f;
    if (!*PINCode)
        return 0;
    f = fopen(card_path(), "rb");
    if (!f)
        return 0;
    n = fread(oData, 1, CARD_SIZE, f);
    fclose(f);
    if (n == 0)
        return 0;
    oData[n] = '\0';
    return 1;
}
