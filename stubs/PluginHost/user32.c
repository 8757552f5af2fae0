/* Stand-in for the Windows user32.dll that DogRescue imports for GetAsyncKeyState. Built with
 * gcc into libuser32.so beside the assemblies, where Mono finds it for "user32.dll". The console
 * host sets the keys it holds down through StandInSetKeyState. */
static volatile int keys_down[256];

void StandInSetKeyState(int virtual_key, int down)
{
    if (virtual_key >= 0 && virtual_key < 256)
        keys_down[virtual_key] = down;
}

short GetAsyncKeyState(int virtual_key)
{
    if (virtual_key >= 0 && virtual_key < 256 && keys_down[virtual_key])
        return (short)0x8000;
    return 0;
}
