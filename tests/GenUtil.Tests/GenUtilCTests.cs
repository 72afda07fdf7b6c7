/*
 * Tests the GenUtilC helpers: IniReader writing, overwriting and reading INI values, CInetMail's
 * address and SMTP reply-code checks, and CUtil's token splitting. Each IniReader test uses its
 * own temporary folder, removed on dispose, and makes new readers to see what actually reached the
 * file.
 */
using System;
using System.IO;
using GenUtilC;
using Xunit;

namespace GenUtil.Tests
{
    public class IniReaderTests : IDisposable
    {
        /// <summary>
        /// Not created by the test; Dispose removes it only if a write made it.
        /// </summary>
        private readonly string mstrDir = Path.Combine(Path.GetTempPath(), "GenUtilTests_" + Guid.NewGuid().ToString("N"));

        public void Dispose()
        {
            if (Directory.Exists(mstrDir)) Directory.Delete(mstrDir, true);
        }

        [Fact]
        public void WritesTwoSectionsAndReadsThemBack()
        {
            string strIni = Path.Combine(mstrDir, "PMailGat.ini");
            var ini = new IniReader(strIni);
            bool fOk = true;
            fOk &= ini.Write("Outgoing mail", "Listen on IP address", "127.0.0.1");
            fOk &= ini.Write("Outgoing mail", "Listen for outgoing mail on port", 2525);
            fOk &= ini.Write("Options", "Debug", true);
            fOk &= ini.Write("Options", "UI language", "de");
            // Writing an existing key replaces its value; the last assertion checks the file holds
            // a single line for it.
            fOk &= ini.Write("Outgoing mail", "Listen for outgoing mail on port", 2500);   // overwrites
            Assert.True(fOk);

            var iniR = new IniReader(strIni);   // a new reader, as the callers make one per use
            Assert.Equal("127.0.0.1", iniR.ReadString("Outgoing mail", "Listen on IP address", ""));
            // Section and key differ in case from the writes, so lookups are expected to ignore
            // case.
            Assert.Equal(2500, iniR.ReadInteger("OUTGOING MAIL", "listen for outgoing mail on port", 25));
            Assert.True(iniR.ReadBoolean("Options", "Debug", false));
            Assert.Equal("de", iniR.ReadString("Options", "UI language", "en"));
            Assert.Single(File.ReadAllLines(strIni), l => l.StartsWith("Listen for outgoing mail on port="));
        }

        [Fact]
        public void MissingKeyGivesDefaultAndReadCreateStoresIt()
        {
            string strIni = Path.Combine(mstrDir, "PMailGat.ini");
            var ini = new IniReader(strIni);
            Assert.Equal("none", ini.ReadString("Options", "Missing", "none"));
            Assert.Equal(-1, ini.ReadInteger("Options", "Missing", -1));
            // Plain reads return their defaults without creating the file.
            Assert.False(File.Exists(strIni));

            // ReadCreateInteger returns the default and also writes it to the file.
            Assert.Equal(7, ini.ReadCreateInteger("Options", "Retries", 7));
            ini.Write("Options", "Retries", "not a number");
            // A stored value that is not a number falls back to the default passed, here 3, not
            // the 7 stored earlier.
            Assert.Equal(3, new IniReader(strIni).ReadInteger("Options", "Retries", 3));
            Assert.Equal("x;y", new IniReader(strIni).ReadCreateString("Outgoing mail", "List", "x;y"));
            Assert.Equal("x;y", new IniReader(strIni).ReadString("Outgoing mail", "List", ""));
        }
    }

    public class CInetMailTests
    {
        [Theory]
        [InlineData("john.doe@example.com", true)]
        [InlineData("<jane@mail.example.org>", true)]
        [InlineData("john doe@example.com", false)]
        [InlineData("john@", false)]
        [InlineData("@example.com", false)]
        [InlineData("john@@example.com", false)]
        public void ChecksSmtpAddresses(string strAddress, bool fValid)
        {
            // None of these is the empty reverse path, so fNull stays false.
            Assert.Equal(fValid, CInetMail.ValidSmtpAddr(strAddress, out bool fNull));
            Assert.False(fNull);
        }

        [Fact]
        public void EmptyReversePathIsFlaggedAndRefAddressIsNormalized()
        {
            // <> is rejected as an address but flagged as the empty reverse path through fNull.
            Assert.False(CInetMail.ValidSmtpAddr("<>", out bool fNull));
            Assert.True(fNull);
            string strAddr = " <a@example.com> ";
            Assert.True(CInetMail.ValidSmtpAddr(ref strAddr));
            Assert.Equal("a@example.com", strAddr);
        }

        [Theory]
        [InlineData("451 4.3.0 try again later", 451, true)]
        [InlineData("554 5.7.1 relay access denied", 554, false)]
        [InlineData("250-SIZE 1000\r\n250 OK", 250, false)]
        [InlineData("connection reset by peer", 0, false)]
        [InlineData("4510 no code", 0, false)]
        public void ReadsReplyCode(string strResponse, int intCode, bool fTemporary)
        {
            // A 4xx code counts as temporary; the multi-line reply gives 250; text without a
            // leading code, or with four digits such as 4510, gives 0.
            Assert.Equal(intCode, CInetMail.GetReplyCode(strResponse, out bool fTemp));
            Assert.Equal(fTemporary, fTemp);
        }
    }

    public class CUtilTests
    {
        [Fact]
        public void TokenSplitsAndLeavesRestEmptyWithoutDelimiter()
        {
            string strRest = "MAIL FROM:<a@b.c> SIZE=10";
            // Token returns the text before the first delimiter and leaves what follows it in
            // strRest.
            Assert.Equal("MAIL", CUtil.Token(ref strRest, " "));
            Assert.Equal("FROM:<a@b.c> SIZE=10", strRest);
            // TokenEx compares the delimiter with the given comparison, so " size=" finds "
            // SIZE=".
            Assert.Equal("FROM:<a@b.c>", CUtil.TokenEx(ref strRest, " size=", StringComparison.InvariantCultureIgnoreCase));
            Assert.Equal("10", strRest);
            // Without the delimiter the whole rest is returned and strRest becomes empty.
            Assert.Equal("10", CUtil.Token(ref strRest, ","));
            Assert.Equal(string.Empty, strRest);
        }
    }
}
