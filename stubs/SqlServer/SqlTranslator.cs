// Part of the SQL Server stand-in (see TdsServer.cs): the SQL stays as the client wrote it; only
// the constructs SQLite refuses are rewritten here, and dates are kept as sortable text.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;

namespace SqlServerStandIn
{
    internal static class SqlTranslator
    {
        private const string DateFormat = "yyyy-MM-ddTHH:mm:ss.FFFFFFF";

        /// <summary>
        /// Splits a batch at the semicolons that are outside quotes and brackets.
        /// </summary>
        public static List<string> SplitStatements(string sql)
        {
            List<string> statements = new List<string>();
            StringBuilder current = new StringBuilder();
            char quote = '\0';
            foreach (char c in sql)
            {
                if (quote != '\0')
                {
                    if (c == quote)
                        quote = '\0';
                }
                else if (c == '\'' || c == '"')
                    quote = c;
                else if (c == '[')
                    quote = ']';
                else if (c == ';')
                {
                    statements.Add(current.ToString());
                    current.Clear();
                    continue;
                }
                current.Append(c);
            }
            statements.Add(current.ToString());
            return statements;
        }

        /// <summary>
        /// True or false for SET FMTONLY ON/OFF (metadata without rows), else null.
        /// </summary>
        public static bool? FormatOnlySetting(string statement)
        {
            Match m = Regex.Match(statement, @"^\s*SET\s+FMTONLY\s+(ON|OFF)\b", RegexOptions.IgnoreCase);
            if (!m.Success)
                return null;
            return m.Groups[1].Value.Equals("ON", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// The statement as SQLite runs it, or null when there is nothing to run (SET options).
        /// </summary>
        public static string Translate(string statement)
        {
            string sql = statement.Trim();
            if (sql.Length == 0 || Regex.IsMatch(sql, @"^SET\s", RegexOptions.IgnoreCase))
                return null;

            // SELECT [DISTINCT] TOP n ... becomes ... LIMIT n.
            Match top = Regex.Match(sql, @"^(SELECT\s+(DISTINCT\s+)?)TOP\s*\(?\s*(\d+)\s*\)?\s+", RegexOptions.IgnoreCase);
            if (top.Success)
                sql = top.Groups[1].Value + sql.Substring(top.Length) + " LIMIT " + top.Groups[3].Value;

            // The column catalog SqlConnection.GetSchema("Columns") asks for.
            if (Regex.IsMatch(sql, @"^EXEC\s+sys\.sp_columns_managed\b", RegexOptions.IgnoreCase))
                return "SELECT NULL AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, m.name AS TABLE_NAME, p.name AS COLUMN_NAME, p.cid + 1 AS ORDINAL_POSITION, " +
                    "p.dflt_value AS COLUMN_DEFAULT, CASE p.\"notnull\" WHEN 0 THEN 'YES' ELSE 'NO' END AS IS_NULLABLE, lower(p.type) AS DATA_TYPE " +
                    "FROM sqlite_master m JOIN pragma_table_info(m.name) p WHERE m.type = 'table' AND (@Table IS NULL OR m.name = @Table) AND (@Column IS NULL OR p.name = @Column) " +
                    "ORDER BY m.name, p.cid";

            // The catalog of user tables.
            sql = Regex.Replace(sql, @"\bsys\.tables\b", "(SELECT name, 'U' AS type FROM sqlite_master WHERE type = 'table')", RegexOptions.IgnoreCase);

            // Column sizes given as MAX (nvarchar(max), varbinary(max)).
            sql = Regex.Replace(sql, @"\(\s*MAX\s*\)", "", RegexOptions.IgnoreCase);

            // Unicode string literals N'...'.
            sql = Regex.Replace(sql, @"(?<![\w'])N'", "'");

            // SQL Server finds a bare ORDER BY name in the select list first; SQLite calls it ambiguous
            // when joined tables share it, so it takes the qualifier the select list gives it.
            Match select = Regex.Match(sql, @"^SELECT\s(.*?)\sFROM\s", RegexOptions.IgnoreCase | RegexOptions.Singleline);
            Match order = Regex.Match(sql, @"\sORDER\s+BY\s([\w\s.,]+)$", RegexOptions.IgnoreCase);
            if (select.Success && order.Success)
                sql = sql.Substring(0, order.Groups[1].Index) + Regex.Replace(order.Groups[1].Value, @"(?<![\w.])\w+(?![\w.])", name =>
                {
                    Match column = Regex.Match(select.Groups[1].Value, @"\w+\." + name.Value + @"(?=\s*(,|$))", RegexOptions.IgnoreCase);
                    return column.Success ? column.Value : name.Value;
                });
            return sql;
        }

        /// <summary>
        /// A parameter value as SQLite stores it: dates as sortable text, bits as 0/1.
        /// </summary>
        public static object ToSqlite(object value)
        {
            if (value is DateTime)
                return StoredDate((DateTime)value);
            if (value is bool)
                return (bool)value ? 1L : 0L;
            return value;
        }

        public static string StoredDate(DateTime d)
        {
            return d.ToString(DateFormat, CultureInfo.InvariantCulture);
        }

        public static bool IsStoredDate(string s)
        {
            DateTime d;
            return Regex.IsMatch(s, @"^\d{4}-\d\d-\d\d[T ]\d\d:\d\d") && DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.None, out d);
        }

        public static DateTime ParseStoredDate(string s)
        {
            return DateTime.Parse(s, CultureInfo.InvariantCulture);
        }
    }
}
