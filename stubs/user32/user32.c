/* Stand-in for the Windows desktop's user32.dll (not the real product): records the wallpaper
   and the desktop colour in a plain-text file, $USER32_DESKTOP_FILE or else $HOME/.user32-desktop,
   as two lines "Wallpaper=<path>" and "Background=R G B".
   Built by ../Stubs.proj as: gcc -shared -fPIC -O2 -Wall -o bin/libuser32.so user32/user32.c */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>

/* Writes the file with one value replaced (NULL keeps the stored one); returns 1 on success. */
static int save(const char *wallpaper, const char *background)
{
    char path[4096], line[4096], w[4096] = "", b[4096] = "";
    const char *env = getenv("USER32_DESKTOP_FILE"), *home = getenv("HOME");
    if (env && *env) snprintf(path, sizeof path, "%s", env);
    else snprintf(path, sizeof path, "%s/.user32-desktop", home ? home : ".");
    FILE *f = fopen(path, "r");
    if (f) {
        while (fgets(line, sizeof line, f)) {
            line[strcspn(line, "\r\n")] = 0;
            if (!strncmp(line, "Wallpaper=", 10)) snprintf(w, sizeof w, "%s", line + 10);
            else if (!strncmp(line, "Background=", 11)) snprintf(b, sizeof b, "%s", line + 11);
        }
        fclose(f);
    }
    if (wallpaper) snprintf(w, sizeof w, "%s", wallpaper);
    if (background) snprintf(b, sizeof b, "%s", background);
    f = fopen(path, "w");
    if (!f) return 0;
    fprintf(f, "Wallpaper=%s\nBackground=%s\n", w, b);
    return fclose(f) == 0;
}

/* Only SPI_SETDESKWALLPAPER (20) is handled; the path arrives as UTF-8 under Mono. */
int SystemParametersInfo(int action, int uparam, const char *pv, int winini)
{
    return action == 20 ? save(pv ? pv : "", NULL) : 0;
}

unsigned int GetDoubleClickTime(void)
{
    return 500;
}

/* Only element 1 (COLOR_DESKTOP) is recorded; colours are COLORREF 0x00BBGGRR. */
int SetSysColors(int count, const int *elements, const int *colors)
{
    char rgb[64];
    for (int i = 0; i < count; i++)
        if (elements[i] == 1) {
            snprintf(rgb, sizeof rgb, "%d %d %d", colors[i] & 255, (colors[i] >> 8) & 255, (colors[i] >> 16) & 255);
            if (!save(NULL, rgb)) return 0;
        }
    return 1;
}
