using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Text;

using GlobalizerCmd.Properties;

namespace GlobalizerCmd {
    internal class Program {
        private const string ExeName = "Globalizer64.exe";

        static int Main(string[] args) {
            try {
                // Show a usage message, if there aren't enough arguments.
                if (args.Length < 1) {
                    Console.WriteLine(Resources.InsufficentArgumentsMsg);
                    return 1;
                }

                StringBuilder argsString = new StringBuilder();

                bool defaultBuildAction = true;

                foreach (string arg in args) {
                    // Construct a command string to pass to Globalizer64.exe, surrounding
                    // each argument with quotes, in case it has spaces.
                    argsString.AppendFormat("{0} ", QuoteArgument(arg));

                    // Determine if /build default should be added.
                    switch (arg.ToLower()) {
                        case "/build":
                        case "/scan":
                        case "/?":
                            defaultBuildAction = false;
                            break;
                    }
                }

                // Add /build switch to perform build operation, if no valid switches are present.
                if (defaultBuildAction) {
                    argsString.Append(" /build");
                }

                // The program is looked up beside this assembly, not in the current directory.
                string exeDirectory = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);

                ProcessStartInfo startInfo = new ProcessStartInfo();
                startInfo.FileName = Path.Combine(exeDirectory, ExeName);
                startInfo.Arguments = argsString.ToString();
                startInfo.RedirectStandardOutput = true;
                // Redirecting standard output requires UseShellExecute to be false.
                startInfo.UseShellExecute = false;

                if (!File.Exists(startInfo.FileName)) {
                    // Notify user, if the expected executable is missing.
                    Console.WriteLine(Resources.GlobalizerMissingMsg, startInfo.FileName);
                    return 1;
                }

                Process globalizer = Process.Start(startInfo);
                StreamReader msgReader = globalizer.StandardOutput;

                // Output is read to the end before waiting for exit; waiting first could stall if
                // the child fills the redirected pipe.
                while (!msgReader.EndOfStream) {
                    Console.WriteLine(msgReader.ReadLine());
                }

                globalizer.WaitForExit();
                return globalizer.ExitCode;
            }
            catch (Exception ex) {
                // Any failure, including a failed start, is reported and returns 1, the same code
                // as usage errors.
                Console.WriteLine(Resources.UnhandledExceptionMsg, ex.GetType().FullName, ex.Message, ex.StackTrace);
                return 1;
            }
        }

        // Quotes an argument so that embedded quotes and trailing backslashes survive command line parsing.
        private static string QuoteArgument(string arg) {
            StringBuilder quoted = new StringBuilder("\"");
            int backslashes = 0;
            foreach (char ch in arg) {
                if (ch == '\\') {
                    backslashes++;
                    continue;
                }
                // A backslash run counts as an escape only before a quote, so it is doubled and
                // one more is added to escape the quote itself; elsewhere it is copied as is.
                // Example: a\"b becomes "a\\\"b".
                quoted.Append('\\', ch == '"' ? backslashes * 2 + 1 : backslashes);
                quoted.Append(ch);
                backslashes = 0;
            }
            // Trailing backslashes are doubled so they do not escape the closing quote. Example:
            // C:\dir\ becomes "C:\dir\\".
            quoted.Append('\\', backslashes * 2);
            return quoted.Append('"').ToString();
        }
    }
}
