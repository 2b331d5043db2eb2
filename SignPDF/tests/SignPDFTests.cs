/*
 * Each test starts SignPDF.exe under mono as a separate process and judges it only from outside:
 * the exit code, the PDF on disk and the text added to SignPDF.exe.log beside the program. Unix
 * keeps only the low 8 bits of an exit status, so the program's -1 shows up as 255. One test moves
 * the program away from its signing library, one signs against a running signservice.py, and one
 * points it at a port where nothing listens.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using Xunit;

namespace SignPDF.Tests
{
    public class SignPDFTests
    {
        // The programs run from bin/ at the root, as the README starts them.
        static readonly string Bin = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../../bin"));

        static int Run(string exe, string args)
        {
            // The arguments are PDF path, host, port and channel.
            var psi = new ProcessStartInfo("mono", "\"" + Path.Combine(Bin, exe) + "\" " + args)
            {
                UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true
            };
            // MONO_IOMAP=all makes Mono map Windows-style paths and letter case onto the Unix file
            // system.
            psi.EnvironmentVariables["MONO_IOMAP"] = "all";
            using (var p = Process.Start(psi))
            {
                // Output is drained so the program cannot block on a full pipe before it exits.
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
            // Only these two files are copied, so the signing library is missing from the new
            // directory; a file absent from bin is skipped.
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
            // The log is written beside the copied program, so it is read from the temporary
            // directory, not from bin.
            Assert.Contains("Failed to load library", File.ReadAllText(Path.Combine(dir, "SignPDF.exe.log")));
        }

        // A one-page PDF with a correct cross-reference table.
        static byte[] SmallPdf()
        {
            var pdf = new StringBuilder("%PDF-1.4\n");
            var offsets = new int[3];
            string[] objs = { "<< /Type /Catalog /Pages 2 0 R >>", "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                              "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 200 200] >>" };
            for (int i = 0; i < 3; i++)
            {
                // The text is ASCII, so the string length equals the byte offset: the first object
                // starts at 9, the length of "%PDF-1.4\n".
                offsets[i] = pdf.Length;
                pdf.Append(i + 1).Append(" 0 obj\n").Append(objs[i]).Append("\nendobj\n");
            }
            int xref = pdf.Length;
            pdf.Append("xref\n0 4\n0000000000 65535 f \n");
            // Each entry is exactly 20 bytes, ten offset digits, generation, flag, space and
            // newline, as the xref format requires.
            foreach (int o in offsets) pdf.Append(o.ToString("D10")).Append(" 00000 n \n");
            pdf.Append("trailer\n<< /Size 4 /Root 1 0 R >>\nstartxref\n").Append(xref).Append("\n%%EOF\n");
            return Encoding.ASCII.GetBytes(pdf.ToString());
        }

        /// <summary>
        /// An absent log counts as empty, so the length taken before a run starts at 0.
        /// </summary>
        static string Log() => File.Exists(Path.Combine(Bin, "SignPDF.exe.log")) ? File.ReadAllText(Path.Combine(Bin, "SignPDF.exe.log")) : "";

        [Fact]
        public void SignsTheDocumentWhenTheServiceRuns()
        {
            var psi = new ProcessStartInfo("python3", "\"" + Path.Combine(Bin, "signservice.py") + "\" 0")
            {
                UseShellExecute = false, RedirectStandardOutput = true
            };
            using (var service = Process.Start(psi))
            {
                try
                {
                    // ReadLine waits until the service prints its listening line; the port is the
                    // part after the last colon.
                    string port = service.StandardOutput.ReadLine().Split(':').Last();
                    string pdf = Path.Combine(Path.GetTempPath(), "signpdf-doc.pdf");
                    byte[] original = SmallPdf();
                    File.WriteAllBytes(pdf, original);

                    Assert.Equal(0, Run("SignPDF.exe", "\"" + pdf + "\" 127.0.0.1 " + port + " channel-7"));

                    string signedText = Encoding.ASCII.GetString(File.ReadAllBytes(pdf));
                    // The signed file must begin with the original bytes unchanged, with the
                    // signature appended after them.
                    Assert.StartsWith(Encoding.ASCII.GetString(original), signedText);
                    Assert.Contains("/Type /Sig", signedText);
                }
                finally
                {
                    // The service is killed in finally so it cannot outlive a failed assertion.
                    service.Kill();
                }
            }
        }

        [Fact]
        public void ExitsMinusOneAndLogsWhenTheServiceIsDown()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            // Binding to port 0 yields a free port; once the listener stops, connecting to it is
            // refused.
            listener.Stop(); // nothing listens there now
            string pdf = Path.Combine(Path.GetTempPath(), "signpdf-down.pdf");
            File.WriteAllBytes(pdf, SmallPdf());
            // The log is appended across runs, so only the text written after this length is
            // checked.
            int before = Log().Length;

            Assert.Equal(255, Run("SignPDF.exe", "\"" + pdf + "\" 127.0.0.1 " + port + " channel-7"));

            Assert.Contains("SignBySmartSign: Failed to connect to host", Log().Substring(before));
            // A failed signing must leave the PDF byte for byte as it was.
            Assert.Equal(SmallPdf(), File.ReadAllBytes(pdf));
        }
    }
}
