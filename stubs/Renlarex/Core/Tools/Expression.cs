// Stand-in for the Renlarex host type Renlarex.Core.Tools.Expression: the parts of a delimited string
// ("Lager;1;2;3"), counted from 1.
using System;

namespace Renlarex.Core.Tools
{
    public static class Expression
    {
        /// <summary>Part <paramref name="position"/> (from 1) of the text split at <paramref name="delimiter"/>; "" when there is none.</summary>
        public static string Parse(string expression, int position, string delimiter = ";")
        {
            if (string.IsNullOrEmpty(expression) || position < 1) return string.Empty;
            var parts = expression.Split(new[] { delimiter }, StringSplitOptions.None);
            return position <= parts.Length ? parts[position - 1] : string.Empty;
        }

        /// <summary>Item <paramref name="position"/> (from 1) of a list (the document types of Belegarten.BelegartenList, 019/173).</summary>
        public static string Parse(System.Collections.Generic.IEnumerable<string> items, int position) => Parse(string.Join(";", items), position);

        /// <summary>The value of parameter <paramref name="name"/> in a text "name:=value;name2:=value2"; <paramref name="defaultValue"/> when it is not there.</summary>
        public static string GetParameter(string expression, string name, string defaultValue = "")
        {
            if (string.IsNullOrEmpty(expression)) return defaultValue;
            foreach (var part in expression.Split(';'))
            {
                var i = part.IndexOf(":=", StringComparison.Ordinal);
                if (i > 0 && part.Substring(0, i).Trim() == name) return part.Substring(i + 2).Trim();
            }
            return defaultValue;
        }

        /// <summary>Sets parameter <paramref name="name"/> in a text "name:=value;…" (replaced where it stands, else appended).</summary>
        public static string SetParameter(string expression, string name, string value)
        {
            var parts = new System.Collections.Generic.List<string>(string.IsNullOrEmpty(expression) ? new string[0] : expression.Split(';'));
            var i = parts.FindIndex(p => p.IndexOf(":=", StringComparison.Ordinal) > 0 && p.Substring(0, p.IndexOf(":=", StringComparison.Ordinal)).Trim() == name);
            if (i >= 0) parts[i] = parts[i].Substring(0, parts[i].IndexOf(":=", StringComparison.Ordinal)) + ":=" + value;
            else parts.Add(name + ":=" + value);
            return string.Join(";", parts.FindAll(p => p.Length > 0));
        }

        /// <summary>The fields of one line split at <paramref name="separator"/>; a field enclosed in <paramref name="textSeparator"/>
        /// keeps separators inside it and loses the enclosing characters (a doubled one stands for itself).</summary>
        public static string[] Disassemble(string line, string separator, string textSeparator)
        {
            var fields = new System.Collections.Generic.List<string>();
            var field = new System.Text.StringBuilder();
            bool quoted = false;
            line = line ?? string.Empty;
            for (int i = 0; i < line.Length; i++)
            {
                if (!string.IsNullOrEmpty(textSeparator) && string.CompareOrdinal(line, i, textSeparator, 0, textSeparator.Length) == 0)
                {
                    if (quoted && string.CompareOrdinal(line, i + textSeparator.Length, textSeparator, 0, textSeparator.Length) == 0) { field.Append(textSeparator); i += 2 * textSeparator.Length - 1; }
                    else { quoted = !quoted; i += textSeparator.Length - 1; }
                }
                else if (!quoted && !string.IsNullOrEmpty(separator) && string.CompareOrdinal(line, i, separator, 0, separator.Length) == 0)
                {
                    fields.Add(field.ToString()); field.Clear(); i += separator.Length - 1;
                }
                else field.Append(line[i]);
            }
            fields.Add(field.ToString());
            return fields.ToArray();
        }

        /// <summary>The number of parts of the text split at <paramref name="delimiter"/> (0 for an empty text).</summary>
        public static short Count(string expression, string delimiter = ";")
            => (short)(string.IsNullOrEmpty(expression) ? 0 : expression.Split(new[] { delimiter }, StringSplitOptions.None).Length);
    }
}
