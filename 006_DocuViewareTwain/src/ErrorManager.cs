using System;

namespace DocuViewareTwain {
    /// <summary>
    /// Fatal error reporting for the command-line tools that use these helpers: the message goes to
    /// the standard error stream and the process ends with exit code 1.
    /// </summary>
    internal static class ErrorManager {

        public const int EXIT_CODE = 1;

        public static void Die(string message)
        {
            Console.Error.WriteLine(message);
            Console.Error.Flush();
            Console.Out.Flush();
            Environment.Exit(EXIT_CODE);
        }
    }
}
