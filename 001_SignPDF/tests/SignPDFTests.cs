using System;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace SignPDF.Tests
{
    public class SignPDFTests
    {
        // The programs run from bin/ at the root, as the README starts them.
        static readonly string Bin = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../../bin"));

        static int Run(string exe, string args)
        {
            var psi = new ProcessStartInfo("mono", "\"" + Path.Combine(Bin, exe) + "\" " + args)
            {
                UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true
            };
            psi.EnvironmentVariables["MONO_IOMAP"] = "all";
            using (var p = Process.Start(psi))
            {
                p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                return p.ExitCode;
            }
        }

        [Fact]
        public void ExitsMinusOneWhenTheSigningLibraryCannotBeLoaded()
        {
            string dir = Path.Combine(Path.GetTempPath(), "signpdf-nolib");
            Directory.CreateDirectory(dir);
            foreach (string f in new[] { "SignPDF.exe", "libkernel32.so" })
                if (File.Exists(Path.Combine(Bin, f)))
                    File.Copy(Path.Combine(Bin, f), Path.Combine(dir, f), true);
            string pdf = Path.Combine(dir, "doc.pdf");
            File.WriteAllText(pdf, "%PDF-1.4\n%%EOF\n");
            var psi = new ProcessStartInfo("mono", "\"" + Path.Combine(dir, "SignPDF.exe") + "\" \"" + pdf + "\" 127.0.0.1 1 ch")
            {
                UseShellExecute = false
            };
            using (var p = Process.Start(psi))
            {
                p.WaitForExit();
                Assert.Equal(255, p.ExitCode);
            }
            Assert.Contains("Failed to load library", File.ReadAllText(Path.Combine(dir, "SignPDF.exe.log")));
        }
    }
}
