/* Stand-in for kernel32.dll, which Linux lacks: the one call midaRo makes of it. Mono finds this
 * library as "kernel32" beside the program. Nothing here keeps a display awake; like Windows, it
 * keeps the state that was asked for and returns the state before it. */
static unsigned int state = 0x80000000u; /* ES_CONTINUOUS */

unsigned int SetThreadExecutionState(unsigned int flags)
{
    unsigned int previous = state;
    state = flags;
    return previous;
}
