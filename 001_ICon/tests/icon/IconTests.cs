/*
 * Runs the icon command-line program in process, through its non-public static Main, and checks
 * what it prints. With no arguments or bad ones it must print text that points to icon -h. With -b
 * it prints the extension's icon as a PNG data URI, and -s picks the 16-pixel icon over the
 * 32-pixel one. With -f and -o it writes the image to the path and prints 1, or 0 when the write
 * fails.
 */
using System;
using System.Drawing;
using System.IO;
using System.Reflection;
using Xunit;

namespace icon.Tests
{
    public class IconTests
    {
        private const string DataUri = "data:image/png;base64,";

        // Runs icon's own Main with the given arguments and returns what it printed.
        private static string Icon(params string[] args)
        {
            var main = Type.GetType("icon.Program, icon").GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static);
            var output = new StringWriter();
            var stdout = Console.Out;
            // Output goes to a StringWriter during the call and is restored even if Main throws.
            Console.SetOut(output);
            try { main.Invoke(null, new object[] { args }); }
            finally { Console.SetOut(stdout); }
            return output.ToString();
        }

        private static Bitmap Decode(string dataUri)
        {
            // Strips the data URI prefix and decodes the base64 rest into a bitmap so its size can
            // be checked.
            Assert.StartsWith(DataUri, dataUri);
            return new Bitmap(new MemoryStream(Convert.FromBase64String(dataUri.Substring(DataUri.Length))));
        }

        [Fact]
        public void NoArgumentsPrintsTheHint()
        {
            Assert.Contains("icon -h", Icon());
        }

        [Fact]
        public void HelpListsEveryOption()
        {
            string help = Icon("-h");
            foreach (string option in new[] { "-b", "-f", "-o", "-s" })
                Assert.Contains(option, help);
        }

        [Fact]
        public void Base64GivesTheLargeIconOfTheExtensionWithOrWithoutDot()
        {
            string zip = Icon("-b", "zip");
            Assert.Equal(new Size(32, 32), Decode(zip).Size);
            // A leading dot makes no difference, while different extensions must give different
            // icons.
            Assert.Equal(zip, Icon("-b", ".zip"));
            Assert.NotEqual(zip, Icon("-b", "txt"));
            Assert.NotEqual(Icon("-b", "txt"), Icon("-b", "png"));
        }

        [Fact]
        public void Base64SmallTakesItsArgumentsInAnyOrder()
        {
            string txt = Icon("-b", "-s", ".txt");
            Assert.Equal(new Size(16, 16), Decode(txt).Size);
            // Option order does not matter: the extension may come first or last.
            Assert.Equal(txt, Icon("txt", "-s", "-b"));
            Assert.NotEqual(txt, Icon("-s", "-b", "zip"));
        }

        [Fact]
        public void FileWritesThePngAndPrintsOne()
        {
            string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
            string large = Path.Combine(dir, "new", "large.png"), small = Path.Combine(dir, "small.png");
            // Neither the new folder nor its parent exists yet, so -f must create them.
            Assert.Equal("1", Icon("-f", "png", "-o", large));
            Assert.Equal("1", Icon("-f", "-s", "png", "-o", small));
            Assert.Equal(new Size(32, 32), new Bitmap(large).Size);
            Assert.Equal(new Size(16, 16), new Bitmap(small).Size);
            // Removes the temporary folder together with both images.
            Directory.Delete(dir, true);
        }

        [Fact]
        public void FilePrintsZeroWhenThePathCannotBeWritten()
        {
            // A path under /proc cannot be created, so the write fails and 0 is printed.
            Assert.Equal("0", Icon("-f", "zip", "-o", "/proc/icon/1.png"));
        }

        [Fact]
        public void OtherArgumentsPrintTheErrorText()
        {
            string error = Icon("-x", "zip");
            Assert.Contains("icon -h", error);
            // Combining -b with -f, or giving an unknown option in place of -o, prints the same
            // error text.
            Assert.Equal(error, Icon("-b", "-f", "zip"));
            Assert.Equal(error, Icon("-f", "zip", "-x", "/tmp/1.png"));
        }
    }
}
