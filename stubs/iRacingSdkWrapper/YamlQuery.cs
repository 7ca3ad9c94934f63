// Stand-in for the iRacing SDK wrapper (iRacingSdkWrapper.dll), which no package registry serves.
// YamlQuery: a path into the session YAML. query["Key"] steps into a mapping; query["Key", value] picks, in the
// list reached so far, the entry whose Key equals value. Value/GetValue read the text at the end of the path.
namespace iRacingSdkWrapper
{
    public class YamlQuery
    {
        private readonly string _yaml;
        private readonly List<KeyValuePair<string, string>> _path;

        internal YamlQuery(string yaml, List<KeyValuePair<string, string>> path)
        {
            _yaml = yaml;
            _path = path;
        }

        public YamlQuery this[string key] => new YamlQuery(_yaml, new List<KeyValuePair<string, string>>(_path) { new KeyValuePair<string, string>(key, null) });

        public YamlQuery this[string key, object value] => new YamlQuery(_yaml, new List<KeyValuePair<string, string>>(_path) { new KeyValuePair<string, string>(key, Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture)) });

        public string Value => GetValue(null);

        public string GetValue(string defaultValue)
        {
            var lines = _yaml.Replace("\r", "").Split('\n');
            int start = 0, end = lines.Length, indent = -1;
            for (int p = 0; p < _path.Count; p++)
            {
                var step = _path[p];
                if (step.Value == null)
                {
                    int found = FindKey(lines, start, end, indent, step.Key, out int keyIndent);
                    if (found < 0) return defaultValue;
                    string text = ValueOf(lines[found]);
                    if (p == _path.Count - 1) return text.Length > 0 ? text : defaultValue;
                    start = found + 1;
                    end = BlockEnd(lines, start, keyIndent);
                    indent = keyIndent;
                }
                else
                {
                    // List entries start with "- "; find the one holding Key: value.
                    bool matched = false;
                    for (int i = start; i < end && !matched; i++)
                    {
                        string trimmed = lines[i].TrimStart();
                        if (!trimmed.StartsWith("- ")) continue;
                        int entryIndent = lines[i].Length - trimmed.Length;
                        int entryEnd = i + 1;
                        while (entryEnd < end && (lines[entryEnd].Trim().Length == 0 || Indent(lines[entryEnd]) > entryIndent)) entryEnd++;
                        string first = trimmed.Substring(2);
                        int k = KeyMatches(first, step.Key) ? i : FindKey(lines, i + 1, entryEnd, entryIndent, step.Key, out _);
                        if (k >= 0 && ValueOf(k == i ? first : lines[k]) == step.Value)
                        {
                            matched = true;
                            start = i;
                            end = entryEnd;
                            indent = entryIndent;
                            lines[i] = new string(' ', entryIndent + 2) + first;
                        }
                    }
                    if (!matched) return defaultValue;
                }
            }
            return defaultValue;
        }

        private static int Indent(string line) => line.Length - line.TrimStart().Length;

        private static bool KeyMatches(string text, string key) => text.StartsWith(key + ":");

        private static string ValueOf(string line)
        {
            string text = line.Trim();
            if (text.StartsWith("- ")) text = text.Substring(2);
            int colon = text.IndexOf(':');
            text = colon < 0 ? "" : text.Substring(colon + 1).Trim();
            return text.Length >= 2 && text[0] == '"' && text[text.Length - 1] == '"' ? text.Substring(1, text.Length - 2) : text;
        }

        private static int FindKey(string[] lines, int start, int end, int parentIndent, string key, out int keyIndent)
        {
            for (int i = start; i < end; i++)
            {
                string trimmed = lines[i].TrimStart();
                if (trimmed.Length == 0 || Indent(lines[i]) <= parentIndent) continue;
                if (KeyMatches(trimmed, key))
                {
                    keyIndent = Indent(lines[i]);
                    return i;
                }
            }
            keyIndent = -1;
            return -1;
        }

        private static int BlockEnd(string[] lines, int start, int keyIndent)
        {
            int i = start;
            while (i < lines.Length && (lines[i].Trim().Length == 0 || Indent(lines[i]) > keyIndent || (Indent(lines[i]) == keyIndent && lines[i].TrimStart().StartsWith("- ")))) i++;
            return i;
        }
    }
}
