/*
 * Holds at most one SoundInternal: load creates it once, and Play forwards to it when present.
 */
using System;
using SymeFen.Multimedia;
namespace hssNET
{
    public class Sound:IDisposable
    {
        SoundInternal m_soundInternal;
        public void Dispose()
        {
        }
        public void load(string sndname, uint flags)
        {
            if (m_soundInternal == null)
            {
                // An ArgumentException leaves the field null, so Play does nothing and load may be
                // retried.
                try
                {
                    m_soundInternal = new SoundInternal(sndname);
                }
                catch (ArgumentException )
                {
                    
                }
            }
            else
            {
                // Reached only after an earlier load succeeded.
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
}
