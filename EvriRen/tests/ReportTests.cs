/*
 * Each test rewrites the example settings with a few values changed, runs the program, and
 * inspects the resulting PDF. It checks page info and extracted text, image counts per page, and
 * pixel colours from a rendered page. The settings file's earlier content is captured when the
 * test instance is created. Dispose restores it, or deletes the file if there was none, and
 * removes the PDF.
 */
using System;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Xunit;

namespace EvriRen.Tests
{
    /// <summary>
    /// Runs EvriRen.exe as its user does (mono, MONO_IOMAP=all, from the repository root) on the example
    /// settings written to Mono's file-backed registry, and reads the PDF back with poppler-utils.
    /// </summary>
    public class ReportTests : IDisposable
    {
        /// <summary>
        /// Found by climbing from the test assembly's folder to the one holding CALNORA.sln. Run
        /// loads the example values from there and uses it as the program's working directory.
        /// </summary>
        private static readonly string Root = FindRoot();
        private static readonly string Settings = Path.Combine(Environment.GetEnvironmentVariable("HOME"),
            ".mono/registry/CurrentUser/software/zenlevex/calnora/settings/values.xml");
        /// <summary>
        /// Captured before Run overwrites the file; null means no settings file existed.
        /// </summary>
        private readonly string saved = File.Exists(Settings) ? File.ReadAllText(Settings) : null;
        private readonly string pdf = Path.Combine(Path.GetTempPath(), "EvriRenTest-" + Guid.NewGuid() + ".pdf");

        public void Dispose()
        {
            if (saved != null)
                File.WriteAllText(Settings, saved);
            else
                File.Delete(Settings);
            File.Delete(pdf);
        }

        [Fact]
        public void WritesTheTwoPageA4ReportFromTheSettings()
        {
            Run();
            var info = Tool("pdfinfo", pdf);
            // pdfinfo pads the page count to a fixed column, hence the run of spaces.
            Assert.Contains("Pages:           2", info);
            Assert.Contains("(A4)", info);
            var text = Tool("pdftotext", "-layout " + pdf + " -");
            foreach (var line in new[] { "Shaft Alignment Report", "Machine ID: P-101", "Serial number S: 100235",
                "Shims added under the rear", "Soft Foot", "Before correction", "Dimensions", "A 120", "Alignment Results",
                "As corrected", "mm/100mm", "Backlash: 0.02 mm", "Values in mm." })
                Assert.Contains(line, text);
            // This line appears only in the gap variant, which the next tests check.
            Assert.DoesNotContain("Coupling diameter", text);
            // Backgrounds, photos, logo, QR and 8 soft foot icons; backgrounds and 8 alignment icons.
            Assert.Equal(new[] { 16, 10 }, ImagesPerPage());
            // At 72 dpi, pixel (50, 250) lies on page 2's background, which is grey here and
            // bluish in the gap variant.
            Assert.Equal(Color.FromArgb(128, 128, 128), Render(2).GetPixel(50, 250));
        }

        [Fact]
        public void ChineseSettingsComeOutInChinese()
        {
            // Arguments are setting name/value pairs. The title comes out in Chinese, while the
            // machine ID line stays in English.
            Run("CURRENTLANGUAGE", "chi", "PDF_MAINTITLE", "对中报告");
            var text = Tool("pdftotext", "-layout " + pdf + " -");
            Assert.Contains("对中报告", text);
            Assert.Contains("Machine ID: P-101", text);
        }

        [Fact]
        public void GapVariantDrawsTheGapBackgroundAndCouplingDiameter()
        {
            Run("PDF_GAP", "1");
            var text = Tool("pdftotext", "-layout " + pdf + " -");
            Assert.Contains("Coupling diameter mm", text);
            Assert.Contains("150", text);
            Assert.Equal(Color.FromArgb(96, 96, 160), Render(2).GetPixel(50, 250));
        }

        [Fact]
        public void ReinspectionIconsOnlyWhenCorrectionPerformed()
        {
            Run("CORRECTION_PERFORMED", "0");
            // Without correction, page 2 drops from 10 images to 6.
            Assert.Equal(new[] { 16, 6 }, ImagesPerPage());
        }

