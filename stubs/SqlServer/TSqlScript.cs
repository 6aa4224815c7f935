// Stand-in for Microsoft SQL Server: splits a translated batch into statements and the T-SQL control flow
// the project uses (IF [NOT] EXISTS(…) / IF (@@ROWCOUNT = 0), BEGIN … END, ELSE), which SQLite lacks.
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace SqlServerStandIn
{
    internal abstract class TSqlNode { }

    internal sealed class TSqlStatement : TSqlNode
    {
        public string Sql;
        public bool IsQuery => TSqlTranslator.IsWord(Sql, 0, "SELECT") || TSqlTranslator.IsWord(Sql, 0, "WITH") || TSqlTranslator.IsWord(Sql, 0, "VALUES");
        public override string ToString() => Sql;
    }

    internal sealed class TSqlIf : TSqlNode
    {
        public string Condition;
        public List<TSqlNode> Then = new List<TSqlNode>();
        public List<TSqlNode> Else = new List<TSqlNode>();
    }

    internal sealed class TSqlWhile : TSqlNode
    {
        public string Condition;
        public List<TSqlNode> Body = new List<TSqlNode>();
    }

    internal static class TSqlScript
    {
        /// <summary>Parses a translated batch. Returns null when it holds no control flow (SQLite runs it as it is).</summary>
        public static List<TSqlNode> Parse(string translated)
        {
            var literals = new List<string>();
            var code = TSqlTranslator.Protect(translated, literals);
            int pos = 0;
            bool control = false;
            var nodes = ParseList(code, ref pos, false, literals, ref control);
            // statements joined without semicolons (015's "DELETE … DELETE …"), which SQLite cannot run as one text
            return control || (nodes.Count > 1 && code.IndexOf(';') < 0 && !nodes.OfType<TSqlStatement>().Any(n => TSqlTranslator.IsWord(n.Sql, 0, "WITH") || TSqlTranslator.IsWord(n.Sql, 0, "CREATE"))) ? nodes : null;
        }

        private static List<TSqlNode> ParseList(string code, ref int pos, bool inBlock, List<string> literals, ref bool control)
        {
            var nodes = new List<TSqlNode>();
            while (true)
            {
                SkipSeparators(code, ref pos);
                if (pos >= code.Length) return nodes;
                if (TSqlTranslator.IsWord(code, pos, "END") && inBlock) { pos += 3; return nodes; }
                if (TSqlTranslator.IsWord(code, pos, "ELSE")) return nodes;
                nodes.AddRange(ParseOne(code, ref pos, literals, ref control));
                if (!inBlock && nodes.Count > 0 && pos >= code.Length) return nodes;
            }
        }

        private static List<TSqlNode> ParseOne(string code, ref int pos, List<string> literals, ref bool control)
        {
            SkipSeparators(code, ref pos);
            if (TSqlTranslator.IsWord(code, pos, "BEGIN") && !IsTransaction(code, pos + 5))
            {
                control = true;
                pos += 5;
                return ParseList(code, ref pos, true, literals, ref control);
            }
            if (TSqlTranslator.IsWord(code, pos, "WHILE"))
            {
                control = true;
                pos += 5;
                int wstart = pos;
                int wend = Scan(code, pos, true);
                var loop = new TSqlWhile { Condition = TSqlTranslator.Restore(code.Substring(wstart, wend - wstart).Trim(), literals) };
                pos = wend;
                loop.Body = ParseOne(code, ref pos, literals, ref control);
                return new List<TSqlNode> { loop };
            }
            if (TSqlTranslator.IsWord(code, pos, "IF"))
            {
                control = true;
                pos += 2;
                int start = pos;
                int end = Scan(code, pos, true);
                var node = new TSqlIf { Condition = TSqlTranslator.Restore(code.Substring(start, end - start).Trim(), literals) };
                pos = end;
                node.Then = ParseOne(code, ref pos, literals, ref control);
                SkipSeparators(code, ref pos);
                if (TSqlTranslator.IsWord(code, pos, "ELSE"))
                {
                    pos += 4;
                    node.Else = ParseOne(code, ref pos, literals, ref control);
                }
                return new List<TSqlNode> { node };
            }
            int s = pos;
            int e = Scan(code, pos, false);
            pos = e;
            var sql = TSqlTranslator.Restore(code.Substring(s, e - s).Trim(), literals);
            if (TSqlTranslator.IsWord(sql, 0, "EXEC") || TSqlTranslator.IsWord(sql, 0, "EXECUTE") || TSqlTranslator.IsWord(sql, 0, "DECLARE")
                || TSqlTranslator.IsWord(sql, 0, "RETURN") || TSqlTranslator.IsWord(sql, 0, "PRINT") || Regex.IsMatch(sql, @"^(SET|SELECT)\s+@\w+\s*=", RegexOptions.IgnoreCase)
                || Regex.IsMatch(sql, @"^SET\s+(NOCOUNT|ANSI_NULLS|QUOTED_IDENTIFIER|XACT_ABORT|DATEFIRST|DATEFORMAT|ARITHABORT)\b", RegexOptions.IgnoreCase))
                control = true;
            return sql.Length == 0 ? new List<TSqlNode>() : new List<TSqlNode> { new TSqlStatement { Sql = sql } };
        }

        private static bool IsTransaction(string code, int i)
        {
            while (i < code.Length && char.IsWhiteSpace(code[i])) i++;
            return TSqlTranslator.IsWord(code, i, "TRAN") || TSqlTranslator.IsWord(code, i, "TRANSACTION");
        }

        private static readonly string[] ConditionEnd = { "BEGIN", "SELECT", "INSERT", "UPDATE", "DELETE", "SET", "EXEC", "EXECUTE", "RETURN", "PRINT", "IF", "DECLARE", "WITH" };

        /// <summary>End of a statement (semicolon, END, ELSE or IF at depth 0) or of an IF condition (first statement word at depth 0).</summary>
        private static int Scan(string code, int i, bool condition)
        {
            int start = i;
            int depth = 0, cases = 0;
            bool first = true;
            for (; i < code.Length; i++)
            {
                char c = code[i];
                if (c == '(') { depth++; continue; }
                if (c == ')') { depth--; continue; }
                if (depth > 0) continue;
                if (c == ';') return i;
                bool wordStart = i == 0 || !(char.IsLetterOrDigit(code[i - 1]) || code[i - 1] == '_' || code[i - 1] == '@' || code[i - 1] == '#');
                if (!wordStart || !char.IsLetter(c)) continue;
                if (TSqlTranslator.IsWord(code, i, "CASE")) { cases++; first = false; continue; }
                if (TSqlTranslator.IsWord(code, i, "END") && cases > 0) { cases--; continue; }
                if (condition && cases == 0)
                {
                    foreach (var w in ConditionEnd)
                        if (TSqlTranslator.IsWord(code, i, w)) return i;
                }
                else if (!first && cases == 0 && (TSqlTranslator.IsWord(code, i, "END") || TSqlTranslator.IsWord(code, i, "ELSE")
                                     || (TSqlTranslator.IsWord(code, i, "IF") && !AfterObjectWord(code, i)) || StartsNextStatement(code, start, i)))
                    return i;
                first = false;
            }
            return code.Length;
        }

        private static readonly string[] AlwaysStart = { "DECLARE", "WHILE", "RETURN", "PRINT", "EXEC", "EXECUTE", "BEGIN" };

        /// <summary>
        /// T-SQL needs no semicolons: a new statement starts with DECLARE, WHILE, …, with SET (not in UPDATE),
        /// SELECT (not in INSERT … SELECT, a CTE, a view or after UNION) or INSERT/UPDATE/DELETE (not in CREATE …).
        /// </summary>
        private static bool StartsNextStatement(string code, int start, int i)
        {
            foreach (var w in AlwaysStart)
                if (TSqlTranslator.IsWord(code, i, w)) return !(w == "BEGIN" && TSqlTranslator.IsWord(code, start, "CREATE"));
            bool Starts(string w) => TSqlTranslator.IsWord(code, start, w);
            if (TSqlTranslator.IsWord(code, i, "SET")) return !Starts("UPDATE") && !Starts("CREATE") && !Starts("ALTER");
            if (TSqlTranslator.IsWord(code, i, "SELECT"))
                return !Starts("INSERT") && !Starts("WITH") && !Starts("CREATE") && !Starts("ALTER") && !Starts("DECLARE") && !AfterSetOperator(code, i);
            if (TSqlTranslator.IsWord(code, i, "INSERT") || TSqlTranslator.IsWord(code, i, "UPDATE") || TSqlTranslator.IsWord(code, i, "DELETE"))
                return !Starts("CREATE") && !Starts("ALTER") && !PreviousWordIs(code, i, "ON") && !PreviousWordIs(code, i, "OF");
            return false;
        }

        private static bool AfterSetOperator(string code, int i) => PreviousWordIs(code, i, "UNION") || PreviousWordIs(code, i, "ALL") || PreviousWordIs(code, i, "EXCEPT") || PreviousWordIs(code, i, "INTERSECT");

        private static bool PreviousWordIs(string code, int i, string word)
        {
            int e = i - 1;
            while (e >= 0 && char.IsWhiteSpace(code[e])) e--;
            int b = e;
            while (b >= 0 && char.IsLetter(code[b])) b--;
            return string.Equals(code.Substring(b + 1, e - b), word, System.StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>IF in "CREATE TABLE IF NOT EXISTS" / "DROP TABLE IF EXISTS" is no T-SQL IF.</summary>
        private static bool AfterObjectWord(string code, int i)
        {
            int e = i - 1;
            while (e >= 0 && char.IsWhiteSpace(code[e])) e--;
            int b = e;
            while (b >= 0 && char.IsLetter(code[b])) b--;
            var word = code.Substring(b + 1, e - b).ToUpperInvariant();
            return word == "TABLE" || word == "INDEX" || word == "VIEW" || word == "TRIGGER";
        }

        private static void SkipSeparators(string code, ref int pos)
        {
            while (pos < code.Length && (char.IsWhiteSpace(code[pos]) || code[pos] == ';')) pos++;
        }
    }
}
