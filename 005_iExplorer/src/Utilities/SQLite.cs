/*
 * Reads values out of SQLite query results with fallbacks in place of exceptions, inspects the
 * schema, maps table rows onto RawTable objects and supplies a REGEXP function for queries.
 * SQLiteDataReaderExtensions turns NULL, missing or unconvertible columns into zero, empty or null
 * results, while its date readers hand the stored double to ParserUtilities for conversion.
 * SQLiteHelper builds read-only pooled connection strings, tests for tables and columns, and
 * converts rows into dictionaries or typed lists. ReadTableToList confirms the table exists,
 * builds its SELECT and copies each row into the matching active properties. RegExSQLiteFunction
 * works in a query only after it is bound to a connection, for example through BindFunction.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Data;
using System.Data.SQLite;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using static iExplorer.File_System_Item.Photos.PhotosTables;
using Odyssey;

namespace iExplorer.Utilities
{
    public static class SQLiteDataReaderExtensions
    {
        /// <summary>
        /// Any exception from the indexer, such as one for a column name the result set lacks, is
        /// swallowed and reported as null, so every SafeGet caller treats an absent column like a
        /// NULL.
        /// </summary>
        private static object GetValue(SQLiteDataReader reader, string columnName)
        {
            try
            {
                return reader[columnName];
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// NULL, a missing column and a value Convert cannot turn into a long all give 0, so a
        /// stored 0 cannot be told apart from a failure.
        /// </summary>
        public static long SafeGetInt64(this SQLiteDataReader reader, string columnName)
        {
            var value = GetValue(reader, columnName);
            if (value == null || value == DBNull.Value)
                return 0L;
            try
            {
                return Convert.ToInt64(value);
            }
            catch
            {
                return 0L;
            }
        }

        /// <summary>
        /// A negative number or one above uint's range makes Convert throw, so the result is 0u;
        /// for example -1 gives 0 while 3000000000 comes back unchanged.
        /// </summary>
        public static uint SafeGetUInt32(this SQLiteDataReader reader, string columnName)
        {
            var value = GetValue(reader, columnName);
            if (value == null || value == DBNull.Value)
                return 0u;
            try
            {
                return Convert.ToUInt32(value);
            }
            catch
            {
                return 0u;
            }
        }

        public static int SafeGetInt32(this SQLiteDataReader reader, string columnName)
        {
            var value = GetValue(reader, columnName);
            if (value == null || value == DBNull.Value)
                return 0;
            try
            {
                // An out-of-range value makes Convert throw, which yields 0; a stored 3000000000
                // therefore reads as 0 here but converts normally through SafeGetInt64.
                return Convert.ToInt32(value);
            }
            catch
            {
                return 0;
            }
        }

        public static double SafeGetDouble(this SQLiteDataReader reader, string columnName)
        {
            var value = GetValue(reader, columnName);
            if (value == null || value == DBNull.Value)
                return 0.0;
            try
            {
                return Convert.ToDouble(value);
            }
            catch
            {
                return 0.0;
            }
        }

        /// <summary>
        /// A non-blob value such as text fails the cast and gives null, the same result as NULL or
        /// a missing column.
        /// </summary>
        public static byte[] SafeGetBytes(this SQLiteDataReader reader, string columnName)
        {
            var value = GetValue(reader, columnName);
            if (value == null || value == DBNull.Value)
                return null;
            try
            {
                return (byte[])value;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// NULL and a missing column both give the empty string rather than null.
        /// </summary>
        public static string SafeGetString(this SQLiteDataReader reader, string columnName)
        {
            var value = GetValue(reader, columnName);
            if (value == null || value == DBNull.Value)
                return "";
            try
            {
                return value.ToString();
            }
            catch
            {
                return "";
            }
        }

        public static bool SafeGetBool(this SQLiteDataReader reader, string columnName)
        {
            var value = GetValue(reader, columnName);
            if (value == null || value == DBNull.Value)
                return false;
            try
            {
                // Numeric values convert by zero versus non-zero, so a stored 1 is true; a text
                // value must parse as a boolean word, so "1" stored as text throws and yields
                // false.
                return Convert.ToBoolean(value);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// SQLite timestamps are stored in weird ways
        /// See https://www.epochconverter.com/coredata
        /// </summary>
        public static DateTime? SafeGetDate(this SQLiteDataReader reader, string column)
        {
            // Unlike the SafeGet readers above, GetOrdinal throws for an unknown column and
            // nothing here catches it.
            var ord = reader.GetOrdinal(column);
            return reader.IsDBNull(ord)
                ? (DateTime?) null
                : ParserUtilities.PolishSQLDate(reader.GetDouble(ord));
        }

        /// <summary>
        /// SQLite timestamps are stored in weird ways
        /// See https://www.epochconverter.com/coredata
        /// </summary>
        public static DateTime SafeGetDate(this SQLiteDataReader reader, int columnNum)
        {
            // A negative ordinal, as an index lookup for a missing column might return, or NULL
            // gives default(DateTime) instead of throwing.
            if (columnNum < 0 || reader.IsDBNull(columnNum))
                return new DateTime();
            return ParserUtilities.PolishSQLDate(reader.GetDouble(columnNum));
        }

        /// <summary>
        /// SQLite timestamps are stored in weird ways
        /// See https://www.epochconverter.com/coredata
        /// </summary>
        public static DateTime? SafeGetDateOrNull(this SQLiteDataReader reader, string column)
        {
            // Behaves exactly like the nullable SafeGetDate overload that takes a column name.
            var ord = reader.GetOrdinal(column);
            return reader.IsDBNull(ord)
                ? (DateTime?) null
                : ParserUtilities.PolishSQLDate(reader.GetDouble(ord));
        }

        /// <summary>
        /// SQLite timestamps are stored in weird ways.
        /// See https://www.epochconverter.com/coredata
        /// </summary>
        public static DateTime SafeGetDateFrom1970(this SQLiteDataReader reader, string column)
        {
            // NULL gives default(DateTime); a non-null value goes to the 1970-based parser rather
            // than PolishSQLDate.
            var ord = reader.GetOrdinal(column);
            return reader.IsDBNull(ord)
                ? new DateTime()
                : ParserUtilities.PolishSQLDateFrom1970(reader.GetDouble(ord));
        }
    }

    public static class SQLiteHelper
    {
        /// <summary>
        /// Wraps the name in double quotes and doubles any quote inside it, so my"tab becomes
        /// "my""tab" and null becomes "", letting table names be spliced into SQL text.
        /// </summary>
        private static string QuoteIdentifier(string name)
        {
            return "\"" + (name ?? "").Replace("\"", "\"\"") + "\"";
        }

        public static void BindFunction(this SQLiteConnection connection, SQLiteFunction function)
        {
            // The attribute is read from the function's runtime type, including inherited ones,
            // because the binding needs its Name, Arguments and FuncType.
            var attributes = function.GetType().GetCustomAttributes(typeof(SQLiteFunctionAttribute), true)
                .Cast<SQLiteFunctionAttribute>()
                .ToArray();

            if (attributes.Length == 0)
            {
                throw new InvalidOperationException("SQLiteFunction doesn't have SQLiteFunctionAttribute");
            }

            // When several attributes are found only the first is used.
            connection.BindFunction(attributes[0], function);
        }

        /// <summary>
        /// Columns reported as DateTime are read as raw doubles through GetDouble, while all other
        /// columns keep their provider value; DBNull becomes a C# null in both groups.
        /// </summary>
        public static Dictionary<string, object> RowToDictionaryDT(this SQLiteDataReader reader)
        {
            // ToDictionary throws if two columns share a name, as joins can produce.
            var enumerable = Enumerable
                .Range(0, reader.FieldCount)
                .Where(i => reader.GetFieldType(i) == typeof(DateTime))
                .ToDictionary(
                    reader.GetName,
                    i => (object) (reader.IsDBNull(i) ? (double?) null : reader.GetDouble(i)));

            var dictionary = Enumerable
                .Range(0, reader.FieldCount)
                .Where(i => reader.GetFieldType(i) != typeof(DateTime))
                .ToDictionary(
                    reader.GetName,
                    reader.GetValue);

            // The two maps split the column indexes between them, so the union merges them; a name
            // repeated across both groups would make the next ToDictionary throw.
            var union = enumerable.Union(dictionary);
            var output = union.ToDictionary(
                kv => kv.Key,
                kv => kv.Value is DBNull ? null : kv.Value);

            return output;
        }

        /// <summary>
        /// Keeps DBNull as it is, unlike RowToDictionaryDT, and throws on duplicate column names.
        /// </summary>
        public static Dictionary<string, object> RowToDictionary(this SQLiteDataReader reader)
        {
            var zipped = Enumerable
                .Range(0, reader.FieldCount)
                .ToDictionary(
                    reader.GetName,
                    reader.GetValue);

            return zipped;
        }

        /// <summary>
        /// Pooling reuses connections opened on the same string, and ReadOnly opens the database
        /// without write access.
        /// </summary>
        public static string GetPooledROConnString(string dbPath)
        {
            var csb = new SQLiteConnectionStringBuilder()
            {
                DataSource = dbPath, Pooling = true, ReadOnly = true
            };
            return csb.ConnectionString;
        }

        public static bool TableExists(string tableName, SQLiteConnection conn)
        {
            using (SQLiteCommand tableCheckCommand = new SQLiteCommand(
                "SELECT name FROM sqlite_master WHERE type='table' AND name=@tableName", conn))
            {
                tableCheckCommand.Parameters.AddWithValue("@tableName", tableName);
                // ExecuteScalar returns null when no row matches, so any returned name means the
                // table exists.
                return tableCheckCommand.ExecuteScalar() != null;
            }
        }

        public static bool ColumnExists(string tableName, string columnName, SQLiteConnection conn)
        {
            using (SQLiteCommand command = new SQLiteCommand($"PRAGMA table_info({QuoteIdentifier(tableName)})", conn))
            using (var reader = command.ExecuteReader())
            {
                while (reader.Read())
                {
                    // Matching ignores case, whereas TableContainsColumm compares names exactly.
                    if (string.Equals(columnName, (string) reader["name"], StringComparison.OrdinalIgnoreCase))
                        return true;
                }
            }

            return false;
        }

        public static double? SqlDouble(object sqlValue)
        {
            return Convert.IsDBNull(sqlValue) ? (double?) null : Convert.ToDouble(sqlValue);
        }

        public static uint? SqlUInt(object sqlValue)
        {
            return Convert.IsDBNull(sqlValue) ? (uint?) null : Convert.ToUInt32(sqlValue);
        }

        public static int? SqlInt(object sqlValue)
        {
            // Rows read with RowToDictionaryDT carry NULL as a C# null, which is missing too.
            return sqlValue == null || Convert.IsDBNull(sqlValue) ? (int?) null : Convert.ToInt32(sqlValue);
        }

        public static long? SqlLong(object sqlValue)
        {
            return Convert.IsDBNull(sqlValue) ? (long?) null : Convert.ToInt64(sqlValue);
        }

        public static bool? SqlBool(this object sqlValue)
        {
            return Convert.IsDBNull(sqlValue) ? (bool?) null : Convert.ToBoolean(sqlValue);
        }

        /// <summary>
        /// A NULL gives DateTime.MinValue; any other value is converted to double and passed to
        /// MPUtilities as seconds.
        /// </summary>
        public static DateTime SqlDateFrom2001(object sqlValue)
        {
            var seconds = SqlDouble(sqlValue);
            return seconds == null ? DateTime.MinValue : MPUtilities.ConvertSecondsFrom2001ToDateTime((double) seconds);
        }

        public static DateTime? SqlDateOrNullFrom2001(object sqlValue)
        {
            if (sqlValue == null)
                return null;
            var seconds = SqlDouble(sqlValue);
            return seconds == null
                ? (DateTime?) null
                : MPUtilities.ConvertSecondsFrom2001ToDateTime((double) seconds);
        }

        /// <summary>
        /// This function can be correct but have the wrong results because most other dbs don't store
        /// versions, so calling this function to determine a db version if not there by default isn't
        /// such a good idea
        /// </summary>
        public static bool TableContainsColumm(this SQLiteConnection conn, string tableName, string colName)
        {
            // Any failure, including an unreadable table, is reported as the column being absent.
            try
            {
                if (!TableExists(tableName, conn)) return false;
                using (SQLiteCommand cmd = new SQLiteCommand("SELECT * FROM " + QuoteIdentifier(tableName) + " LIMIT 1", conn))
                using (SQLiteDataReader reader = cmd.ExecuteReader())
                {
                    NameValueCollection r = reader.GetValues();
                    // Column names come from the reader's GetValues keys and are matched
                    // case-sensitively.
                    return r != null
                           && r.AllKeys?.ToList().Contains(colName) == true;
                }
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// T supplies the default table name and the set of active columns; each row becomes a new
        /// T with its active properties filled from same-named columns.
        /// </summary>
        public static List<T> ReadTableToList<T>(this SQLiteConnection conn, string tableName = null,
            string whereQuery = null, string fullQuery = null, string orderByQuery = null,
            bool? orderByAscendingQuery = null) where T : class, RawTable, new()
        {
            var item = new T();
            // The table check also runs when fullQuery is given, so a custom query still needs
            // tableName or T's table to exist.
            tableName = tableName ?? item.TableName;
            if (!TableExists(tableName, conn))
            {
                throw new IEException("Table '" + tableName + "' not found in database");
            }

            var activeColumns = item.ActiveColumns;
            var retList = new List<T>();
            var coreQueryList = "FROM " + QuoteIdentifier(tableName);
            // whereQuery and orderByQuery are inserted as written after WHERE and ORDER BY.
            var orderByQueryecclause = whereQuery == null
                ? ""
                : "WHERE " + whereQuery;
            // Only an explicit false gives DESC; null and true both give ASC.
            var orderByClause = orderByQuery == null
                ? ""
                : "ORDER BY " + orderByQuery + " " + (orderByAscendingQuery == false ? "DESC" : "ASC");

            // A supplied fullQuery replaces the whole generated statement; otherwise empty clauses
            // are removed before joining, e.g. FROM "Photos" ORDER BY x ASC.
            var qt = fullQuery ?? "SELECT * " + new List<string>()
                {
                    coreQueryList, orderByQueryecclause, orderByClause
                }.Compact()
                .Join(" ");

            using (var command = new SQLiteCommand(qt, conn))
            using (var reader = command.ExecuteReader())
            {
                var cols = reader.GetValues().AllKeys.ToList();

                var propList = typeof(T).GetProperties(BindingFlags.Public | BindingFlags.Instance)
                    .Where(x => activeColumns.Contains(x.Name));
                var propNames = propList.Select(x => x.Name);
                // A property with no matching column gets index -1 from IndexOf.
                var propColIndexes = propNames.ToDictionary(x => x, x => cols.IndexOf(x));

                while (reader.Read())
                {
                    var ret = new T();
                    // A failure reading or setting one property is swallowed, leaving that
                    // property at the value new T() gave it while the rest of the row still loads.
                    propList.ForEach(p =>
                    {
                        try
                        {
                            var val = reader.ValueForColumn(propColIndexes[p.Name], p.PropertyType);
                            p.SetValue(ret, val);
                        }
                        catch
                        {
                        }
                    });
                    retList.Add(ret);
                }
            }

            return retList;
        }
    }

    /// <summary>
    /// See https://stackoverflow.com/questions/31265541/system-data-sqlite-builtin-regexp/50200281
    /// https://system.data.sqlite.org/index.html/artifact/dbdc995818c089f7
    /// </summary>
    [SQLiteFunction(Name = "REGEXP", Arguments = 2, FuncType = FunctionType.Scalar)]
    public class RegExSQLiteFunction : SQLiteFunction
    {
        public override object Invoke(object[] args)
        {
            // SQLite rewrites X REGEXP Y as regexp(Y, X), so args[0] is the pattern and args[1]
            // the text; name REGEXP '^a' tests the name against ^a.
            return Regex.IsMatch(Convert.ToString(args[1]), Convert.ToString(args[0]));
        }
    }
}
