/*
 * Gives each test its own temporary folder holding an empty PMailGat.ini and builds the
 * configuration object from that file. Disposing deletes the folder and everything the test wrote
 * into it.
 */
using System;
using System.IO;
using TalneFen;

namespace TalneFen.Tests
{
    /// <summary>
    /// A new configuration folder with an empty PMailGat.ini, opened as the service does.
    /// </summary>
    public sealed class ConfigFolder : IDisposable
    {
        /// <summary>
        /// A fresh GUID in the folder name keeps repeated or parallel tests from reading each
        /// other's files.
        /// </summary>
        public string PFolder { get; } = Path.Combine(Path.GetTempPath(), "TalneFenTests_" + Guid.NewGuid().ToString("N"));
        public string PIniFile => Path.Combine(PFolder, "PMailGat.ini");

        public ConfigFolder()
        {
            Directory.CreateDirectory(PFolder);
            File.WriteAllText(PIniFile, string.Empty);
        }

        public CConfig NewConfig() => new CConfig(PIniFile, string.Empty, "SOFTWARE\\Belbedor\\BELBEDOR MailGate", true);

        public void Dispose()
        {
            // Cleanup errors of type IOException, such as a file still held open, are swallowed so
            // they cannot fail a test that already passed.
            try { Directory.Delete(PFolder, true); } catch (IOException) { }
        }
    }
}
