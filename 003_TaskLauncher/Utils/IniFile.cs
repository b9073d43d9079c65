using System;
using System.Collections.Generic;
using System.Text;

namespace Utils
{
    /// <summary>
    /// INI text held in memory: the jobs TaskLauncher receives and the results it sends back.
    /// Section and key names are case-insensitive; sections and keys keep their order.
    /// </summary>
    public class IniFile
    {
        private readonly List<KeyValuePair<string, List<KeyValuePair<string, string>>>> m_Sections =
            new List<KeyValuePair<string, List<KeyValuePair<string, string>>>>();

        /// <summary>
        /// Replaces the content with the given text. Blank lines and lines starting with ';' or '#'
        /// are skipped; every other line must be "[Section]" or "Key=Value" inside a section.
        /// False, and nothing kept, when the text isn't INI text (including text with no section).
        /// </summary>
        public bool LoadFromString(string text)
        {
            Clear();
            List<KeyValuePair<string, string>> section = null;
            foreach (string rawLine in (text ?? "").Split('\n'))
            {
                string line = rawLine.Trim();
                if (line.Length == 0 || line[0] == ';' || line[0] == '#')
                    continue;
                int eq = line.IndexOf('=');
                if (line[0] == '[' && line[line.Length - 1] == ']')
                    section = GetSection(line.Substring(1, line.Length - 2).Trim(), true);
                else if (section != null && eq > 0)
                    Set(section, line.Substring(0, eq).Trim(), line.Substring(eq + 1).Trim());
                else
                {
                    Clear();
                    return false;
                }
            }
            return m_Sections.Count > 0;
        }

        public string GetString(string section, string key, string defaultValue)
        {
            List<KeyValuePair<string, string>> keys = GetSection(section, false);
            int i = keys == null ? -1 : keys.FindIndex(kv => Same(kv.Key, key));
            return i < 0 ? defaultValue : keys[i].Value;
        }

        /// <summary>
        /// The default also when the value is not an integer.
        /// </summary>
        public int GetInt(string section, string key, int defaultValue)
        {
            return int.TryParse(GetString(section, key, null), out int value) ? value : defaultValue;
        }

        public void SetInt(string section, string key, int value)
        {
            Set(GetSection(section, true), key, value.ToString());
        }

        public void Clear()
        {
            m_Sections.Clear();
        }

        /// <summary>
        /// "[Section]" followed by its "Key=Value" lines, sections separated by an empty line.
        /// </summary>
        public override string ToString()
        {
            var sb = new StringBuilder();
            foreach (var section in m_Sections)
            {
                if (sb.Length > 0)
                    sb.Append("\r\n");
                sb.Append('[').Append(section.Key).Append("]\r\n");
                foreach (var kv in section.Value)
                    sb.Append(kv.Key).Append('=').Append(kv.Value).Append("\r\n");
            }
            return sb.ToString();
        }

        private static bool Same(string a, string b)
        {
            return string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
        }

        private List<KeyValuePair<string, string>> GetSection(string name, bool create)
        {
            int i = m_Sections.FindIndex(s => Same(s.Key, name));
            if (i >= 0)
                return m_Sections[i].Value;
            if (!create)
                return null;
            var keys = new List<KeyValuePair<string, string>>();
            m_Sections.Add(new KeyValuePair<string, List<KeyValuePair<string, string>>>(name, keys));
            return keys;
        }

        private static void Set(List<KeyValuePair<string, string>> keys, string key, string value)
        {
            int i = keys.FindIndex(kv => Same(kv.Key, key));
            if (i >= 0)
                keys[i] = new KeyValuePair<string, string>(keys[i].Key, value);
            else
                keys.Add(new KeyValuePair<string, string>(key, value));
        }
    }
}
