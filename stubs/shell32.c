/* Stand-in for shell32.dll, the Windows shell, which can't be had here. Built as libshell32.so,
   which Mono loads for [DllImport("shell32.dll")] from LD_LIBRARY_PATH. It has only the called
   function: it prints the operation and the file it was asked to open, and returns success. */
#include <stdio.h>

int ShellExecute(void *hwnd, const char *operation, const char *file, const char *parameters,
                 const char *directory, int showCmd)
{
    printf("ShellExecute: %s %s\n", operation, file);
    fflush(stdout);
    return 33; /* above 32: success */
}
