/*
 * Tests GlobalizerCmd end to end by launching its DLL through dotnet with redirected output, then
 * checking the exit code and the printed lines. Run is the shared launcher. CopyProgram makes a
 * temporary folder with only the DLL and its runtime config, so tests can see how the program
 * behaves when Globalizer64.exe is absent or cannot start. Tests run in the build folder expect
 * the arguments printed back, one per line.
 */
using System;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace GlobalizerCmd.Tests {
    // Runs GlobalizerCmd as a process, in the folder it was built to or in a copy of it.
    public class ProgramTests {
        private static readonly string BuiltFolder = AppContext.BaseDirectory;

        private static (int ExitCode, string[] Lines) Run(string folder, params string[] args) {
            ProcessStartInfo startInfo = new ProcessStartInfo("dotnet") { RedirectStandardOutput = true };
            // ArgumentList passes each argument as a separate item, so the spaces, quotes and
            // trailing backslash used in the tests reach the program without any manual quoting.
            startInfo.ArgumentList.Add(Path.Combine(folder, "GlobalizerCmd.dll"));
            foreach (string arg in args) {
                startInfo.ArgumentList.Add(arg);
            }
            using Process process = Process.Start(startInfo);
            // Output is read to the end before WaitForExit so that the child cannot block on a
            // full output pipe.
            string output = process.StandardOutput.ReadToEnd();
            process.WaitForExit();
            // Trailing newlines are trimmed first so Split yields no empty last entry; for
            // example, "a\nb\n" becomes ["a", "b"].
            return (process.ExitCode, output.TrimEnd('\n').Split('\n'));
        }

        // A folder holding the program without Globalizer64.exe.
        private static string CopyProgram() {
            string folder = Directory.CreateTempSubdirectory().FullName;
            foreach (string name in new[] { "GlobalizerCmd.dll", "GlobalizerCmd.runtimeconfig.json" }) {
                File.Copy(Path.Combine(BuiltFolder, name), Path.Combine(folder, name));
            }
            return folder;
        }

        [Fact]
        public void NoArgumentsPrintsUsage() {
            var (exitCode, lines) = Run(BuiltFolder);
            Assert.Equal(1, exitCode);
            Assert.StartsWith("Usage:", lines[0]);
        }

        [Fact]
        public void ArgumentsReachTheToolAsGivenWithBuildAdded() {
            var (exitCode, lines) = Run(BuiltFolder, "my file", "say \"hi\"", @"dir\");
            Assert.Equal(new[] { "my file", "say \"hi\"", @"dir\", "/build" }, lines[..4]);
            // One more line follows the four echoed arguments.
            Assert.Equal(5, lines.Length);
            // The stand-in's own exit code for files that don't exist comes back.
            Assert.Equal(2, exitCode);
        }

        [Fact]
        public void GivenSwitchInAnyCaseGetsNoBuildAdded() {
            var (exitCode, lines) = Run(BuiltFolder, "/Scan");
            Assert.Equal(new[] { "/Scan" }, lines);
            Assert.Equal(0, exitCode);
        }

        [Fact]
        public void MissingToolIsReportedWithItsPath() {
            string folder = CopyProgram();
            var (exitCode, lines) = Run(folder, "Sample.proj");
            Assert.Equal(1, exitCode);
            // The message must name the full path where the program looked, which is inside the
            // temporary folder.
            Assert.Contains(Path.Combine(folder, "Globalizer64.exe"), lines[0]);
        }

        [Fact]
        public void ToolThatCannotStartIsReportedAsException() {
            string folder = CopyProgram();
            // No run bit on Linux, and no program in it on Windows: it cannot be started.
            File.WriteAllText(Path.Combine(folder, "Globalizer64.exe"), "");
            var (exitCode, lines) = Run(folder, "Sample.proj");
            Assert.Equal(1, exitCode);
            Assert.StartsWith("Unhandled exception System.ComponentModel.Win32Exception: ", lines[0]);
        }
    }
}
