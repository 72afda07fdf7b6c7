/*
 * Keeps key=value settings under [section] headers in a text file and holds no state but the path,
 * so the file is read again in full on every call. ReadLines loads the lines, SectionIndex finds
 * the header and Find scans that section for the key. The typed reads parse ReadString's text and
 * give the default when the key is absent or cannot be parsed. Write either replaces the key's
 * line, adds it to its section or adds a new section, then writes the whole file back. The
 * ReadCreate methods write the default only when the key is missing, so defaults appear in the
 * file on first use.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace GenUtilC
{
    /// <summary>
    /// Reads and writes an .ini file ([section], key=value). Sections and keys ignore case.
    /// Every Write reaches the disk at once, because callers make a new reader for each use
    /// and never close it.
    /// </summary>
    public class IniReader
    {
        private readonly string mstrPath;

        public IniReader(string strIniFile)
        {
            mstrPath = strIniFile;
        }

        public string ReadString(string strSection, string strKey, string strDefault)
        {
            // Find gets a fresh copy of the file each time, so the value reflects writes made
            // through any other reader of the same path; a missing file, section or key gives null
            // and so strDefault.
            string strValue = Find(ReadLines(), strSection, strKey, out _);
            return strValue ?? strDefault;
        }

        public int ReadInteger(string strSection, string strKey, int intDefault)
        {
            string strValue = ReadString(strSection, strKey, null);
            // int.TryParse on null returns false, so a missing key and text such as "abc" or
            // "12.5" both give intDefault.
            return int.TryParse(strValue, out int intValue) ? intValue : intDefault;
        }

        public bool ReadBoolean(string strSection, string strKey, bool fDefault)
        {
            string strValue = ReadString(strSection, strKey, null);
            if (strValue == null) return fDefault;
            // Example: "Yes" lowercases to "yes" and gives true; "2" matches no case, parses, and
            // gives true; "maybe" gives fDefault.
            switch (strValue.ToLowerInvariant())
            {
                case "1": case "true": case "yes": case "on": return true;
                case "0": case "false": case "no": case "off": return false;
            }
            return int.TryParse(strValue, out int intValue) ? intValue != 0 : fDefault;
        }

        /// <summary>Like ReadString; a missing key is written with the default.</summary>
        public string ReadCreateString(string strSection, string strKey, string strDefault)
        {
            string strValue = ReadString(strSection, strKey, null);
            if (strValue != null) return strValue;
            Write(strSection, strKey, strDefault);
            return strDefault;
        }

        public int ReadCreateInteger(string strSection, string strKey, int intDefault)
        {
            // The write happens only when the key is absent; if it exists with text that does not
            // parse, it is left as is and intDefault is returned, and a failed write also ends in
            // intDefault.
            if (ReadString(strSection, strKey, null) == null) Write(strSection, strKey, intDefault);
            return ReadInteger(strSection, strKey, intDefault);
        }

        public bool ReadCreateBoolean(string strSection, string strKey, bool fDefault)
        {
            if (ReadString(strSection, strKey, null) == null) Write(strSection, strKey, fDefault);
            return ReadBoolean(strSection, strKey, fDefault);
        }

        public bool Write(string strSection, string strKey, int intValue)
        {
            return Write(strSection, strKey, intValue.ToString());
        }

        /// <summary>Booleans are stored as 1 and 0.</summary>
        public bool Write(string strSection, string strKey, bool fValue)
        {
            return Write(strSection, strKey, fValue ? "1" : "0");
        }

        /// <summary>Sets the key (creating section and key as needed); false when the file cannot be written.</summary>
        public bool Write(string strSection, string strKey, string strValue)
        {
            try
            {
                List<string> lines = ReadLines();
                // A null value is stored as "key=", which reads back as "" rather than null, so
                // ReadString then returns "" instead of its default.
                string strLine = strKey + "=" + (strValue ?? string.Empty);
                // Only the index is used here: the line of the first matching key in the first
                // matching section, or -1.
                Find(lines, strSection, strKey, out int intIndex);
                if (intIndex >= 0)
                {
                    lines[intIndex] = strLine;
                }
                else
                {
                    int intSection = SectionIndex(lines, strSection);
                    if (intSection < 0)
                    {
                        // Puts one blank line between the last section and the new one; ReadLines
                        // has already dropped trailing blank lines, so blank lines do not pile up.
                        if (lines.Count > 0 && lines[lines.Count - 1].Trim().Length > 0) lines.Add(string.Empty);
                        lines.Add("[" + strSection + "]");
                        lines.Add(strLine);
                    }
                    else
                    {
                        // after the last non-empty line of the section
                        int intInsert = intSection + 1;
                        // Example: header at 0, then "a=1", "", "[next]": "a=1" sets intInsert to
                        // 2 and the blank line is skipped, so the key goes in at 2, before the
                        // blank line that separates the next section.
                        for (int i = intSection + 1; i < lines.Count && !IsSection(lines[i]); i++)
                            if (lines[i].Trim().Length > 0) intInsert = i + 1;
                        lines.Insert(intInsert, strLine);
                    }
                }
                // GetFullPath lets a bare file name resolve against the current directory, so
                // GetDirectoryName returns a folder that can be checked and created.
                string strDir = Path.GetDirectoryName(Path.GetFullPath(mstrPath));
                if (!Directory.Exists(strDir)) Directory.CreateDirectory(strDir);
                // Lines are joined with CRLF whatever endings the file had before, and a final
                // CRLF is added.
                File.WriteAllText(mstrPath, string.Join("\r\n", lines) + "\r\n", new UTF8Encoding(false));
                return true;
            }
            catch (Exception)
            {
                // Any exception, including a bad path or a denied write, is reported only as
                // false.
                return false;
            }
        }

        private List<string> ReadLines()
        {
            try
            {
                if (!File.Exists(mstrPath)) return new List<string>();
                var lines = new List<string>(File.ReadAllLines(mstrPath, Encoding.UTF8));
                while (lines.Count > 0 && lines[lines.Count - 1].Trim().Length == 0) lines.RemoveAt(lines.Count - 1);
                return lines;
            }
            catch (IOException)
            {
                // Only IOException is turned into an empty file here; other exceptions go on to
                // the caller, so Write turns them into false while the read methods pass them on.
                return new List<string>();
            }
        }

        private static bool IsSection(string strLine)
        {
            string s = strLine.Trim();
            return s.StartsWith("[") && s.EndsWith("]");
        }

        private static int SectionIndex(List<string> lines, string strSection)
        {
            for (int i = 0; i < lines.Count; i++)
            {
                string s = lines[i].Trim();
                // The name inside the brackets is trimmed and compared ignoring case, so "[ Main
                // ]" matches "main"; the first matching header wins.
                if (IsSection(s) && string.Equals(s.Substring(1, s.Length - 2).Trim(), strSection, StringComparison.OrdinalIgnoreCase))
                    return i;
            }
            return -1;
        }

        /// <summary>Value of the key (quotes around it removed), or null; intIndex is its line or -1.</summary>
        private static string Find(List<string> lines, string strSection, string strKey, out int intIndex)
        {
            intIndex = -1;
            int intSection = SectionIndex(lines, strSection);
            if (intSection < 0) return null;
            for (int i = intSection + 1; i < lines.Count && !IsSection(lines[i]); i++)
            {
                string s = lines[i];
                int intEq = s.IndexOf('=');
                // intEq <= 0 skips lines without '=' and lines that start with '='; lines starting
                // with ';' are comments even when they contain '='.
                if (intEq <= 0 || s.TrimStart().StartsWith(";")) continue;
                if (!string.Equals(s.Substring(0, intEq).Trim(), strKey, StringComparison.OrdinalIgnoreCase)) continue;
                intIndex = i;
                string strValue = s.Substring(intEq + 1).Trim();
                // Example: a line name = "a b" gives a b; a lone " is kept as is, since at least
                // two characters are needed to strip quotes.
                if (strValue.Length >= 2 && strValue[0] == '"' && strValue[strValue.Length - 1] == '"')
                    strValue = strValue.Substring(1, strValue.Length - 2);
                return strValue;
            }
            return null;
        }
    }
}
