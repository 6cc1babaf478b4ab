/*
 * Checks load's once-only rule and that a failed load plays nothing, observing playback through
 * the log file named by COREDLL_LOG.
 */
using System;
using System.IO;
using hssNET;
using Xunit;

public class SoundTests
{
    [Fact]
    public void SecondLoadThrowsAndMissingFileLoadsNothing()
    {
        string log = Path.GetTempFileName();
        Environment.SetEnvironmentVariable("COREDLL_LOG", log);
        string wav = Path.GetTempFileName();

        Sound loaded = new Sound();
        loaded.load(wav, 1);
        Assert.Throws<ApplicationException>(() => loaded.load(wav, 1));

        Sound missing = new Sound();
        missing.load(wav + ".missing", 1);
        new Speaker().playSound(missing);
        // Nothing may be logged for the Sound whose load failed.
        Assert.Equal(0, new FileInfo(log).Length);

        new Speaker().playSound(loaded);
        // 0x22011 is SND_ASYNC|SND_NOSTOP|SND_NOWAIT|SND_FILENAME, that is
        // 0x1+0x10+0x2000+0x20000.
        Assert.Equal(wav + " 0x22011", File.ReadAllText(log).Trim());
    }
}
