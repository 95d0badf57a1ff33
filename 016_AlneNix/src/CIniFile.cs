/*
 * Reads and updates single values in an INI file without keeping any state but its path. Every
 * call reads the whole file again through ReadLines, and Find locates the key or the place to
 * insert it. The typed readers parse ReadString's text and fall back to the caller's default.
 * WriteInt32 replaces, inserts or appends a line and then rewrites the whole file.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace AlneNix
{
    /// <summary>
    /// A Windows-style INI file: [Section] lines, then Key=Value lines; section and key names
    /// match without regard to case.
    /// </summary>
    public class CIniFile
    {
        private readonly string _file;

        public CIniFile(string file)
        {
            _file = file;
        }

        private List<string> ReadLines()
        {
            // A missing file reads as empty, so reads return their defaults and the first write
            // creates the file.
            return File.Exists(_file) ? new List<string>(File.ReadAllLines(_file)) : new List<string>();
        }

        private static bool IsSection(string line, out string name)
        {
            line = line.Trim();
            // For example, "[ Net ]" yields "Net", while a line not wrapped in brackets yields
            // null.
            name = (line.StartsWith("[") && line.EndsWith("]")) ? line.Substring(1, line.Length - 2).Trim() : null;
            return name != null;
        }

        /// <summary>
        /// Finds the line of key in section: returns its index, or -1 with end set to the line
        /// after the section (-1 when there is no such section).
        /// </summary>
        private static int Find(List<string> lines, string section, string key, out int end)
        {
            bool inSection = false;
            end = -1;
            for (int i = 0; i < lines.Count; i++)
            {
                string name;
                if (IsSection(lines[i], out name))
                {
                    // When a section is repeated, each matching header re-enters it. The first
                    // matching key wins, and end points into the last such section.
                    inSection = string.Equals(name, section, StringComparison.OrdinalIgnoreCase);
                    if (inSection) end = i + 1;
                    continue;
                }
                if (!inSection) continue;
                // end follows the last non-blank line, so inserted keys go before any trailing
                // blank lines.
                if (lines[i].Trim().Length > 0) end = i + 1;
                int eq = lines[i].IndexOf('=');
                // Requiring eq > 0 skips lines that start with '='. Keys are compared trimmed and
                // without regard to case.
                if (eq > 0 && string.Equals(lines[i].Substring(0, eq).Trim(), key, StringComparison.OrdinalIgnoreCase))
                    return i;
            }
            return -1;
        }

        public string ReadString(string section, string key, string def)
        {
            List<string> lines = ReadLines();
            int end;
            int i = Find(lines, section, key, out end);
            // The value is everything after the first '=', trimmed, so "Port = 80" gives "80".
            return i < 0 ? def : lines[i].Substring(lines[i].IndexOf('=') + 1).Trim();
        }

        public int ReadInt32(string section, string key, int def)
        {
            int value;
            // A missing key reads as "", which fails to parse and returns def.
            return int.TryParse(ReadString(section, key, ""), out value) ? value : def;
        }

        /// <summary>
        /// Takes True/False or a number (non-zero is true).
        /// </summary>
        public bool ReadBool(string section, string key, bool def)
        {
            string s = ReadString(section, key, "");
            bool b;
            int n;
            if (bool.TryParse(s, out b)) return b;
            // Text such as "yes" is neither a bool nor a number, so it returns def.
            return int.TryParse(s, out n) ? n != 0 : def;
        }

        public void WriteInt32(string section, string key, int value)
        {
            List<string> lines = ReadLines();
            int end;
            int i = Find(lines, section, key, out end);
            // The key is written exactly as passed, with no spaces around '='.
            string line = key + "=" + value.ToString();
            if (i >= 0) lines[i] = line;
            else if (end >= 0) lines.Insert(end, line);
            else { lines.Add("[" + section + "]"); lines.Add(line); }
            File.WriteAllLines(_file, lines.ToArray());
        }
    }
}
