/*
 * Exercises axFile's copy-with-retry and move-via-temp helpers on files in a fresh temporary
 * folder.
 */
using System;
using System.IO;
using MelsaRia.Internal;
using Xunit;

namespace ToolsTests
{
    public class AxFileTests
    {
        /// <summary>
        /// xUnit makes a new instance for each test, so each test gets its own folder name, and
        /// each test creates that folder before use.
        /// </summary>
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "axFileTests_" + Guid.NewGuid().ToString("N"));

        [Fact]
        public void CopyFileAndRenameWithRetryCopiesOverTheTarget()
        {
            Directory.CreateDirectory(_dir);
            var source = Path.Combine(_dir, "in.937");
            var target = Path.Combine(_dir, "out.dat");
            File.WriteAllText(source, "new");
            File.WriteAllText(target, "old");

            // The copy returns the target path and overwrites the old content, while the source
            // file stays in place.
            Assert.Equal(target, axFile.CopyFileAndRenameWithRetry(source, target, 2, 10));
            Assert.Equal("new", File.ReadAllText(target));
            Assert.True(File.Exists(source));
        }

        [Fact]
        public void CopyFileAndRenameWithRetryThrowsWhenEveryTryFails()
        {
            Directory.CreateDirectory(_dir);
            var target = Path.Combine(_dir, "out.dat");
            // ThrowsAny also accepts IOException subtypes such as FileNotFoundException, and no
            // target file may be left behind.
            Assert.ThrowsAny<IOException>(() => axFile.CopyFileAndRenameWithRetry(Path.Combine(_dir, "missing.937"), target, 2, 10));
            Assert.False(File.Exists(target));
        }

        [Fact]
        public void MoveFileUsingTempIntoItsOwnFolderKeepsTheFile()
        {
            Directory.CreateDirectory(_dir);
            var source = Path.Combine(_dir, "in.937");
            File.WriteAllText(source, "data");
            // Moving a file into the folder it already sits in returns the same path, and its
            // content is unchanged.
            Assert.Equal(source, axFile.MoveFileUsingTemp(source, _dir, true));
            Assert.Equal("data", File.ReadAllText(source));
        }
    }
}
