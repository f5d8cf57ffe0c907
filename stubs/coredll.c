/* Stand-in for the device's coredll.dll, built into libcoredll.so beside Pim2hw3.exe where
   Mono's DllImport finds it. It holds only the two power functions that PowerState declares:
   each call prints itself and succeeds, and this machine is not reset. */
#include <stdio.h>

int PowerPolicyNotify(int dwMessage, int dwData)
{
    printf("PowerPolicyNotify(%d, %d)\n", dwMessage, dwData);
    fflush(stdout);
    return 1; /* TRUE */
}

int SetSystemPowerState(const char *psState, int StateFlags, int Options)
{
    printf("SetSystemPowerState(%s, 0x%x, 0x%x)\n", psState ? psState : "NULL", StateFlags, Options);
    fflush(stdout);
    return 0; /* ERROR_SUCCESS */
}
