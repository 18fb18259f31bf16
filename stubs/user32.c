/* Stand-in for the two user32.dll calls that Form1 makes to reach the logging program's window
 * (class "TThwin"); that Windows program is not rebuilt here. The window counts as open while the
 * environment variable TTHWIN_FILE names a file: FindWindowA then answers a handle, and
 * SendMessage appends each WM_COPYDATA it is handed to that file as "dwData cbData text".
 * Built by Directory.Build.targets as libuser32.so beside each program, where Mono finds it. */
#include <stdint.h>
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

#define WM_COPYDATA 0x4A

typedef struct {
    intptr_t dwData;
    int32_t cbData;
    const char *lpData;
} COPYDATASTRUCT;

static const char *open_file(void)
{
    const char *path = getenv("TTHWIN_FILE");
    return path && *path ? path : NULL;
}

void *FindWindowA(const char *lpClassName, const char *lpWindowName)
{
    (void)lpWindowName;
    return open_file() && lpClassName && strcmp(lpClassName, "TThwin") == 0 ? (void *)1 : NULL;
}

intptr_t SendMessage(void *hWnd, uint32_t Msg, intptr_t wParam, const COPYDATASTRUCT *lParam)
{
    const char *path = open_file();
    FILE *f;
    (void)wParam;
    if (hWnd == NULL || Msg != WM_COPYDATA || lParam == NULL || path == NULL || (f = fopen(path, "a")) == NULL)
        return 0;
    fprintf(f, "%ld %d", (long)lParam->dwData, lParam->cbData);
    if (lParam->lpData != NULL && lParam->cbData > 0)
        fprintf(f, " %.*s", (int)strnlen(lParam->lpData, (size_t)lParam->cbData), lParam->lpData);
    fputc('\n', f);
    fclose(f);
    return 1;
}
