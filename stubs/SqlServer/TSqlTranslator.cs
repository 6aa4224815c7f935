// Stand-in for Microsoft SQL Server: translates the T-SQL the project sends into SQLite's dialect.
// Only the constructs the project's statements use are handled (see README, "SQL Server stand-in").
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace SqlServerStandIn
{
    public static class TSqlTranslator
    {
        private const char Mark = '\u0001';
        private const RegexOptions Opt = RegexOptions.IgnoreCase | RegexOptions.CultureInvariant;

        private const string Hint = @"(?:NOLOCK|READUNCOMMITTED|READCOMMITTED|UPDLOCK|ROWLOCK|HOLDLOCK|READPAST|TABLOCKX?|XLOCK|PAGLOCK|NOWAIT|REPEATABLEREAD|SERIALIZABLE|FASTFIRSTROW)";
        private static readonly Regex TableHints = new Regex(@"\bWITH\s*\(\s*" + Hint + @"(?:\s*,\s*" + Hint + @")*\s*\)", Opt);
        private static readonly Regex BareNoLock = new Regex(@"\(\s*NOLOCK\s*\)", Opt);
        // query hints at the end of a statement (OPTION (MAXRECURSION n), OPTION (RECOMPILE)): SQLite has no limit to set
        private static readonly Regex QueryHint = new Regex(@"\bOPTION\s*\(\s*(?:MAXRECURSION\s+\d+|RECOMPILE)\s*\)", Opt);
        private static readonly Regex Dbo = new Regex(@"(?<![\w\]])(?:\[dbo\]|dbo)\.", Opt);
        private static readonly Regex Top = new Regex(@"\bSELECT(\s+DISTINCT)?\s+TOP\s*(?:\(\s*([^)]+?)\s*\)|(\d+|@\w+))", Opt);
        private static readonly Regex ScopeIdentity = new Regex(@"\bSCOPE_IDENTITY\s*\(\s*\)|@@IDENTITY\b", Opt);
        private static readonly Regex RowCount = new Regex(@"@@ROWCOUNT\b", Opt);
        private static readonly Regex DatePartFunc = new Regex(@"\b(DATEADD|DATEDIFF|DATEPART|DATENAME)\s*\(\s*(\w+)\s*,", Opt);
        private static readonly Regex ConcatAfterLiteral = new Regex(Mark + @"(\d+)" + Mark + @"\s*\+", Opt);
        private static readonly Regex ConcatBeforeLiteral = new Regex(@"\+\s*" + Mark + @"(\d+)" + Mark, Opt);
        private static readonly Regex OffsetFetch = new Regex(@"\bOFFSET\s+(.+?)\s+ROWS?\s+FETCH\s+(?:NEXT|FIRST)\s+(.+?)\s+ROWS?\s+ONLY\b", Opt);
        private static readonly Regex Max = new Regex(@"\(\s*MAX\s*\)", Opt);
        private static readonly Regex RowVersion = new Regex(@"(?<=[\]\w]\s+)(?:ROWVERSION|TIMESTAMP)\b(?:\s+NOT\s+NULL)?", Opt);
        private static readonly Regex Dbts = new Regex(@"@@DBTS\b", Opt);
        private static readonly Regex ConvertCall = new Regex(@"\bCONVERT\s*\(", Opt);
        private static readonly Regex CastCall = new Regex(@"\bCAST\s*\(", Opt);
        private static readonly Regex MaxTextType = new Regex(@"^\s*n?varchar\s*\(\s*max\s*\)\s*$", Opt);
        private static readonly Regex MoneyType = new Regex(@"^\s*(?:SMALL)?MONEY\b", Opt);
        private static readonly Regex DecimalType = new Regex(@"^\s*(?:DECIMAL|NUMERIC|FLOAT|REAL|MONEY|SMALLMONEY)\b", Opt);
        private static readonly Regex DateType = new Regex(@"^\s*(?:SMALL)?DATE(?:TIME2?)?(?:\s*\(\s*\d+\s*\))?\s*$", Opt);
        private static readonly Regex SysParameters = new Regex(@"\bsys\.parameters\b", Opt);
        private static readonly Regex SysObjects = new Regex(@"\bsys\.objects\b", Opt);
        // the older name of the same catalog (FROM sysobjects WHERE sysobjects.name = …): a table reference, not a column qualifier
        private static readonly Regex SysObjectsOld = new Regex(@"\bsysobjects\b(?!\s*\.)", Opt);
        private static readonly Regex SysColumns = new Regex(@"\bsyscolumns\b(?!\s*\.)", Opt); // its columns: id (the table's, as sysobjects.id), name
        private static readonly Regex InfoSchemaColumns = new Regex(@"\bINFORMATION_SCHEMA\.COLUMNS\b", Opt);
        private static readonly Regex IsNull = new Regex(@"\bISNULL\s*\(", Opt);
        // a parameter plus/minus a whole number (@liefertermin - 1): days when the parameter is a date (SQLite would subtract from the text)
        // batch variables (DECLARE, SET @v =, SELECT @v =) keep T-SQL's arithmetic: the batch runs them itself
        private static readonly Regex VariableStatement = new Regex(@"\bDECLARE\b|\bSET\s+@\w+\s*=|\bSELECT\s+@\w+\s*=", Opt);
        private static readonly Regex ParamPlusNumber = new Regex(@"(?<![*/%]\s*)(?<![\w.@])(@\w+)\s*([-+])\s*(\d+)\b(?!\s*[*/%.(])", Opt);
        // datetime minus days as the last argument of DATEDIFF: DATEDIFF(WEEK, 0, MIN(d)-1) (SQLite would subtract from the text)
        private static readonly Regex DateDiffMinusDays = new Regex(@"(\bDATEDIFF\s*\(\s*\w+\s*,\s*[^,()]+,\s*)((?:MIN|MAX)\s*\(\s*[\w.\[\]]+\s*\)|[\w.\[\]]+)\s*-\s*(\d+)(?=\s*\))", Opt);
        private static readonly Regex Truncate = new Regex(@"\bTRUNCATE\s+TABLE\b", Opt);
        private static readonly Regex DeleteWithoutFrom = new Regex(@"(^|;)(\s*)DELETE\s+(?!FROM\b)(\[?\w+\]?)(?=\s+WHERE\b|\s*;|\s*$)", Opt);
        private static readonly Regex CreateTable = new Regex(@"^\s*CREATE\s+TABLE\b", Opt);
        private static readonly Regex AlterTable = new Regex(@"^\s*ALTER\s+TABLE\b", Opt); // ALTER TABLE … ADD c varchar(max)
        private static readonly Regex Identity = new Regex(@"\b(?:BIG|SMALL)?INT\s+IDENTITY\s*(?:\(\s*\d+\s*,\s*\d+\s*\))?(?:\s+NOT\s+NULL)?(\s+PRIMARY\s+KEY)?(?:\s+(?:NON)?CLUSTERED)?", Opt);
        private static readonly Regex CharType = new Regex(@"(?<!\[)\b(N?VARCHAR|N?CHAR|N?TEXT)\b(?!\])(\s*\(\s*(?:\d+|MAX)\s*\))?", Opt); // not a [bracketed] column name such as [Text]
        private static readonly Regex AddCharType = new Regex(@"(?<=\bADD\s+\[?\w+\]?\s+)N?(?:VARCHAR|CHAR|TEXT)\b(?:\s*\(\s*\d+\s*\))?", Opt); // ALTER TABLE t ADD c varchar(n)
        // a text function's result compares as its text argument, by the default collation (lower(Kartennummer) IN (…))
        private static readonly Regex TextFunction = new Regex(@"\b(?:LOWER|UPPER|LTRIM|RTRIM|TRIM|REPLACE|SUBSTRING|TSQL_LEFT|TSQL_RIGHT|IFNULL|COALESCE)\s*\(", Opt);
        private static readonly Regex CreateIndex = new Regex(@"^\s*CREATE\s+(?:UNIQUE\s+)?(?:(?:NON)?CLUSTERED\s+)?INDEX\b", Opt);
        private static readonly Regex Clustered = new Regex(@"\b(?:NON)?CLUSTERED\b", Opt);
        private static readonly Regex OnPrimary = new Regex(@"\b(?:ON|TEXTIMAGE_ON)\s+\[?PRIMARY\]?", Opt);
        private static readonly Regex LeftRightCall = new Regex(@"\b(LEFT|RIGHT)\s*\(", Opt);
        private static readonly Regex FormatCall = new Regex(@"\bFORMAT\s*\(", Opt);
        private static readonly Regex DateDiffCall = new Regex(@"\bDATEDIFF\s*\(", Opt);
        // a number glued to the keyword after it (SET x = -1WHERE …): T-SQL ends the number at the letter, SQLite does not
        private static readonly Regex GluedNumber = new Regex(@"(?<![\w.@$#\[" + Mark + @"])(\d+)(?=[A-Za-z_])(?![eE][+-]?\d|[xX])", Opt);
        // INSERT … OUTPUT inserted.c [AS a], … VALUES (…) / SELECT …: SQLite returns the new row's columns after RETURNING
        private static readonly Regex InsertOutput = new Regex(@"^(\s*INSERT\s+INTO\s+.+?)\s+OUTPUT\s+(inserted\.[\w\[\]]+(?:\s+AS\s+\w+)?(?:\s*,\s*inserted\.[\w\[\]]+(?:\s+AS\s+\w+)?)*)\s+((?:VALUES|SELECT)\b.*?)\s*$", Opt | RegexOptions.Singleline);
        // a column, an aggregate or ISNULL of a column divided by another: SQL Server divides decimal columns exactly, SQLite keeps
        // integer-valued decimals integers (MIN(Menge) / MIN(MengeBasis) = 30 / 48 = 0, ISNULL(MengeMA, 0) / MengeFM = 6 / 40 = 0)
        private static readonly Regex RightColumnOperand = new Regex(@"^\s*(?:(?:MIN|MAX|SUM|AVG|IFNULL)\s*\(|[A-Za-z_]\w*\.\[?\w+\]?|(?!(?:CASE|NULL)\b)\[?[A-Za-z_]\w*\]?(?![\w.]|\s*\())", Opt);
        private static readonly Regex LeftAggregate = new Regex(@"\b(?:MIN|MAX|SUM|AVG|IFNULL)\s*$", Opt);
        private static readonly Regex LeftColumn = new Regex(@"(?<![@\w.\]])(?!END\b)(?:[A-Za-z_]\w*\.)?\[?[A-Za-z_]\w*\]?\s*$", Opt);
        private static readonly Regex TextAlias = new Regex(@"\bAS\s*(?:""text\(\)""|\[text\(\)\])\s*$", Opt);
        private static readonly Regex ForXmlPath = new Regex(@"\bFOR\s+XML\s+PATH\s*\(\s*" + Mark + @"\d+" + Mark + @"\s*\)", Opt);
        private static readonly Regex SelectWord = new Regex(@"\bSELECT\b", Opt);
        private static readonly Regex SelectItemAlias = new Regex(@"^(\s*(?:DISTINCT\s+)?)(\[?[A-Za-z_]\w*\]?)\s*=(?![=<>])\s*(.+?)\s*$", Opt | RegexOptions.Singleline);
        // a bare column [t.]Col: SQL Server names the result as the select list writes it, SQLite as the table declares it
        private static readonly Regex SelectItemColumn = new Regex(@"^\s*(?:DISTINCT\s+)?(?:\[?[A-Za-z_]\w*\]?\.)?\[?([A-Za-z_]\w*)\]?\s*$", Opt);
        // a binary constant 0x89AB… (a picture in a seed): SQLite's blob literal X'89AB…'
        private static readonly Regex BinaryLiteral = new Regex(@"(?<![\w.@$#])0x([0-9A-Fa-f]+)\b", Opt);
        // the XML split idiom that normalises a dotted path ("0.0001.0002" -> "0.1.2": each part TRY_CONVERT to int, joined again):
        // STUFF((SELECT '.' + CONVERT(varchar(n), TRY_CONVERT(int, T.N.value('.', …))) FROM (SELECT CAST('<x><i>' + REPLACE(col, '.',
        // '</i><i>') + '</i></x>' AS xml) AS X) AS A CROSS APPLY A.X.nodes('/x/i') AS T(N) FOR XML PATH(''), TYPE).value('.', …), 1, 1, '')
        private static readonly Regex XmlSplitPath = new Regex((@"\bSTUFF\s*\(\s*\(\s*SELECT\s+(?<join>§)\s*\+\s*CONVERT\s*\(\s*N?VARCHAR\s*\(\s*\d+\s*\)\s*,\s*TRY_CONVERT\s*\(\s*INT\s*,"
            + @"\s*\w+\.\w+\.value\s*\(\s*§\s*,\s*§\s*\)\s*\)\s*\)\s*FROM\s*\(\s*SELECT\s+CAST\s*\(\s*§\s*\+\s*REPLACE\s*\(\s*(?<col>[\w.\[\]]+)\s*,\s*(?<split>§)\s*,\s*§\s*\)"
            + @"\s*\+\s*§\s+AS\s+XML\s*\)\s*AS\s+\w+\s*\)\s*AS\s+\w+\s+CROSS\s+APPLY\s+\w+\.\w+\.nodes\s*\(\s*§\s*\)\s*AS\s+\w+\s*\(\s*\w+\s*\)\s*FOR\s+XML\s+PATH\s*\(\s*§\s*\)"
            + @"\s*,\s*TYPE\s*\)\s*\.\s*value\s*\(\s*§\s*,\s*§\s*\)\s*,\s*1\s*,\s*1\s*,\s*§\s*\)").Replace("§", Mark + @"\d+" + Mark), Opt);
        // GETDATE() is read once per statement (SQL Server): each call of a statement gets the same time, put in as a literal
        private static readonly Regex GetDate = new Regex(@"\bGETDATE\s*\(\s*\)", Opt);
        private static readonly Regex Definition = new Regex(@"^\s*(?:CREATE|ALTER)\b", Opt);
        // the database's roles and their members (056 UserData): tables of the stand-in that a seed fills
        private static readonly Regex SysRoles = new Regex(@"\bsys\.(database_principals|database_role_members)\b", Opt);
        private static readonly Regex ColumnPlusDays = new Regex(@"^\s*([A-Za-z_\[][\w\.\[\]]*)\s*([-+])\s*(\d+)\s*$", Opt);

        /// <summary>Translates one T-SQL batch (one or more statements) into SQLite SQL.</summary>
        public static string Translate(string sql)
        {
            if (string.IsNullOrEmpty(sql)) return sql;
            var literals = new List<string>();
            var code = Protect(sql, literals);
            for (int i = 0; i < literals.Count; i++) literals[i] = CanonicalDate(literals[i]);

            if (!Definition.IsMatch(code) && GetDate.IsMatch(code))
            {
                literals.Add("'" + SqlServerFunctions.Format(DateTime.Now) + "'");
                code = GetDate.Replace(code, Mark + (literals.Count - 1).ToString(System.Globalization.CultureInfo.InvariantCulture) + Mark);
            }
            code = SysRoles.Replace(code, "__$1");
            code = XmlSplitPath.Replace(code, m => "TSQL_INTPATH(" + m.Groups["col"].Value + ", " + m.Groups["split"].Value + ", " + m.Groups["join"].Value + ")");
            code = BinaryLiteral.Replace(code, m => "X'" + (m.Groups[1].Value.Length % 2 == 1 ? "0" : "") + m.Groups[1].Value + "'");
            code = GluedNumber.Replace(code, "$1 ");
            code = string.Join(";", code.Split(';').Select(st => InsertOutput.Replace(st, m => m.Groups[1].Value + " " + m.Groups[3].Value + " RETURNING " + Regex.Replace(m.Groups[2].Value, @"\binserted\.", "", Opt))));
            code = TableHints.Replace(code, "");
            code = BareNoLock.Replace(code, "");
            code = QueryHint.Replace(code, "");
            code = Dbo.Replace(code, "");
            code = ScopeIdentity.Replace(code, "last_insert_rowid()");
            code = RowCount.Replace(code, "changes()");
            code = DateDiffMinusDays.Replace(code, "$1DATEADD(day, -$3, $2)");
            code = DatePartFunc.Replace(code, m => m.Groups[1].Value + "('" + m.Groups[2].Value.ToLowerInvariant() + "',");
            code = ConcatAfterLiteral.Replace(code, m => Mark + m.Groups[1].Value + Mark + " ||");
            code = ConcatBeforeLiteral.Replace(code, m => "|| " + Mark + m.Groups[1].Value + Mark);
            code = Truncate.Replace(code, "DELETE FROM");
            code = DeleteWithoutFrom.Replace(code, "$1$2DELETE FROM $3");
            code = IsNull.Replace(code, "IFNULL(");
            code = SysParameters.Replace(code, "__procedure_parameters");
            code = SysObjects.Replace(code, "(SELECT name, type FROM sqlite_master)");
            code = SysObjectsOld.Replace(code, "(SELECT rowid AS id, name, type FROM sqlite_master) AS sysobjects");
            code = SysColumns.Replace(code, "(SELECT m.rowid AS id, p.name AS name FROM sqlite_master m, pragma_table_info(m.name) p WHERE m.type IN ('table', 'view')) AS syscolumns");
            code = InfoSchemaColumns.Replace(code, "(SELECT 'main' AS TABLE_CATALOG, m.name COLLATE NOCASE AS TABLE_NAME, p.name COLLATE NOCASE AS COLUMN_NAME FROM sqlite_master m, pragma_table_info(m.name) p WHERE m.type IN ('table', 'view'))");
            code = LeftRightCall.Replace(code, m => "TSQL_" + m.Groups[1].Value.ToUpperInvariant() + "(");
            code = FormatCall.Replace(code, "TSQL_FORMAT(");
            code = OffsetFetch.Replace(code, "LIMIT $2 OFFSET $1");
            code = Dbts.Replace(code, "(SELECT DBTS_BLOB(v) FROM __dbts)");
            if (!VariableStatement.IsMatch(code)) code = ParamPlusNumber.Replace(code, "TSQL_ADD($1, $2$3)");
            code = RewriteDateDiffDays(code);
            code = RewriteConvert(code);
            code = RewriteCast(code);
            code = RewriteOuterApply(code);
            code = MoveTop(code);
            code = RewriteForXmlPath(code);
            code = RewriteSelectAliases(code);
            code = RewriteCrossApplyValues(code); // after the aliases: a bare s.name keeps its name
            code = RewriteDecimalDivision(code);
            code = string.Join(";", code.Split(';').Select(RewriteUpdateFrom)); // each statement of a batch
            code = string.Join(";", code.Split(';').Select(RewriteDeleteFrom));
            if (AlterTable.IsMatch(code)) code = AddCharType.Replace(Max.Replace(code, ""), m => m.Value + " COLLATE NOCASE");
            else if (!CreateTable.IsMatch(code) && !CreateIndex.IsMatch(code)) code = TextCollation(code);
            if (CreateTable.IsMatch(code))
            {
                code = Identity.Replace(code, "INTEGER PRIMARY KEY AUTOINCREMENT");
                code = Max.Replace(code, "");
                code = RowVersion.Replace(code, "ROWVERSION");
                code = CharType.Replace(code, m => m.Value + " COLLATE NOCASE");
                code = Clustered.Replace(code, "");
                code = OnPrimary.Replace(code, "");
            }
            return Restore(code, literals);
        }

        /// <summary>
        /// Replaces string literals by numbered marks (so no rule touches their text), drops comments
        /// and the N prefix of unicode literals.
        /// </summary>
        internal static string Protect(string sql, List<string> literals)
        {
            var sb = new StringBuilder(sql.Length);
            int i = 0;
            while (i < sql.Length)
            {
                char c = sql[i];
                if (c == '\'')
                {
                    int j = i + 1;
                    while (j < sql.Length)
                    {
                        if (sql[j] == '\'')
                        {
                            if (j + 1 < sql.Length && sql[j + 1] == '\'') { j += 2; continue; }
                            break;
                        }
                        j++;
                    }
                    literals.Add(sql.Substring(i, Math.Min(j + 1, sql.Length) - i));
                    // N'..': the prefix goes
                    if (sb.Length > 0 && (sb[sb.Length - 1] == 'N' || sb[sb.Length - 1] == 'n')
                        && (sb.Length == 1 || !IsIdentChar(sb[sb.Length - 2])))
                        sb.Length--;
                    sb.Append(Mark).Append(literals.Count - 1).Append(Mark);
                    i = j + 1;
                }
                else if (c == '-' && i + 1 < sql.Length && sql[i + 1] == '-')
                {
                    while (i < sql.Length && sql[i] != '\n') i++;
                }
                else if (c == '/' && i + 1 < sql.Length && sql[i + 1] == '*')
                {
                    int end = sql.IndexOf("*/", i + 2, StringComparison.Ordinal);
                    i = end < 0 ? sql.Length : end + 2;
                    sb.Append(' ');
                }
                else if (c == '[')
                {
                    int end = sql.IndexOf(']', i);
                    if (end < 0) end = sql.Length - 1;
                    sb.Append(sql, i, end - i + 1);
                    i = end + 1;
                }
                else
                {
                    sb.Append(c);
                    i++;
                }
            }
            return sb.ToString();
        }

        private static readonly Regex DateLiteral = new Regex(@"^'\d{4}-\d{2}-\d{2}(?:[ T]\d{2}:\d{2}(?::\d{2}(?:\.\d+)?)?)?'$");

        /// <summary>A date literal in the text form the file keeps dates in, so that dates compare as text.</summary>
        private static readonly Regex DmyDateLiteral = new Regex(@"^'\d{2}\.\d{2}\.\d{4}'$"); // '30.12.1899' under SET DATEFORMAT dmy (101)

        private static string CanonicalDate(string literal)
        {
            if (DmyDateLiteral.IsMatch(literal))
                return "'" + SqlServerFunctions.Format(DateTime.ParseExact(literal.Trim('\''), "dd.MM.yyyy", System.Globalization.CultureInfo.InvariantCulture)) + "'";
            if (!DateLiteral.IsMatch(literal)) return literal;
            var d = DateTime.Parse(literal.Trim('\''), System.Globalization.CultureInfo.InvariantCulture);
            return "'" + SqlServerFunctions.Format(d) + "'";
        }

        internal static string Restore(string code, List<string> literals)
        {
            return Regex.Replace(code, Mark + @"(\d+)" + Mark, m => literals[int.Parse(m.Groups[1].Value)]);
        }

        // an UPDATE may follow the common table expressions it joins (WITH c(…) AS (…) UPDATE t SET … FROM t JOIN c …: 050),
        // or open a procedure's BEGIN … END (052/053 abaProcDis*)
        private static readonly Regex UpdateHead = new Regex(@"^(?<cte>\s*WITH\b.*\))?(?<begin>\s*BEGIN\s)?\s*UPDATE\s+(\[?\w+\]?)\s+SET\s+", Opt | RegexOptions.Singleline);
        private static readonly Regex FirstFromItem = new Regex(@"^\s*(\[?\w+\]?)(?:\s+(?:AS\s+)?(?!(?:INNER|LEFT|RIGHT|FULL|CROSS|JOIN|WHERE)\b)(\[?\w+\]?))?", Opt);
        private static readonly Regex QualifiedTarget = new Regex(@"(^|,)(\s*)\[?\w+\]?\.(\[?\w+\]?\s*=)", Opt);
        private static readonly Regex JoinWord = new Regex(@"\b(?:(?:INNER|LEFT|RIGHT|FULL|CROSS)\s+)?(?:OUTER\s+)?JOIN\b", Opt);

        private static string Unbracket(string name) => name.Trim('[', ']');

        private static readonly Regex DeleteFromJoin = new Regex(@"^(\s*)DELETE\s+(\[?\w+\]?)\s+FROM\s+(.*)$", Opt | RegexOptions.Singleline);

        /// <summary>T-SQL's DELETE t FROM t [alias] JOIN u ON … WHERE … (015): DELETE FROM t WHERE rowid IN (SELECT alias.rowid FROM … WHERE …).</summary>
        private static string RewriteDeleteFrom(string code)
        {
            var m = DeleteFromJoin.Match(code);
            if (!m.Success) return code;
            var target = Unbracket(m.Groups[2].Value);
            var first = FirstFromItem.Match(m.Groups[3].Value);
            var table = Unbracket(first.Groups[1].Value);
            var alias = first.Groups[2].Success ? Unbracket(first.Groups[2].Value) : table;
            if (!string.Equals(target, alias, StringComparison.OrdinalIgnoreCase) && !string.Equals(target, table, StringComparison.OrdinalIgnoreCase)) return code;
            return m.Groups[1].Value + "DELETE FROM " + table + " WHERE rowid IN (SELECT " + alias + ".rowid FROM " + m.Groups[3].Value + ")";
        }

        /// <summary>
        /// T-SQL's UPDATE t SET … FROM t [alias] JOIN u ON … WHERE …: SQLite may not name the updated table in FROM.
        /// It becomes UPDATE t AS alias SET … WHERE rowid IN (SELECT alias.rowid FROM … WHERE …), or, when the SET takes
        /// values of the joined tables, UPDATE t AS alias SET … FROM u … WHERE (join condition) AND (…).
        /// </summary>
        private static string RewriteUpdateFrom(string code)
        {
            var head = UpdateHead.Match(code);
            if (!head.Success) return code;
            int end = code.IndexOf(';', head.Index);
            if (end < 0) end = code.Length;
            int from = TopLevelWord(code.Substring(0, end), head.Index + head.Length, "FROM");
            if (from < 0) return code;
            int where = TopLevelWord(code.Substring(0, end), from + 4, "WHERE");
            var target = Unbracket(head.Groups[1].Value);
            var setPart = code.Substring(head.Index + head.Length, from - head.Index - head.Length).Trim();
            var fromPart = code.Substring(from + 4, (where < 0 ? end : where) - from - 4);
            var wherePart = where < 0 ? null : code.Substring(where + 5, end - where - 5).Trim();
            var first = FirstFromItem.Match(fromPart);
            var table = Unbracket(first.Groups[1].Value);
            var alias = first.Groups[2].Success ? Unbracket(first.Groups[2].Value) : table;
            if (!string.Equals(table, target, StringComparison.OrdinalIgnoreCase) && !string.Equals(alias, target, StringComparison.OrdinalIgnoreCase))
                return code;
            setPart = QualifiedTarget.Replace(setPart, "$1$2$3");
            // a joined table without alias ("JOIN u ON …") is named by its table name
            var others = Regex.Matches(fromPart.Substring(first.Length), @"JOIN\s+(\[?\w+\]?)(?:\s+(?:AS\s+)?(?!ON\b)(\[?\w+\]?))?", RegexOptions.IgnoreCase)
                              .Cast<Match>().Select(x => Unbracket(x.Groups[2].Success ? x.Groups[2].Value : x.Groups[1].Value))
                              .Concat(DerivedAliases(fromPart.Substring(first.Length))).ToList();
            bool setUsesJoined = others.Any(o => Regex.IsMatch(setPart, @"\b" + Regex.Escape(o) + @"\.", RegexOptions.IgnoreCase));
            string result;
            if (!setUsesJoined)
            {
                result = "UPDATE " + table + " AS " + alias + " SET " + setPart + " WHERE rowid IN (SELECT " + alias + ".rowid FROM " + fromPart
                         + (wherePart == null ? "" : " WHERE " + wherePart) + ")";
            }
            else
            {
                var rest = fromPart.Substring(first.Length);
                var join = JoinWord.Match(rest);
                int on = join.Success ? TopLevelWord(rest, join.Index + join.Length, "ON") : -1;
                if (on < 0) return code;
                var next = JoinWord.Match(rest, on);
                var cond = next.Success ? rest.Substring(on + 2, next.Index - on - 2) : rest.Substring(on + 2);
                result = "UPDATE " + table + " AS " + alias + " SET " + setPart + " FROM " + rest.Substring(join.Index + join.Length, on - join.Index - join.Length)
                         + (next.Success ? " " + rest.Substring(next.Index) : "") + " WHERE (" + cond.Trim() + ")" + (wherePart == null ? "" : " AND (" + wherePart + ")");
            }
            return code.Substring(0, head.Index) + (head.Groups["cte"].Success ? head.Groups["cte"].Value + " " : "") + (head.Groups["begin"].Success ? head.Groups["begin"].Value + " " : "") + result + code.Substring(end);
        }

        /// <summary>
        /// A division of two column values (a column, an aggregate MIN/MAX/SUM/AVG or ISNULL on either side) is done exactly:
        /// "a / b" becomes "a * 1.0 / b". A number literal on either side keeps SQL Server's integer division (Periode / 1000).
        /// </summary>
        private static string RewriteDecimalDivision(string code)
        {
            var sb = new StringBuilder(code.Length + 16);
            for (int i = 0; i < code.Length; i++)
            {
                if (code[i] == '/' && RightColumnOperand.IsMatch(code.Substring(i + 1, Math.Min(80, code.Length - i - 1))))
                {
                    int j = i - 1;
                    while (j >= 0 && char.IsWhiteSpace(code[j])) j--;
                    bool left = false;
                    if (j >= 0 && code[j] == ')')
                    {
                        int depth = 0, k = j;
                        for (; k >= 0; k--)
                        {
                            if (code[k] == ')') depth++;
                            else if (code[k] == '(' && --depth == 0) break;
                        }
                        left = k > 0 && LeftAggregate.IsMatch(code.Substring(Math.Max(0, k - 12), k - Math.Max(0, k - 12)));
                    }
                    else if (j >= 0) left = LeftColumn.IsMatch(code.Substring(Math.Max(0, j - 80), j + 1 - Math.Max(0, j - 80)));
                    if (left) sb.Append(" * 1.0 ");
                }
                sb.Append(code[i]);
            }
            return sb.ToString();
        }

        /// <summary>Each call of a text function is followed by COLLATE NOCASE (SQLite compares an expression without one by its bytes).</summary>
        private static string TextCollation(string code)
        {
            for (var m = TextFunction.Match(code); m.Success; m = TextFunction.Match(code, m.Index + m.Length))
            {
                if (SplitArgs(code, m.Index + m.Length, out int end).Count > 0) code = code.Insert(end + 1, " COLLATE NOCASE");
            }
            return code;
        }

        /// <summary>
        /// The list idiom "(SELECT sep + expr FROM … FOR XML PATH(''))": the subquery's rows concatenated
        /// become "(SELECT group_concat(sep + expr, '') FROM …)".
        /// </summary>
        private static string RewriteForXmlPath(string code)
        {
            while (true)
            {
                var m = ForXmlPath.Match(code);
                if (!m.Success) return code;
                int depth = 0, open = -1;
                for (int i = m.Index - 1; i >= 0; i--)
                {
                    if (code[i] == ')') depth++;
                    else if (code[i] == '(') { if (depth == 0) { open = i; break; } depth--; }
                }
                var sel = open < 0 ? Match.Empty : Regex.Match(code.Substring(open + 1), @"^\s*SELECT\b", Opt);
                int from = sel.Success ? TopLevelWord(code.Substring(0, m.Index), open + 1 + sel.Length, "FROM") : -1;
                if (from < 0) return code.Remove(m.Index, m.Length);
                int listStart = open + 1 + sel.Length;
                // several columns (each named "text()" or [text()]) are written one after the other
                var items = SplitArgs(code.Substring(listStart, from - listStart) + ")", 0, out _).Select(c => TextAlias.Replace(c, "").Trim());
                code = code.Substring(0, listStart) + " group_concat(" + string.Join(" + ", items) + ", '') "
                       + code.Substring(from, m.Index - from) + code.Substring(m.Index + m.Length);
            }
        }

        /// <summary>T-SQL's select-list alias "name = expr" becomes "expr AS name" (SQLite would read it as a comparison);
        /// a bare column gets its name as written ("t.Col AS [Col]").</summary>
        private static string RewriteSelectAliases(string code)
        {
            int from = 0;
            while (true)
            {
                var m = SelectWord.Match(code, from);
                if (!m.Success) return code;
                int start = m.Index + m.Length, depth = 0, end = code.Length;
                var items = new List<string>();
                int itemStart = start;
                for (int i = start; i < code.Length; i++)
                {
                    char c = code[i];
                    if (c == '(') depth++;
                    else if (c == ')') { if (depth == 0) { end = i; break; } depth--; }
                    else if (c == ';' && depth == 0) { end = i; break; }
                    else if (depth == 0 && (i == 0 || !IsIdentChar(code[i - 1])) && IsWord(code, i, "FROM")) { end = i; break; }
                    else if (c == ',' && depth == 0) { items.Add(code.Substring(itemStart, i - itemStart)); itemStart = i + 1; }
                }
                items.Add(code.Substring(itemStart, end - itemStart));
                bool changed = false;
                for (int k = 0; k < items.Count; k++)
                {
                    var a = SelectItemAlias.Match(items[k]);
                    var c = SelectItemColumn.Match(items[k]);
                    if (a.Success) items[k] = a.Groups[1].Value + a.Groups[3].Value + " AS " + a.Groups[2].Value + " ";
                    else if (c.Success) items[k] = items[k].TrimEnd() + " AS [" + c.Groups[1].Value + "] ";
                    changed |= a.Success || c.Success;
                }
                if (changed) code = code.Substring(0, start) + string.Join(",", items) + code.Substring(end);
                from = start;
            }
        }

        /// <summary>The aliases of derived tables joined at the top level: "JOIN ( SELECT … ) [AS] alias".</summary>
        private static IEnumerable<string> DerivedAliases(string rest)
        {
            foreach (Match j in Regex.Matches(rest, @"JOIN\s*\(", RegexOptions.IgnoreCase))
            {
                int depth = 0, i = j.Index + j.Length - 1;
                for (; i < rest.Length; i++)
                {
                    if (rest[i] == '(') depth++;
                    else if (rest[i] == ')' && --depth == 0) break;
                }
                var a = Regex.Match(rest.Substring(Math.Min(i + 1, rest.Length)), @"^\s*(?:AS\s+)?(\[?\w+\]?)", RegexOptions.IgnoreCase);
                if (a.Success) yield return Unbracket(a.Groups[1].Value);
            }
        }

        private static int TopLevelWord(string code, int start, string word)
        {
            int depth = 0;
            for (int i = start; i < code.Length; i++)
            {
                char c = code[i];
                if (c == '(') depth++;
                else if (c == ')') depth--;
                else if (depth == 0 && (i == 0 || !IsIdentChar(code[i - 1])) && IsWord(code, i, word)) return i;
            }
            return -1;
        }

        /// <summary>DATEDIFF(part, date - n, …): a date column plus or minus days (SQLite would subtract from the year) -> DATEADD('day', ±n, column).</summary>
        private static string RewriteDateDiffDays(string code)
        {
            int from = 0;
            while (true)
            {
                var m = DateDiffCall.Match(code, from);
                if (!m.Success) return code;
                var args = SplitArgs(code, m.Index + m.Length, out int end);
                from = m.Index + m.Length;
                if (args.Count != 3) continue;
                for (int i = 1; i < 3; i++)
                {
                    var d = ColumnPlusDays.Match(args[i]);
                    if (d.Success) args[i] = " DATEADD('day', " + (d.Groups[2].Value == "-" ? "-" : "") + d.Groups[3].Value + ", " + d.Groups[1].Value + ")";
                }
                code = code.Substring(0, m.Index + m.Length) + string.Join(",", args) + code.Substring(end);
            }
        }

        /// <summary>CONVERT(type, expr[, style]) -> TSQL_CONVERT('type', expr, style).</summary>
        private static string RewriteConvert(string code)
        {
            int from = 0;
            while (true)
            {
                var m = ConvertCall.Match(code, from);
                if (!m.Success) return code;
                var args = SplitArgs(code, m.Index + m.Length, out int end);
                if (args.Count < 2) { from = m.Index + m.Length; continue; }
                var repl = "TSQL_CONVERT('" + args[0].Trim().ToLowerInvariant() + "', " + args[1].Trim() + ", " + (args.Count > 2 ? args[2].Trim() : "NULL") + ")";
                code = code.Substring(0, m.Index) + repl + code.Substring(end + 1);
                from = m.Index + 13;
            }
        }

        /// <summary>CAST(expr AS date/datetime…) -> TSQL_CONVERT (SQLite's CAST would read a date text as a number).</summary>
        private static string RewriteCast(string code)
        {
            int from = 0;
            while (true)
            {
                var m = CastCall.Match(code, from);
                if (!m.Success) return code;
                var args = SplitArgs(code, m.Index + m.Length, out int end);
                var inner = args.Count == 1 ? args[0] : null;
                int asPos = inner == null ? -1 : LastTopLevelAs(inner);
                if (asPos >= 0 && MoneyType.IsMatch(inner.Substring(asPos + 2)))
                {
                    // a rowversion cast to money (063's version stamps) reads its 8 bytes as the amount in 1/10000
                    code = code.Substring(0, m.Index) + "TSQL_CONVERT('money', " + inner.Substring(0, asPos) + ", NULL)" + code.Substring(end + 1);
                    from = m.Index + 13;
                    continue;
                }
                if (asPos >= 0 && DecimalType.IsMatch(inner.Substring(asPos + 2)))
                {
                    // SQL Server divides decimals exactly; SQLite's NUMERIC keeps 100 an integer (100 / 30 = 3)
                    code = code.Substring(0, m.Index) + "CAST(" + inner.Substring(0, asPos) + "AS REAL)" + code.Substring(end + 1);
                    from = m.Index + 5;
                    continue;
                }
                if (asPos >= 0 && MaxTextType.IsMatch(inner.Substring(asPos + 2)))
                {
                    // (n)varchar(max): SQLite's text type
                    code = code.Substring(0, m.Index) + "CAST(" + inner.Substring(0, asPos) + "AS TEXT)" + code.Substring(end + 1);
                    from = m.Index + 5;
                    continue;
                }
                if (asPos < 0 || !DateType.IsMatch(inner.Substring(asPos + 2))) { from = m.Index + m.Length; continue; }
                var repl = "TSQL_CONVERT('" + inner.Substring(asPos + 2).Trim().ToLowerInvariant() + "', " + inner.Substring(0, asPos) + ", NULL)";
                code = code.Substring(0, m.Index) + repl + code.Substring(end + 1);
                from = m.Index + 13;
            }
        }

        private static int LastTopLevelAs(string s)
        {
            int depth = 0, found = -1;
            for (int i = 0; i < s.Length; i++)
            {
                if (s[i] == '(') depth++;
                else if (s[i] == ')') depth--;
                else if (depth == 0 && (i == 0 || char.IsWhiteSpace(s[i - 1])) && IsWord(s, i, "AS")) found = i;
            }
            return found;
        }

        /// <summary>The comma-separated arguments from <paramref name="start"/> (after the opening parenthesis) to the closing one at <paramref name="end"/>.</summary>
        private static List<string> SplitArgs(string code, int start, out int end)
        {
            var args = new List<string>();
            int depth = 0, argStart = start;
            for (int i = start; i < code.Length; i++)
            {
                char c = code[i];
                if (c == '(') depth++;
                else if (c == ')')
                {
                    if (depth == 0)
                    {
                        args.Add(code.Substring(argStart, i - argStart));
                        end = i;
                        return args;
                    }
                    depth--;
                }
                else if (c == ',' && depth == 0)
                {
                    args.Add(code.Substring(argStart, i - argStart));
                    argStart = i + 1;
                }
            }
            end = code.Length - 1;
            return new List<string>();
        }

        private static bool IsIdentChar(char c) => char.IsLetterOrDigit(c) || c == '_' || c == '@' || c == '#' || c == ']';

        private static readonly Regex OuterApply = new Regex(@"\bOUTER\s+APPLY\s*\(", Opt);

        /// <summary>OUTER APPLY (SELECT [TOP n] a.x, b.y AS z FROM … ) AS T (SQLite has no APPLY): the clause is dropped and each
        /// T.x / T.z becomes the correlated subquery (SELECT [TOP n] a.x FROM …), null where it finds no row, as the outer apply.</summary>
        private static string RewriteOuterApply(string code)
        {
            while (true)
            {
                var m = OuterApply.Match(code);
                if (!m.Success) return code;
                int open = m.Index + m.Length - 1, depth = 0, close = open;
                for (; close < code.Length; close++)
                {
                    if (code[close] == '(') depth++;
                    else if (code[close] == ')' && --depth == 0) break;
                }
                var inner = code.Substring(open + 1, close - open - 1);
                var alias = Regex.Match(code.Substring(close + 1), @"^\s*(?:AS\s+)?\[?(\w+)\]?", Opt);
                var head = Regex.Match(inner, @"^\s*SELECT\s+(TOP\s+\(?\d+\)?\s+)?", Opt);
                int from = TopLevelWord(inner, head.Length, "FROM");
                if (!alias.Success || !head.Success || from < 0) return code;
                var rest = inner.Substring(from);
                var columns = new List<KeyValuePair<string, string>>();
                int start = head.Length; depth = 0;
                for (int i = head.Length; i <= from; i++)
                {
                    if (i < from && inner[i] == '(') depth++;
                    else if (i < from && inner[i] == ')') depth--;
                    else if (i == from || (inner[i] == ',' && depth == 0))
                    {
                        var item = inner.Substring(start, i - start).Trim();
                        var named = Regex.Match(item, @"^(.*?)\s+(?:AS\s+)?\[?(\w+)\]?$", Opt | RegexOptions.Singleline);
                        var expr = named.Success ? named.Groups[1].Value : item;
                        var name = named.Success ? named.Groups[2].Value : item.Substring(item.LastIndexOf('.') + 1).Trim('[', ']');
                        columns.Add(new KeyValuePair<string, string>(name, expr));
                        start = i + 1;
                    }
                }
                code = code.Substring(0, m.Index) + code.Substring(close + 1 + alias.Length);
                foreach (var c in columns)
                    code = Regex.Replace(code, @"\b" + Regex.Escape(alias.Groups[1].Value) + @"\.\[?" + Regex.Escape(c.Key) + @"\]?(?!\w)",
                                         "(SELECT " + head.Groups[1].Value + c.Value + " " + rest + ")", Opt);
            }
        }

        private static readonly Regex CrossApplySelect = new Regex(@"\bCROSS\s+APPLY\s*\(\s*SELECT\b", Opt);

        /// <summary>CROSS APPLY (SELECT name = expr [, …]) s — values without FROM, one row for each outer row (SQLite has no APPLY):
        /// the clause is dropped and each s.name becomes (expr); a later apply that reads s takes the expression in.</summary>
        private static string RewriteCrossApplyValues(string code)
        {
            int from = 0;
            while (true)
            {
                var m = CrossApplySelect.Match(code, from);
                if (!m.Success) return code;
                int open = code.IndexOf('(', m.Index), close = open, depth = 0;
                for (; close < code.Length; close++)
                {
                    if (code[close] == '(') depth++;
                    else if (code[close] == ')' && --depth == 0) break;
                }
                var alias = Regex.Match(code.Substring(Math.Min(close + 1, code.Length)), @"^\s*(?:AS\s+)?\[?(\w+)\]?", Opt);
                var list = code.Substring(m.Index + m.Length, close - m.Index - m.Length);
                from = m.Index + m.Length;
                if (!alias.Success || TopLevelWord(list + " ", 0, "FROM") >= 0) continue;
                var columns = new List<KeyValuePair<string, string>>();
                foreach (var item in SplitArgs(list + ")", 0, out _))
                {
                    var named = Regex.Match(item, @"^(.*?)\s+AS\s+\[?(\w+)\]?\s*$", Opt | RegexOptions.Singleline); // name = expr is "expr AS name" by now
                    if (named.Success) columns.Add(new KeyValuePair<string, string>(named.Groups[2].Value, named.Groups[1].Value.Trim()));
                }
                code = code.Substring(0, m.Index) + code.Substring(close + 1 + alias.Length);
                foreach (var c in columns)
                    code = Regex.Replace(code, @"(?<![\w.@\]])\[?" + Regex.Escape(alias.Groups[1].Value) + @"\]?\.\[?" + Regex.Escape(c.Key) + @"\]?(?!\w)",
                                         "(" + c.Value + ")", Opt);
                from = m.Index;
            }
        }

        /// <summary>SELECT TOP n … becomes SELECT … LIMIT n, the LIMIT placed at the end of that (sub)query.</summary>
        private static string MoveTop(string code)
        {
            while (true)
            {
                var m = Top.Match(code);
                if (!m.Success) return code;
                var count = m.Groups[2].Success ? m.Groups[2].Value : m.Groups[3].Value;
                var head = "SELECT" + m.Groups[1].Value;
                int end = EndOfQuery(code, m.Index + m.Length);
                code = code.Substring(0, m.Index) + head + code.Substring(m.Index + m.Length, end - (m.Index + m.Length))
                       + " LIMIT " + count + (end < code.Length && char.IsLetter(code[end]) ? " " : "") + code.Substring(end);
            }
        }

        /// <summary>Position where the query starting before <paramref name="start"/> ends: the closing
        /// parenthesis of its enclosing expression, a semicolon or a following statement at the same depth.</summary>
        private static int EndOfQuery(string code, int start)
        {
            int depth = 0, cases = 0;
            for (int i = start; i < code.Length; i++)
            {
                char c = code[i];
                bool wordStart = i == 0 || !IsIdentChar(code[i - 1]);
                if (depth == 0 && wordStart && IsWord(code, i, "CASE")) { cases++; continue; }
                if (depth == 0 && wordStart && cases > 0 && IsWord(code, i, "END")) { cases--; i += 2; continue; }
                if (c == '(') depth++;
                else if (c == ')')
                {
                    if (depth == 0) return i;
                    depth--;
                }
                else if (c == ';' && depth == 0) return i;
                else if (depth == 0 && cases == 0 && (i == 0 || !IsIdentChar(code[i - 1])) && StartsStatement(code, i)) return i;
            }
            return code.Length;
        }

        private static readonly string[] StatementWords = { "INSERT", "UPDATE", "DELETE", "IF", "ELSE", "END", "BEGIN", "UNION", "EXCEPT", "INTERSECT" };

        internal static bool StartsStatement(string code, int i)
        {
            foreach (var w in StatementWords)
                if (IsWord(code, i, w)) return true;
            return false;
        }

        internal static bool IsWord(string code, int i, string w)
        {
            return i + w.Length <= code.Length && string.Compare(code, i, w, 0, w.Length, StringComparison.OrdinalIgnoreCase) == 0
                   && (i + w.Length == code.Length || !IsIdentChar(code[i + w.Length]));
        }
    }
}
