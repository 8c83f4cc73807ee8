/*
 * Integration tests that copy built programs into a new temporary folder, start them under mono,
 * and judge them only from outside: by the line Betterblox.exe appends to Betterblox.args.txt, or
 * by keys under HKEY_CLASSES_ROOT. Folder builds that layout, Start launches a program, and
 * Command reads the open command a scheme's key holds. A process still running after a wait counts
 * as a refusal, so those tests kill it before checking.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Microsoft.Win32;
using Xunit;

namespace BetterbloxTests
{
    /// <summary>
    /// Runs the built Join.exe and Register.exe under Mono from a fresh folder, as a user starts them
    /// from the install folder. A message box keeps a program open, so a test ends it after its checks.
    /// </summary>
    public class ProgramTests
    {
        static string Folder(params string[] programs)
        {
            // A random name gives each call its own folder, so tests never share one
            // Betterblox.args.txt.
            string dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(dir);
            foreach (string program in programs)
            {
                // Programs come from the test output folder; File.Copy throws if one is not there,
                // failing the test.
                File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, program), Path.Combine(dir, program));
            }
            return dir;
        }

        static Process Start(string program, string arguments)
        {
            // The path is quoted so a temp path with spaces stays one argument; arguments pass
            // through unchanged, so a caller quotes a link containing whitespace.
            return Process.Start(new ProcessStartInfo("mono", "\"" + program + "\" " + arguments) { UseShellExecute = false });
        }

        static string Command(string protocol)
        {
            using (RegistryKey key = Registry.ClassesRoot.OpenSubKey(protocol + @"\shell\open\command"))
            {
                // Yields null when the key is absent or the default value is not a string; callers
                // turn that into "" before checking.
                return key?.GetValue("") as string;
            }
        }

        /// <summary>
        /// The second case has no port, so the expected arguments carry 53640 as the port.
        /// </summary>
        [Theory]
        [InlineData("betterblox://localhost:1234/", "-ip localhost -port 1234")]
        [InlineData("betterblox://game.example/", "-ip game.example -port 53640")]
        public void JoinStartsTheClientWithTheLinksAddress(string link, string arguments)
        {
            string dir = Folder("Join.exe", "Betterblox.exe");
            string record = Path.Combine(dir, "Betterblox.args.txt");
            using (Process join = Start(Path.Combine(dir, "Join.exe"), link))
            {
                Assert.True(join.WaitForExit(60000));
            }
            // Polls for up to 600 × 100 ms = 60 s, since the client may still be writing after
            // Join.exe exits.
            for (int i = 0; i < 600 && !(File.Exists(record) && new FileInfo(record).Length > 0); i++)
            {
                Thread.Sleep(100);
            }
            // Exact equality also proves that just one line was appended, so the client ran once.
            Assert.Equal(arguments + Environment.NewLine, File.ReadAllText(record));
        }

        [Fact]
        public void JoinStartsNothingForAnAddressWithWhitespace()
        {
            string dir = Folder("Join.exe", "Betterblox.exe");
            using (Process join = Start(Path.Combine(dir, "Join.exe"), "\"betterblox://local host:1234/\""))
            {
                // The error box keeps Join.exe open, where a launch would have ended it.
                Assert.False(join.WaitForExit(5000));
                join.Kill();
            }
            // No record file means the client never started.
            Assert.False(File.Exists(Path.Combine(dir, "Betterblox.args.txt")));
        }

        [Fact]
        public void RegisterWritesBothSchemesForItsFolder()
        {
            string dir = Folder("Register.exe", "Betterblox.exe");
            // The shell replaces "%1" with the clicked link when it runs this command.
            string host = "\"" + Path.Combine(dir, "Host.exe") + "\" \"%1\"";
            using (Process register = Start(Path.Combine(dir, "Register.exe"), ""))
            {
                try
                {
                    // Only the host command is awaited; both commands are then checked once.
                    for (int i = 0; i < 600 && Command("betterblox-host") != host; i++)
                    {
                        Thread.Sleep(100);
                    }
                    Assert.Equal(host, Command("betterblox-host"));
                    Assert.Equal("\"" + Path.Combine(dir, "Join.exe") + "\" \"%1\"", Command("betterblox"));
                    using (RegistryKey key = Registry.ClassesRoot.OpenSubKey("betterblox"))
                    {
                        Assert.Equal("URL:Betterblox Join Protocol", key.GetValue(""));
                        Assert.Equal("", key.GetValue("URL Protocol"));
                    }
                    using (RegistryKey key = Registry.ClassesRoot.OpenSubKey("betterblox-host"))
                    {
                        Assert.Equal("URL:Betterblox Host Protocol", key.GetValue(""));
                    }
                }
                finally
                {
                    register.Kill();
                    // false means no exception if a key is absent, so cleanup still works after an
                    // early failure.
                    Registry.ClassesRoot.DeleteSubKeyTree("betterblox", false);
                    Registry.ClassesRoot.DeleteSubKeyTree("betterblox-host", false);
                }
            }
        }

        [Fact]
        public void RegisterWritesNothingWithoutBetterblox()
        {
            string dir = Folder("Register.exe");
            using (Process register = Start(Path.Combine(dir, "Register.exe"), ""))
            {
                Assert.False(register.WaitForExit(5000));
                register.Kill();
            }
            // Checking only for this folder's path lets keys left by other registrations pass.
            Assert.DoesNotContain(dir, Command("betterblox") ?? "");
            Assert.DoesNotContain(dir, Command("betterblox-host") ?? "");
        }
    }
}
