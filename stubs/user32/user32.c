/* Stand-in for Windows' user32.dll, with only IsWindowVisible, which PcdAdapter calls on PC-DMIS's
   main window. The handle is not looked at (Mono gives 0): the window counts as visible unless the
   PC-DMIS stand-in is hidden, which its library (stubs/pcdlrn_ujb) marks by setting PCDLRN_HIDDEN. */
#include <stdlib.h>

int IsWindowVisible(void *hwnd)
{
    return getenv("PCDLRN_HIDDEN") == NULL;
}
