/*
 * Stand-in for SetThreadExecutionState of Windows' kernel32.dll, which UspornyRezim calls to keep
 * the system awake while printing. Mono routes the call here through the dllmap in
 * ObneDor.FiscalModul.TelbetecTcp.dll.config. It keeps the state and returns the previous one,
 * starting from ES_CONTINUOUS; there is no sleep to stop on this machine.
 */
#include <stdint.h>

static uint32_t state = 0x80000000u; /* ES_CONTINUOUS */

int32_t SetThreadExecutionState(int32_t esFlags)
{
    uint32_t previous = state;
    state = (uint32_t)esFlags;
    return (int32_t)previous;
}
