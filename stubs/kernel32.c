/* Stand-in for the two functions of Windows' kernel32 that the programs call, built as
   libkernel32.so into the program folder, where Mono finds it. */
#include <stdlib.h>
#include <string.h>
#include <time.h>

void Sleep(unsigned int milliseconds)
{
    struct timespec wait = { milliseconds / 1000, (milliseconds % 1000) * 1000000L };
    nanosleep(&wait, NULL);
}

/* The system's language as a LANGID: Korean (0x0412) when LANG starts with "ko", else English
   (United States, 0x0409). */
unsigned short GetSystemDefaultUILanguage(void)
{
    const char *lang = getenv("LANG");
    return lang != NULL && strncmp(lang, "ko", 2) == 0 ? 0x0412 : 0x0409;
}
