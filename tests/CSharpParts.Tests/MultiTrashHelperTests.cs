/*
 * Drives the program in-process through reflection. Run resets Program's static lists and strings
 * and writes the list file. It hooks Application.Idle so the open dialog is read and answered with
 * a button, then invokes Main with the switches followed by the list path. Hard links let a test
 * read what the passes wrote after deletion. Cases that must open no window start the built
 * assembly under mono instead. Tests run one at a time because they share Program's statics and
 * the open-form collection.
 */
using System;
using System.Collections;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using MultiTrashHelper;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class MultiTrashHelperTests : IDisposable
{
    /// <summary>
    /// Program is reached by name, and all its members through reflection.
    /// </summary>
    static readonly Type Program = typeof(frmMain).Assembly.GetType("MultiTrashHelper.Program");
    /// <summary>
    /// xUnit builds a new instance for each test, so every test gets its own folder, which Dispose
    /// removes.
    /// </summary>
    readonly string dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
    readonly string list;
    string question;
    ProgressBar progress;

    public MultiTrashHelperTests()
    {
        Directory.CreateDirectory(dir);
        list = Path.Combine(dir, "list.dat");
    }

    public void Dispose()
    {
        Directory.Delete(dir, true);
    }

    string MakeFile(string name, string text)
    {
        string path = Path.Combine(dir, name);
        // Creates parent folders, so names such as "sub/c.txt" work.
        Directory.CreateDirectory(Path.GetDirectoryName(path));
        File.WriteAllText(path, text);
        return path;
    }

    // A hard link keeps the bytes that the passes wrote after the file itself is deleted.
    string Link(string path)
    {
        string link = path + ".link";
        // Waiting ensures the link exists before the test goes on.
        Process.Start("ln", "\"" + path + "\" \"" + link + "\"").WaitForExit();
        return link;
    }

    // Runs Program.Main as the program starts, with the list holding the given lines, and answers
    // the window, when one opens, with the named button.
    void Run(string button, string[] lines, params string[] switches)
    {
        if (lines != null)
            File.WriteAllText(list, string.Join(Environment.NewLine, lines));
        ((ArrayList)Program.GetField("FileList").GetValue(null)).Clear();
        ((ArrayList)Program.GetField("DirectoryList").GetValue(null)).Clear();
        Program.GetField("fileCountStr").SetValue(null, "");
        Program.GetField("strShred").SetValue(null, "");
        // The last pass decides what the link shows: "01r0" ends with zeros, so a three-byte file
        // reads back as three zero bytes.
        Program.GetField("ShredMethod").SetValue(null, "01r0");
        question = null;
        EventHandler answer = delegate
        {
            frmMain window = Application.OpenForms.OfType<frmMain>().FirstOrDefault();
            // Idle fires many times; the question check makes only the first idle with the window
            // open answer it.
            if (window == null || question != null)
                return;
            // The label and bar are captured before the click can close the form.
            question = window.Controls["lblQuestion"].Text;
            progress = (ProgressBar)window.Controls["pbProgress"];
            ((Button)window.Controls[button]).PerformClick();
        };
        Application.Idle += answer;
        try
        {
            Program.GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static)
                .Invoke(null, new object[] { switches.Concat(new[] { list }).ToArray() });
        }
        finally
        {
            // Removed even when Main throws, so the handler cannot answer a later test's window.
            Application.Idle -= answer;
        }
    }

    [Fact]
    public void YesShredsAndDeletesTheListedFilesAndFolders()
    {
        string a = MakeFile("a.txt", "one");
        string b = MakeFile("b.txt", "twotwo");
        string c = MakeFile("sub/c.txt", "three");
        string link = Link(a);

        Run("btnYes", new[] { a, b, Path.Combine(dir, "sub") });

        Assert.Equal("Are you sure you want to delete and shred this 1 folder and 3 files?", question);
        Assert.False(File.Exists(a) || File.Exists(b) || File.Exists(c) || Directory.Exists(Path.Combine(dir, "sub")));
        Assert.False(File.Exists(list));
        // Three zero bytes, matching the three characters of "one" after the final zero pass.
        Assert.Equal(new byte[3], File.ReadAllBytes(link));
        // Four items: a, b, c counted from inside sub, and the sub folder. A Value of 4 shows each
        // item stepped once.
        Assert.Equal(4, progress.Maximum);
        Assert.Equal(4, progress.Value);
    }

    [Fact]
    public void MethodSwitchChangesTheOverwritePasses()
    {
        string a = MakeFile("a.txt", "one");
        string link = Link(a);

        Run("btnYes", new[] { a }, "/m:1");

        Assert.False(File.Exists(a));
        Assert.Equal(new byte[] { 0xFF, 0xFF, 0xFF }, File.ReadAllBytes(link));
    }

    // The built program, started as its user starts it: it must end by itself, with no window.
    // (Its empty-list branch calls Application.Exit, which would end the next test's window too.)
    void RunProgramWithoutWindow(string[] lines)
    {
        if (lines != null)
            File.WriteAllText(list, string.Join(Environment.NewLine, lines));
        using (Process program = Process.Start("mono", "\"" + typeof(frmMain).Assembly.Location + "\" \"" + list + "\""))
        {
            // A window would keep the process alive, so a timeout means one opened; it is killed
            // so it does not outlive the test.
            bool ended = program.WaitForExit(30000);
            if (!ended)
                program.Kill();
            Assert.True(ended, "a window opened");
        }
        // The list file is removed even when nothing in it was deleted.
        Assert.False(File.Exists(list));
    }

    [Fact]
    public void NoListEmptyListOrOnlyMissingPathsOpenNoWindow()
    {
        string kept = MakeFile("kept.txt", "kept");

        RunProgramWithoutWindow(null);
        RunProgramWithoutWindow(new string[0]);
        // Neither path exists.
        RunProgramWithoutWindow(new[] { Path.Combine(dir, "gone.txt"), Path.Combine(dir, "gone") });

        Assert.True(File.Exists(kept));
    }

    [Fact]
    public void NoLeavesEverything()
    {
        string a = MakeFile("a.txt", "one");
        string c = MakeFile("sub/c.txt", "three");

        Run("btnNo", new[] { a, Path.Combine(dir, "sub") });

        // A non-null question proves the window did open before No was pressed.
        Assert.NotNull(question);
        Assert.Equal("one", File.ReadAllText(a));
        Assert.Equal("three", File.ReadAllText(c));
    }

    [Theory]
    [InlineData("this 1 file", "a")]
    [InlineData("these 2 files", "a", "b")]
    [InlineData("this 1 folder", "x/y/z")]
    [InlineData("these 2 folders and 1 file", "x/", "y/a")]
    public void QuestionCountsTheListedFilesAndTheFilesDirectlyInListedFolders(string count, params string[] made)
    {
        foreach (string path in made)
        {
            // A trailing slash means an empty folder.
            if (path.EndsWith("/"))
                Directory.CreateDirectory(Path.Combine(dir, path));
            else
                MakeFile(path, "");
        }

        // The entries are read before Run writes list.dat, so the list file is not among them. For
        // "x/y/z" only x is listed, and it holds a folder, not a file, giving "this 1 folder".
        Run("btnNo", Directory.GetFileSystemEntries(dir));

        Assert.Equal("Are you sure you want to delete and shred " + count + "?", question);
    }
}
