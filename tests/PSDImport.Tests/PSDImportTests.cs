/*
 * Runs PSDImport.exe under mono and checks that each bad start ends with exit code 0, empty
 * standard output and a message on standard error. The bad starts are a wrong argument count, a
 * missing file and an image size that is not supported.
 */
using System.Diagnostics;
using System.IO;
using Xunit;

namespace PSDImport.Tests {
    public class PSDImportTests {
        // Starts PSDImport.exe as the designer does; returns exit code, stdout and stderr.
        private static (int, string, string) Run(string arguments) {
            string exe = Path.Combine(Path.GetDirectoryName(typeof(PSDImportTests).Assembly.Location), "PSDImport.exe");
            var info = new ProcessStartInfo("mono", "\"" + exe + "\" " + arguments) { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
            using (var p = Process.Start(info)) {
                // Both streams are read to their end before WaitForExit, because output left in a
                // redirected pipe can keep the process from finishing.
                string o = p.StandardOutput.ReadToEnd(), e = p.StandardError.ReadToEnd();
                p.WaitForExit();
                return (p.ExitCode, o, e.Trim());
            }
        }

        [Fact]
        public void BadStartEndsWithMessageOnStderr() {
            Assert.Equal((0, "", "Invalid Command Line"), Run(""));
            Assert.Equal((0, "", "Invalid Command Line"), Run("a.psd b.psd"));
            Assert.Equal((0, "", "File Not Found"), Run("\"" + Path.Combine(Path.GetTempPath(), "no-such-file.psd") + "\""));
            // A 100x100 PSD header: refused before any layer or font is read.
            string psd = Path.GetTempFileName();
            // Only a header is written, so the size must be refused before anything after the
            // header is needed; the temporary file is removed in the finally.
            File.WriteAllBytes(psd, new byte[] { (byte)'8', (byte)'B', (byte)'P', (byte)'S', 0, 1, 0, 0, 0, 0, 0, 0, 0, 3, 0, 0, 0, 100, 0, 0, 0, 100, 0, 8, 0, 3 });
            try {
                var (code, output, error) = Run("\"" + psd + "\"");
                Assert.Equal((0, ""), (code, output));
                Assert.StartsWith("PSD file dimensions of 100x100 is not supported", error);
            } finally {
                File.Delete(psd);
            }
        }
    }
}
