/*
 * Each test lays out an update location under the temp folder, points APPLIFE_UPDATE_LOCATION at
 * it, calls RTUpdater.Main.Run and reads the log that run leaves in the test base directory.
 * Offers are built from the assembly version of RTUpdater.Main: the same version for no update,
 * one major version higher for an update.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Reflection;
using Xunit;

// One test per outcome of RTUpdater.Main.Run, against an update location laid out in a temp folder.
public class MainRunTests
{
    static readonly string Dir = AppDomain.CurrentDomain.BaseDirectory;
    static readonly Version Host = typeof(RTUpdater.Main).Assembly.GetName().Version;

    static string NewFolder()
    {
        var d = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
        Directory.CreateDirectory(d);
        return d;
    }

    static string Offer(Version v)
    {
        var d = NewFolder();
        File.WriteAllText(Path.Combine(d, "version.txt"), v.ToString());
        return d;
    }

    static string Run(string location)
    {
        var log = Path.Combine(Dir, "RegAppLife.log");
        // Deleting first keeps text from earlier runs out of the asserts, and makes ReadAllText
        // below throw if Run writes no log.
        File.Delete(log);
        Environment.SetEnvironmentVariable("APPLIFE_UPDATE_LOCATION", location);
        RTUpdater.Main.Run();
        var text = File.ReadAllText(log);
        Assert.EndsWith("Chiusura processo di aggiornamento." + Environment.NewLine, text);
        return text;
    }

    [Fact]
    public void NoUpdate()
    {
        Assert.Contains("Nessun aggiornamento disponibile.", Run(Offer(Host)), StringComparison.Ordinal);
    }

    [Fact]
    public void UpdateApplied()
    {
        var v = new Version(Host.Major + 1, 0);
        var loc = Offer(v);
        var files = NewFolder();
        var mark = Guid.NewGuid().ToString();
        File.WriteAllText(Path.Combine(files, "aggiornato.txt"), mark);
        ZipFile.CreateFromDirectory(files, Path.Combine(loc, v + ".zip"));
        var text = Run(loc);
        Assert.Contains("Download completato. Applicazione aggiornamento...", text, StringComparison.Ordinal);
        // The fresh Guid shows the file came from this test's zip and not from an earlier run.
        Assert.Equal(mark, File.ReadAllText(Path.Combine(Dir, "aggiornato.txt")));
    }

    [Fact]
    public void UnreadableLocation()
    {
        // The subfolder is never created, so the location does not exist.
        Assert.Contains("Errore durante il controllo aggiornamenti: ", Run(Path.Combine(NewFolder(), "assente")), StringComparison.Ordinal);
    }
}
