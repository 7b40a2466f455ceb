using System;
using System.IO;
using System.Reflection;
using System.Threading.Tasks;
using Multimeter;
using Xunit;

// logging.cs names these namespaces without using a type of them; .NET on Linux has neither.
namespace System.Windows.Forms { }
namespace System.IO.Ports { }

// The client's settings file, time stamps and log. Each test points the environment variable that
// the code's folder or time zone follows at its own value, so the class runs its tests one by one.
public class SettingsTests : IDisposable
{
    readonly string dir = Path.Combine(Path.GetTempPath(), "mm-settings-" + Guid.NewGuid().ToString("N"));
    readonly string[] names = { "XDG_DATA_HOME", "HOME", "TZ" };
    readonly string[] saved;

    public SettingsTests()
    {
        Directory.CreateDirectory(dir);
        saved = Array.ConvertAll(names, Environment.GetEnvironmentVariable);
    }

    public void Dispose()
    {
        for (int i = 0; i < names.Length; i++) Environment.SetEnvironmentVariable(names[i], saved[i]);
        TimeZoneInfo.ClearCachedData();
        Directory.Delete(dir, true);
    }

    [Fact]
    public void IsUpdate_ComparesWithTheVersionTheFileHeldBefore()
    {
        // LocalApplicationData follows XDG_DATA_HOME here.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(dir, "data"));
        new xmlConfig();
        Assert.False(new xmlConfig().IsUpdate());
        new xmlConfig().WriteConfig("Version", "0.9.0.0");
        Assert.True(new xmlConfig().IsUpdate());
    }

    [Fact]
    public void TimeStamp_ConvertsBackToTheSameLocalTime_OutsideUtc()
    {
        Environment.SetEnvironmentVariable("TZ", "Asia/Shanghai");
        TimeZoneInfo.ClearCachedData();
        Assert.Equal(TimeSpan.FromHours(8), TimeZoneInfo.Local.BaseUtcOffset);
        DateTime time = new DateTime(2024, 8, 22, 7, 53, 54);
        string stamp = TimeHelp.GetTimeStamp(time);
        Assert.Equal(new DateTimeOffset(time, TimeSpan.FromHours(8)).ToUnixTimeMilliseconds().ToString(), stamp);
        Assert.Equal(time, TimeHelp.ConvertStringToDateTime(stamp));
    }

    [Fact]
    public void Log_AWriteThatFailsDoesNotBlockTheNextWriter()
    {
        // The log file's folder follows HOME here; a folder in the log file's place makes every
        // write fail.
        Environment.SetEnvironmentVariable("HOME", Path.Combine(dir, "home"));
        logging log = new logging();
        Directory.CreateDirectory((string)typeof(logging).GetField("logFilePath", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null));
        Assert.ThrowsAny<Exception>(() => log.WriterLine("first"));
        Assert.True(Task.Run(() => Assert.ThrowsAny<Exception>(() => log.WriterLine("second"))).Wait(5000), "the second writer still waits");
    }
}
