using System.Diagnostics;
using System.IO;
using Xunit;

public class CommandTests
{
    static string Exe => Path.Combine(Path.GetDirectoryName(typeof(CommandTests).Assembly.Location), "WebRequest2.exe");

    [Fact]
    public void UnknownCommandWritesOnlyFinish()
    {
        string wrk = Path.Combine(Path.GetDirectoryName(Exe), "WRK");
        Directory.CreateDirectory(wrk);
        File.Delete(Path.Combine(wrk, "FINISH"));
        File.Delete(Path.Combine(wrk, "response.txt"));
        var p = Process.Start(new ProcessStartInfo("mono", $"\"{Exe}\" NOSUCHCOMMAND KEY 1") { UseShellExecute = false });
        Assert.True(p.WaitForExit(60000));
        Assert.True(File.Exists(Path.Combine(wrk, "FINISH")));
        Assert.False(File.Exists(Path.Combine(wrk, "response.txt")));
    }
}
