using System;
using hssNET;
namespace SymeFen.Multimedia
{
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
                NativeMethods.WCE_PlaySound(FileName, IntPtr.Zero, ( uint)( NativeMethods.PlaySoundFlags.SND_ASYNC |
                    NativeMethods.PlaySoundFlags.SND_NOSTOP |
                    NativeMethods.PlaySoundFlags.SND_NOWAIT |
                    NativeMethods.PlaySoundFlags.SND_FILENAME));
            }
            public static void StopSound()
            {
                NativeMethods.WCE_PlaySound(null, IntPtr.Zero, 0);
            }
        }
    }
}

namespace hssNET
{
    public class Sound:IDisposable
    {
        SymeFen.Multimedia.SymeFen.Multimedia.SoundInternal m_soundInternal;
        public void Dispose()
        {
        }
        public void load(string sndname, uint flags)
        {
            if (m_soundInternal == null)
            {
                try
                {
                    m_soundInternal = new SymeFen.Multimedia.SymeFen.Multimedia.SoundInternal(sndname);
                }
                catch (ArgumentException )
                {
                    
                }
            }
            else
            {
                throw new ApplicationException( "Sound has already been loaded.");
            }
        }
        internal void Play()
        {
            if(m_soundInternal!=null)
            {
                m_soundInternal.Play();
            }
        }
    }
    public class Speaker
    {
        public int open(uint freqmix, uint bps, bool stereo, uint maxmodchannels, uint maxsfxchannels)
        {
            return -1;
        }
        public int playSound(Sound sndfx)
        {
            sndfx.Play();
            return 1;
        }
        public void stopSounds()
        {
            SymeFen.Multimedia.SymeFen.Multimedia.SoundInternal.StopSound();
        }
        public void volumeSounds(uint v)
        {
        }
        public void resume()
        {
        }
        public void suspend()
        {
            SymeFen.Multimedia.SymeFen.Multimedia.SoundInternal.StopSound();
        }
        public uint playingChannelSounds()
        {
            return 0;
        }
    }
}
