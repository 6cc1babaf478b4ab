using System;
using System.Runtime.InteropServices;
namespace SymeFen.Multimedia
{
    // The Windows CE PlaySound call that SoundInternal plays and stops sounds with.
    internal static class NativeMethods
    {
        [Flags]
        internal enum PlaySoundFlags : uint
        {
            SND_ASYNC = 0x0001,
            SND_NOSTOP = 0x0010,
            SND_NOWAIT = 0x2000,
            SND_FILENAME = 0x20000
        }

        [DllImport("coredll.dll", EntryPoint = "PlaySound", CharSet = CharSet.Unicode)]
        internal static extern int WCE_PlaySound(string szSound, IntPtr hMod, uint fdwSound);
    }
}
