/*
 * Calls Sidebar7150 directly and checks the calls recorded in the log file named by STUBS_LOG.
 * Each test gets a fresh log, which is deleted afterwards. One localizer upper-cases names so each
 * answer can be matched to its name, and the other throws to show what the sidebar receives
 * instead.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using Sidebar7;
using Xunit;

// The stand-in native sidebar of stubs/ writes each call it gets to the file that STUBS_LOG names.
public class Sidebar7Tests : IDisposable
{
    readonly string log = Path.GetTempFileName();
    /// <summary>
    /// Field initializers run before the constructor body, so this object exists before STUBS_LOG
    /// points at this test's log.
    /// </summary>
    readonly Sidebar7150 sidebar = new Sidebar7150();

    public Sidebar7Tests()
    {
        Environment.SetEnvironmentVariable("STUBS_LOG", log);
    }

    public void Dispose()
    {
        File.Delete(log);
    }

    /// <summary>
    /// DefaultMember makes calling the object itself run Translate, as the gadget script's
    /// localizer does.
    /// </summary>
    [DefaultMember("Translate")]
    public class Localizer
    {
        public string Translate(string name)
        {
            return name.ToUpperInvariant();
        }
    }

    [DefaultMember("Translate")]
    public class FailingLocalizer
    {
        public string Translate(string name)
        {
            throw new InvalidOperationException("no translation");
        }
    }

    string[] Localized()
    {
        // Keeps only the lines recording a name and the answer the sidebar got for it.
        return File.ReadAllLines(log).Where(line => line.StartsWith("sidebar7 Localized ")).ToArray();
    }

    [Fact]
    public void CheckVersionFindsThe64BitSidebar()
    {
        sidebar.CheckVersion(150);

        // The whole log is this one line, so CheckVersion(150) makes no other recorded call.
        Assert.Equal(new[] { "sidebar7 CheckVersionNative64 version 150" }, File.ReadAllLines(log));
    }

    [Fact]
    public void InitStartsTheSidebarWhichAsksTheScriptForItsNames()
    {
        sidebar.CheckVersion(150);
        sidebar.Init(new Localizer(), "C:\\Gadgets\\7 Sidebar.gadget", 150, 10);

        Assert.Contains("sidebar7 CreateNative64 gadget path C:\\Gadgets\\7 Sidebar.gadget width 150 top space 10", File.ReadAllLines(log));
        Assert.NotEmpty(Localized());
        foreach (string line in Localized())
        {
            // Splitting at the first ": " into at most two parts keeps an answer whole: "sidebar7
            // Localized Settings: SETTINGS" gives "Settings" and "SETTINGS".
            string[] nameAndAnswer = line.Substring("sidebar7 Localized ".Length).Split(new[] { ": " }, 2, StringSplitOptions.None);
            Assert.Equal(nameAndAnswer[0].ToUpperInvariant(), nameAndAnswer[1]);
        }
    }

    [Fact]
    public void AFailingLocalizerAnswersWithItsError()
    {
        sidebar.CheckVersion(150);
        sidebar.Init(new FailingLocalizer(), "C:\\Gadgets\\7 Sidebar.gadget", 150, 10);

        Assert.NotEmpty(Localized());
        foreach (string line in Localized())
        {
            string name = line.Substring("sidebar7 Localized ".Length).Split(':')[0];
            // The name is taken up to the first colon. The answer must repeat it followed by ": ",
            // with the error text after that.
            Assert.StartsWith("sidebar7 Localized " + name + ": " + name + ": ", line);
        }
    }

    [Fact]
    public void DisposeReleasesTheSidebar()
    {
        sidebar.CheckVersion(150);
        sidebar.Dispose();

        // Release must be the final recorded call.
        Assert.Equal("sidebar7 ReleaseNative64", File.ReadAllLines(log).Last());
    }
}
