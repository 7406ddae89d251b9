/* Stand-in for the Windows DLL kernel32 on Linux, for Mono: only the call VelleLio makes. */
#include <stdint.h>
#include <stdlib.h>
#include <string.h>

/* The user's locale from the environment (LC_ALL, else LANG): Japanese gives 0x411, anything
   else 0x409. */
uint32_t GetUserDefaultLCID(void)
{
    const char *locale = getenv("LC_ALL");

    if (locale == NULL || *locale == '\0')
        locale = getenv("LANG");
    return locale != NULL && strncmp(locale, "ja", 2) == 0 ? 0x411 : 0x409;
}
