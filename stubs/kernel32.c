/* Stand-in for kernel32.dll, which Linux lacks: the one call midaRo makes of it. Mono's own
 * configuration sends kernel32.dll calls to the process itself, so this library is loaded with
 * LD_PRELOAD. Nothing here keeps a display awake; like Windows, it keeps the state that was asked
 * for and returns the state before it. */
static unsigned int state = 0x80000000u; /* ES_CONTINUOUS */

unsigned int SetThreadExecutionState(unsigned int flags)
{
    unsigned int previous = state;
    state = flags;
    return previous;
}
