/*
 * Runs the built belvirexLinks.exe against a links file in \Windows. It checks that the shortcuts
 * named there move from Programs to the folder on the file's first real line, while names that
 * fail stay put and the rest still move.
 */
using System.Diagnostics;
using System.IO;
using System.Linq;
using Xunit;

namespace belvirexLinks.Tests
{
    public class ProgramTests
    {
        const string Programs = @"\Windows\Start Menu\Programs\", Games = @"\Windows\Start Menu\Programs\Games\";

        [Fact]
        public void Start_MovesTheNamedShortcutsAndSkipsTheOnesThatFail()
        {
            if (Directory.Exists(@"\Windows\Start Menu"))
                Directory.Delete(@"\Windows\Start Menu", true);
            Directory.CreateDirectory(Games);
            foreach (string shortcut in new[] { "One", "Two", "Taken" })
                File.WriteAllText(Programs + shortcut + ".lnk", shortcut);
            // The read-only shortcut lets the last assertion check that the move also clears that
            // attribute.
            File.SetAttributes(Programs + "One.lnk", FileAttributes.ReadOnly);
            File.WriteAllText(Games + "Taken.lnk", "already there");
            // A line starting with ; and a blank line come before the target folder; the names
            // carry no .lnk, and Missing has no shortcut.
            File.WriteAllText(@"\Windows\games.nuelinks", "; games go to their folder\r\n\r\n" + Games.TrimEnd('\\') + "\r\nOne\r\nMissing\r\nTaken\r\nTwo\r\n");

            Process program = Process.Start(new ProcessStartInfo(Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "belvirexLinks.exe")) { UseShellExecute = false });
            program.WaitForExit();
            File.Delete(@"\Windows\games.nuelinks");

            Assert.Equal(0, program.ExitCode);
            // Taken stays because Games already holds one, and the failures on Missing and Taken
            // do not stop Two from moving.
            Assert.Equal(new[] { "Taken.lnk" }, Directory.GetFiles(Programs).Select(Path.GetFileName));
            Assert.Equal(new[] { "One", "Two", "already there" }, new[] { "One", "Two", "Taken" }.Select(s => File.ReadAllText(Games + s + ".lnk")));
            Assert.Equal(FileAttributes.Normal, File.GetAttributes(Games + "One.lnk"));
        }
    }
}
