using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using Logger;
using Xunit;

namespace Logger.Tests
{
    /// <summary>
    /// Log is a process-wide singleton and only the first init opens a file, so the fixture does
    /// that first init once (min level Warning) and every test works against that one log.
    /// Tests in one class run one after another, and each test only reads entries it wrote itself
    /// (unique markers), so the order of the tests does not matter.
    /// </summary>
    public sealed class LogFixture : IDisposable
    {
        public const string Prog = "LoggerTests";
        public const Level MinLevel = Level.Warning;

        public readonly string Dir;

        public LogFixture()
        {
            Dir = Path.Combine(Path.GetTempPath(), "LoggerTests_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Dir);
            // Long rollover interval so the timer never fires during the run.
            Log.Instance.init(MinLevel, Dir, Prog, 60);
        }

        /// <summary>
        /// Every log file the code created, oldest first. The code builds the name as
        /// path + "\\" + "Log_&lt;prog&gt;_&lt;date&gt;.txt". On Windows, or under Mono with
        /// MONO_IOMAP=all, that is a file inside Dir; under Mono without it the backslash stays
        /// in the name and the file lands next to Dir as "&lt;Dir name&gt;\Log_...". Both are
        /// collected so the tests hold either way.
        /// </summary>
        public List<string> LogFiles()
        {
            string prefix = "Log_" + Prog + "_";
            var files = Directory.GetFiles(Dir)
                .Where(f => Path.GetFileName(f).StartsWith(prefix, StringComparison.Ordinal));
            string literal = Path.GetFileName(Dir) + "\\" + prefix;
            var siblings = Directory.GetFiles(Path.GetDirectoryName(Dir))
                .Where(f => Path.GetFileName(f).StartsWith(literal, StringComparison.Ordinal));
            return files.Concat(siblings).OrderBy(f => Path.GetFileName(f), StringComparer.Ordinal).ToList();
        }

        /// <summary>Reads a file the logger still holds open for writing.</summary>
        public static string Read(string file)
        {
            using (var fs = new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            using (var sr = new StreamReader(fs))
                return sr.ReadToEnd();
        }

        public string ReadAll()
        {
            return string.Concat(LogFiles().Select(Read));
        }

        public void Dispose()
        {
            // The logger has no close; the writer stays open, which may block the delete on
            // Windows.
            try
            {
                foreach (string f in LogFiles())
                    File.Delete(f);
                Directory.Delete(Dir, true);
            }
            catch (Exception) { }
        }
    }

    public class LogTests : IClassFixture<LogFixture>
    {
        private readonly LogFixture fx;

        public LogTests(LogFixture fx)
        {
            this.fx = fx;
        }

        private static string Marker(string what)
        {
            return what + "-" + Guid.NewGuid().ToString("N");
        }

        [Fact]
        public void Init_CreatesLogFileWithStartupLine()
        {
            List<string> files = fx.LogFiles();
            Assert.NotEmpty(files);

            // The first file is the one init opened; the name carries prog and a timestamp.
            string first = files[0];
            Assert.Matches(@"Log_LoggerTests_\d{4}-\d{2}-\d{2}_\d{2}-\d{2}-\d{2}\.txt$", first);
            Assert.Contains(";ImportantInformation;", LogFixture.Read(first));
            Assert.Contains("Log started, min log level is: Warning", LogFixture.Read(first));

            // One entry per line: "yyyy-MM-dd HH:mm:ss;Level;thread;method;line;entries...".
            string m = Marker("format");
            Log.Instance.log(Level.Error, m, "two\r\nlines");
            string line = fx.ReadAll().Split(new[] { "\r\n" }, StringSplitOptions.None)
                .Single(l => l.Contains(m));
            Assert.Matches(@"^\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2};Error;\d+;[^;]*;\d+;", line);
            Assert.EndsWith(";" + m + ";two<enter>lines", line);
        }

        [Fact]
        public void Log_DropsEntriesBelowMinLevel()
        {
            var markers = new Dictionary<Level, string>();
            foreach (Level level in Enum.GetValues(typeof(Level)))
            {
                markers[level] = Marker(level.ToString());
                Log.Instance.log(level, markers[level]);
            }

            string all = fx.ReadAll();
            foreach (var kv in markers)
            {
                if (kv.Key >= LogFixture.MinLevel)
                    Assert.Contains(";" + kv.Key + ";", all.Split('\n').Single(l => l.Contains(kv.Value)));
                else
                    Assert.DoesNotContain(kv.Value, all);
            }
        }

        [Fact]
        public void SecondInit_OnlyUpdatesMinLevel()
        {
            string otherDir = Path.Combine(Path.GetTempPath(), "LoggerTestsOther_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(otherDir);
            int before = fx.LogFiles().Count;
            try
            {
                Log.Instance.init(Level.Error, otherDir, "Other", 60);

                // No new file anywhere: path, progID and the writer stay as first set.
                Assert.Empty(Directory.GetFiles(otherDir));
                Assert.Empty(Directory.GetFiles(Path.GetTempPath(), Path.GetFileName(otherDir) + "*"));
                Assert.Equal(before, fx.LogFiles().Count);

                string warning = Marker("warning"), error = Marker("error");
                Log.Instance.log(Level.Warning, warning);
                Log.Instance.log(Level.Error, error);
                string all = fx.ReadAll();
                Assert.Contains("Log started, min log level is: Error", all);
                Assert.DoesNotContain(warning, all);
                Assert.Contains(error, all);
            }
            finally
            {
                Log.Instance.init(LogFixture.MinLevel, fx.Dir, LogFixture.Prog, 60);
                try { Directory.Delete(otherDir, true); } catch (Exception) { }
            }
        }

        [Fact]
        public void NewFile_StartsAnotherFile()
        {
            // File names have one-second resolution; a rollover in the same second as the last
            // file would reopen (and truncate) that same file. Wait past it.
            Thread.Sleep(1100);

            List<string> before = fx.LogFiles();
            Log.Instance.newFile();
            string m = Marker("afterNewFile");
            Log.Instance.log(Level.Critical, m);

            List<string> after = fx.LogFiles();
            Assert.Equal(before.Count + 1, after.Count);
            string created = after.Except(before).Single();
            Assert.Contains(m, LogFixture.Read(created));
            // The old files are closed and keep their content; the new entry is not in them.
            foreach (string old in before)
            {
                string text = LogFixture.Read(old);
                Assert.NotEqual("", text);
                Assert.DoesNotContain(m, text);
            }
        }
    }
}
