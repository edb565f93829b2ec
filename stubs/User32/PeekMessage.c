/* Stand-in for User32.dll's PeekMessageA, which is not to be had off Windows. The project's build
 * compiles it to libUser32.so beside the exe, where Mono finds it for the Declare in Mod_Mir3_Maps.
 * It cannot see Mono's message queue; Mono raises Application.Idle many times a second, so it
 * answers "a message is waiting" on every second call: each idle pass of the viewer draws one
 * frame and then hands control back to the message loop. */
int PeekMessageA(void *msg, void *hwnd, int filter_min, int filter_max, int flags)
{
    static int calls;
    return calls++ % 2;
}
