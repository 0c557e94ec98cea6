/* Stand-in for Windows' kernel32.dll, which is not to be had off Windows: the three calls the
   program declares. The build makes libkernel32.so beside the exe and Mono loads it for them. */
#include <stdlib.h>
#include <string.h>

int GetSystemDefaultLCID(void) { return 0x0409; }

/* The program ignores the result; the machine's settings are left alone. */
int SetLocaleInfoA(int locale, int lctype, const char *data) { return 1; }

/* The Windows folder: WINDIR from the environment, else C:\Windows. */
int GetWindowsDirectoryA(char *buffer, int size)
{
    const char *dir = getenv("WINDIR");
    if (dir == NULL) dir = "C:\\Windows";
    if ((int)strlen(dir) >= size) return (int)strlen(dir) + 1;
    strcpy(buffer, dir);
    return (int)strlen(dir);
}
