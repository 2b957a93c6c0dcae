/* A plain stand-in for Windows' User32 MessageBox, which can't be had here: built into
   libUser32.so beside TiendaOnLine.exe, it prints the caption and the text on standard output
   and answers OK (1). */
#include <stdio.h>

int MessageBox(int hwnd, const char *text, const char *caption, int type)
{
    printf("%s: %s\n", caption, text);
    fflush(stdout);
    return 1;
}
