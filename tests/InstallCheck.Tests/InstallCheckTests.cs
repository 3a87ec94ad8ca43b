/*
 * Runs InstallCheck.exe under mono with a process name and checks its exit code: 1 while a process
 * of that name is running, and 0 when none is or when a second argument follows the name.
 */
using System.Diagnostics;
using Xunit;

namespace InstallCheck.Tests {
    public class InstallCheckTests {
        // Starts InstallCheck.exe as the installer does and returns its exit code.
        private static int Run(string arguments) {
            string exe = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(typeof(InstallCheckTests).Assembly.Location), "InstallCheck.exe");
            var info = new ProcessStartInfo("mono", "\"" + exe + "\" " + arguments) { UseShellExecute = false };
            using (var p = Process.Start(info)) {
                p.WaitForExit();
                return p.ExitCode;
            }
        }

        [Fact]
        public void ExitsOneWhileProcessRunsElseZero() {
            // A 30-second sleep gives a running process named sleep to look for; the finally kills
            // it and waits, so the last check, which is made after the kill, sees no such process.
            using (var sleeper = Process.Start(new ProcessStartInfo("sleep", "30") { UseShellExecute = false })) {
                try {
                    Assert.Equal(1, Run("sleep"));
                    Assert.Equal(0, Run("sleep extra"));
                } finally {
                    sleeper.Kill();
                    sleeper.WaitForExit();
                }
            }
            Assert.Equal(0, Run("no-such-process-here"));
        }
    }
}
