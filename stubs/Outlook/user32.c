/* Stand-in for user32.dll's FindWindow, built into libuser32.so: Outlook's main window (class
   rctrl_renwnd32) is there while the Outlook stand-in runs, that is while /tmp/outlook/version exists. */
#include <string.h>
#include <unistd.h>

int FindWindow(const char *className, const char *windowName)
{
    return className && strcmp(className, "rctrl_renwnd32") == 0 && access("/tmp/outlook/version", F_OK) == 0;
}
