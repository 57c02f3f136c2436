/* Stand-in for the Windows DLL user32, with only the entry the updater calls: GetInputState
   (Do_Events). Built into libuser32.so, which Mono loads for "user32". It cannot see the
   program's input queue, so it always reports input, and Do_Events hands on to
   Application.DoEvents, which does the pumping. */
int GetInputState(void)
{
    return 1;
}
