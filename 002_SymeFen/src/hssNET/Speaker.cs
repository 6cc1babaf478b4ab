/*
 * Routes playback to Sound.Play and stopping to SoundInternal.StopSound; open and
 * playingChannelSounds return fixed values.
 */
using SymeFen.Multimedia;
namespace hssNET
{
    public class Speaker
    {
        public int open(uint freqmix, uint bps, bool stereo, uint maxmodchannels, uint maxsfxchannels)
        {
            return -1;
        }
        public int playSound(Sound sndfx)
        {
            // Returns 1 even if loading failed; a null sndfx throws.
            sndfx.Play();
            return 1;
        }
        public void stopSounds()
        {
            SoundInternal.StopSound();
        }
        public void volumeSounds(uint v)
        {
        }
        public void resume()
        {
        }
        public void suspend()
        {
            // Suspending stops the sound just as stopSounds does.
            SoundInternal.StopSound();
        }
        public uint playingChannelSounds()
        {
            return 0;
        }
    }
}