        [Theory]
        [InlineData("PDF_SOFTFOOT_BEFORETEXT1_COL", 20, 285)]
        [InlineData("PDF_SOFTFOOT_AFTERTEXT1_COL", 285, 20)]
        public void SoftFootOutOfToleranceIsRedAndSkipsThatSidesIcons(string name, int redX, int blackX)
        {
            // That side's heading turns red, the other stays black, and page 1 loses four of its
            // 16 images. redX and blackX are the left edges of the two scanned strips.
            Run(name, "0");
            var page = Render(1);
            Assert.True(RedPixels(page, redX) > 20);
            Assert.Equal(0, RedPixels(page, blackX));
            Assert.Equal(new[] { 12, 10 }, ImagesPerPage());
        }

        [Fact]
        public void IconCodeOutsideTheEnumStopsTheProgram()
        {
            // 3 is not a Rows value, so the program must stop with an ArgumentException and write
            // no PDF.
            var error = Run("PDF_INSP_ANGLE_SIDE_ICON", "3");
            Assert.Contains("System.ArgumentException: Value has to be 0, 1 or 2", error);
            Assert.False(File.Exists(pdf));
        }

        /// <summary>Writes the example settings with the given name/value pairs changed, runs the program, returns its error output.</summary>
        private string Run(params string[] changes)
        {
            var values = XDocument.Load(Path.Combine(Root, "EvriRen/example/values.xml"));
            // PDF_OUTPATH goes last, so the report is always written to this test's file.
            changes = changes.Concat(new[] { "PDF_OUTPATH", pdf }).ToArray();
            for (int i = 0; i < changes.Length; i += 2)
                values.Root.Elements().Single(v => (string)v.Attribute("name") == changes[i]).Value = changes[i + 1];
            Directory.CreateDirectory(Path.GetDirectoryName(Settings));
            values.Save(Settings);
            var start = new ProcessStartInfo("mono", Path.Combine(Path.GetDirectoryName(typeof(ReportTests).Assembly.Location), "EvriRen.exe"))
            {
                WorkingDirectory = Root, UseShellExecute = false, RedirectStandardError = true
            };
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            using (var process = Process.Start(start))
            {
                // Reads stderr to the end before waiting, so a full pipe cannot stall the child
                // process.
                var error = process.StandardError.ReadToEnd();
                process.WaitForExit();
                return error;
            }
        }

        private static string Tool(string name, string arguments)
        {
            var start = new ProcessStartInfo(name, arguments) { UseShellExecute = false, RedirectStandardOutput = true };
            // UTF-8, so Chinese text from pdftotext decodes correctly.
            start.StandardOutputEncoding = System.Text.Encoding.UTF8;
            using (var process = Process.Start(start))
            {
                var output = process.StandardOutput.ReadToEnd();
                process.WaitForExit();
                return output;
            }
        }

        private int[] ImagesPerPage()
        {
            // pdfimages -list prints two header lines, then one row per image whose first column
            // is the page number.
            var rows = Tool("pdfimages", "-list " + pdf).Split('\n').Skip(2).Where(l => l.Trim().Length > 0);
            var pages = rows.Select(l => int.Parse(l.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries)[0]));
            return new[] { pages.Count(p => p == 1), pages.Count(p => p == 2) };
        }

        /// <summary>The page at 72 dpi, one pixel a point.</summary>
        private Bitmap Render(int page)
        {
            var png = pdf + "-" + page;
            // -singlefile writes exactly png + ".png", with no page suffix, which the next line
            // reads.
            Tool("pdftoppm", string.Format("-png -r 72 -singlefile -f {0} -l {0} {1} {2}", page, pdf, png));
            // Loading from a byte copy keeps the PNG file unlocked, so it can be deleted
            // immediately.
            var bitmap = new Bitmap(new MemoryStream(File.ReadAllBytes(png + ".png")));
            File.Delete(png + ".png");
            return bitmap;
        }

        /// <summary>Red pixels in the soft foot heading line of one side.</summary>
        private static int RedPixels(Bitmap page, int x)
        {
            int count = 0;
            // Scans a strip 290 pixels wide and 22 high (y 490 to 511) starting at x. A pixel
            // counts as red when R exceeds 180 and both G and B are below 100.
            for (int px = x; px < x + 290; px++)
                for (int py = 490; py < 512; py++)
                {
                    var c = page.GetPixel(px, py);
                    if (c.R > 180 && c.G < 100 && c.B < 100)
                        count++;
                }
            return count;
        }

        private static string FindRoot()
        {
            var dir = new DirectoryInfo(Path.GetDirectoryName(typeof(ReportTests).Assembly.Location));
            // Climbs parent directories until one contains CALNORA.sln.
            while (!File.Exists(Path.Combine(dir.FullName, "CALNORA.sln")))
                dir = dir.Parent;
            return dir.FullName;
        }
    }
}
