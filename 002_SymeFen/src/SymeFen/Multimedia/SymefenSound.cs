/*
 * Checks a sound file path when constructed, then plays it asynchronously through a native
 * PlaySound-style call; a static method stops playback for every instance.
 */
using System;
namespace SymeFen.Multimedia
{
    class SoundInternal
    {
        private string m_FileName;
        public SoundInternal(string filename)
        {
            if(System.IO.File.Exists(filename))
            {
                FileName = filename;
            }
            else
            {
                // Rejecting a missing path here means every instance holds a path that existed
                // when it was built.
                throw new ArgumentException(string.Format("filename {0} does not exist", filename));
            }
        }
        public string FileName
        {
            get
            {
                return m_FileName;
            }
            private set
            {
                m_FileName = value;
            }
        }
        public void Play()
        {
            // By their PlaySound names, these flags return at once rather than waiting, and treat
            // the string as a file path.
            NativeMethods.WCE_PlaySound(FileName, IntPtr.Zero, ( uint)( NativeMethods.PlaySoundFlags.SND_ASYNC |
                NativeMethods.PlaySoundFlags.SND_NOSTOP |
                NativeMethods.PlaySoundFlags.SND_NOWAIT |
                NativeMethods.PlaySoundFlags.SND_FILENAME));
        }
        public static void StopSound()
        {
            // A null sound name stops what is playing, by PlaySound convention.
            NativeMethods.WCE_PlaySound(null, IntPtr.Zero, 0);
        }
    }
}
