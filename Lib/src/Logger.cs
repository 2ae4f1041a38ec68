/*
 * Appends timestamped Info and Error lines to a per-day text file in a Logs folder under the
 * application base directory. Every write runs inside one shared lock and swallows any exception,
 * so logging never throws to its callers.
 */
using System.IO;

namespace Lib
{
    public static class Logger
    {
        private static object LockObject { get; } = new object();

        /// <summary>
        /// The path is rebuilt on every write, so entries made after local midnight go to the new
        /// day's file.
        /// </summary>
        private static string GetFilePath() => Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "Logs", "Log_" + System.DateTime.Now.Date.ToString("yyyy-MM-dd") + ".txt");

        private static void Log(string level, string msg)
        {
            lock (LockObject)
            {
                try
                {
                    string directoryName = Path.GetDirectoryName(GetFilePath());
                    if (!Directory.Exists(directoryName))
                        Directory.CreateDirectory(directoryName);
                    File.AppendAllText(GetFilePath(), $"{System.DateTime.Now}|{level}| {msg}{System.Environment.NewLine}");
                }
                catch
                {
                }
            }
        }

        public static void Info(string msg)
        {
            Logger.Log("Info", msg);
        }

        public static void Error(string msg)
        {
            Logger.Log("Error", msg);
        }
    }
}
