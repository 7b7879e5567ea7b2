/* Stand-in for Windows' advapi32.dll, built as libadvapi32.so where Mono looks for it:
   GetUserNameA copies the name of the process's user into the caller's buffer. */
#include <pwd.h>
#include <string.h>
#include <unistd.h>

int GetUserNameA(char *buffer, unsigned int *size)
{
    struct passwd *user = getpwuid(geteuid());
    size_t length;
    if (user == NULL || buffer == NULL || size == NULL) return 0;
    length = strlen(user->pw_name);
    if (length + 1 > *size) { *size = (unsigned int)(length + 1); return 0; }
    memcpy(buffer, user->pw_name, length + 1);
    *size = (unsigned int)(length + 1);
    return 1;
}
