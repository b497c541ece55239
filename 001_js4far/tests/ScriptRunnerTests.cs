/*
 * Checks that ScriptRunner, run on a Far.NET Host that gets empty input and writes to a
 * StringWriter, executes a script and reports its effects and errors through that host.
 */
using System.IO;
using Xunit;

namespace js4far.Tests {
    public class ScriptRunnerTests {
        private readonly StringWriter output = new StringWriter();
        private readonly Far.NET.Host host;

        public ScriptRunnerTests() { host = new Far.NET.Host(new StringReader(""), output); }

        [Fact]
        public void RunsTheTextOfTheFileTheArgumentNamesOrElseTheArgumentItself() {
            string path = Path.GetTempFileName();
            File.WriteAllText(path, "Far.Clipboard = 'file ' + __wasFile");
            // Constructing ScriptRunner runs the script, so its effect is read back from the
            // host's Clipboard straight afterwards.
            new ScriptRunner(host, path);
            Assert.Equal("file true", host.Clipboard);

            const string text = "Far.Clipboard = __wasFile + ' ' + __src.length";
            new ScriptRunner(host, text);
            // The expected count is the C# string's own length, so the script must see exactly
            // this text as __src.
            Assert.Equal("false " + text.Length, host.Clipboard);
        }

        [Fact]
        public void AReassignedLocalIsCopiedBackIntoItsTypedVariable() {
            new ScriptRunner(host, "__stream = 'no reader'");
            // The cast error shows up only as text on the host's output, so the constructor does
            // not let it escape.
            Assert.Contains("System.InvalidCastException", output.ToString());
        }

        [Fact]
        public void AnErrorIsShownThroughTheHostLeftAlignedARowToEachLine() {
            new ScriptRunner(host, "Far.Msg('before', 'T');\nthrow new Error('bad script')");
            // The Msg line must come first, and each body row starts with a non-space right after
            // "| " because the message is left-aligned.
            Assert.Matches(@"^\[T\] before\n== Error! ==\n\| \S[^\n]*bad script\n(\| .*\n)+\[ Ob \]\n$", output.ToString());
        }
    }
}
