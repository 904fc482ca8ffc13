/*
 * Stand-in for cemapi.dll, the device's mail client, loaded by Mono as libcemapi.so: each call
 * prints one line naming the call, the account and the flags, and reports success.
 */
#include <stdio.h>

int MailSyncMessages(const char *account, unsigned int flags)
{
    printf("MailSyncMessages account=%s flags=%u\n", account, flags);
    fflush(stdout);
    return 0;
}

int MailSwitchToAccount(const char *account, unsigned int flags)
{
    printf("MailSwitchToAccount account=%s flags=%u\n", account, flags);
    fflush(stdout);
    return 0;
}
