/* Stand-in for Windows' user32, built as libuser32.so for Mono: GetInputState, which
 * EmulationForm's loop calls while it waits. It answers 1 (input pending), so the loop keeps
 * pumping window messages through DoEvents. */
long long GetInputState(void)
{
    return 1;
}
