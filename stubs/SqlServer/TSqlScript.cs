// Stand-in for Microsoft SQL Server: splits a translated batch into statements and the T-SQL control flow
// the project uses (IF [NOT] EXISTS(…) / IF (@@ROWCOUNT = 0), BEGIN … END, ELSE), which SQLite lacks.
using System.Collections.Generic;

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
            return control ? nodes : null;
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
                if (condition)
                {
                    foreach (var w in ConditionEnd)
                        if (TSqlTranslator.IsWord(code, i, w)) return i;
                }
                else if (!first && (TSqlTranslator.IsWord(code, i, "END") || TSqlTranslator.IsWord(code, i, "ELSE") || TSqlTranslator.IsWord(code, i, "IF")))
                    return i;
                first = false;
            }
            return code.Length;
        }

        private static void SkipSeparators(string code, ref int pos)
        {
            while (pos < code.Length && (char.IsWhiteSpace(code[pos]) || code[pos] == ';')) pos++;
        }
    }
}
