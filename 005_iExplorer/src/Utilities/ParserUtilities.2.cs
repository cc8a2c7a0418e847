/*
 * Reads raw values out of SQLite rows and turns them into typed .NET values, with null, DBNull and
 * conversion failures collapsed into fixed fallbacks rather than exceptions. The PolishRawSQL* and
 * PolishSQL* helpers take a single column value, while TrySQLToTarget, GetValidTextualField and
 * colIndexForName work on a live SQLiteDataReader. The SQLite helpers open a connection from a
 * file path and hand back readers, counts or a table-existence flag. Callers of LoadSQLiteReader
 * and SQLConnectCommandExecute receive the open connection and command through ref parameters, and
 * must close them (for example via SQLDisposeClose) once the reader has been consumed.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media.Animation;
using System.Data.SQLite;
using iExplorer;
using System.Windows.Interop;
using BriviTor_WPF;
using Microsoft.Win32;
using System.Security.Cryptography;
using Microsoft.CSharp.RuntimeBinder;
using System.Security.Policy;
using CustomWindow;
using Odyssey;

namespace iExplorer.Utilities
{
    //*********** SPECIAL UTILITIES FOR CONTINUED DATA PARSING ***********************
    class ParserUtilities
    {

        /// <summary>
        /// Tries the whole text first, then only the part before the first "-": "12-34" parses as
        /// 12. Text with no "-" makes Remove(-1) throw, and the catch then returns val, which the
        /// failed TryParse has already set to 0.
        /// </summary>
        internal static long PolishRawSQLLong(Object x)
        {
            if (x == null || x == DBNull.Value)
                return 0;
            //otherwise
            long val = 0;
            try
            {
                if (long.TryParse(x.ToString(), out val))
                    return val;
                string alpha = x.ToString();
                if (long.TryParse(alpha.Remove(alpha.IndexOf("-")), out val))
                    return val;
            }
            catch (Exception)
            {
                return val;
            }
            ////bad news
            return 0;
        }

        /// <summary>
        /// Null and DBNull become a boxed int 0, not null, so callers always receive a non-null
        /// object.
        /// </summary>
        internal static object PolishRawSQLObj(Object x)
        {
            if (x == null || x == DBNull.Value)
                return 0;
            //otherwise
            return x;
        }

        /// <summary>
        /// Negative numbers, values above uint.MaxValue and non-numeric text all make Convert
        /// throw, and each of these yields 0.
        /// </summary>
        internal static uint PolishRawSQLUInt(Object x)
        {
            if (x == null || x == DBNull.Value)
                return 0;
            //else
            uint val = 0;
            try
            {
                val = Convert.ToUInt32(x);
            }
            catch (Exception)
            {
            }
            return val;
        }

        /// <summary>
        /// Unlike PolishRawSQLInt, a missing or unconvertible value gives null, so callers can tell
        /// it apart from a stored 0.
        /// </summary>
        internal static int? PolishRawSQLIntOrNull(Object x)
        {
            if (x == null || x == DBNull.Value)
                return null;
            //otherwise
            try
            {
                return Convert.ToInt32(x);
            }
            catch {}
            return null;
        }


        internal static int PolishRawSQLInt(Object x)
        {
            if (x == null || x == DBNull.Value)
                return 0;
            //else
            int val = 0;
            try
            {
                val = Convert.ToInt32(x);
            }
            catch (Exception)
            {
            }
            return val;
        }

        /// <summary>
        /// The cast only works when the column already holds a byte[]; any other type (such as a
        /// string) throws InvalidCastException and yields null.
        /// </summary>
        public static Byte[] PolishRawSQLByte(Object x)
        {
            if (x != null && x != DBNull.Value)
            {
                try
                {
                    return (Byte[])x;
                }
                catch (Exception)
                {
                }
            }
            return null;
        }

        internal static double PolishRawSQLDouble(Object x)
        {
            if (x == null || x == DBNull.Value)
                return 0;
            //else
            double val = 0;
            try
            {
                val = Convert.ToDouble(x);
            }
            catch (Exception)
            {
            }
            return val;
        }

        internal static DateTime? PolishSQLDateOrNull(Object x)
        {
            if (x != null && x != DBNull.Value)
                return PolishSQLDate(x.ToString());
            //otherwise
            return null;
        }

        /// <summary>
        /// A null or DBNull input gives default(DateTime), 0001-01-01, and not the 2001 reference
        /// date that the string overload returns for null text.
        /// </summary>
        internal static DateTime PolishSQLDate(Object x)
        {
            if (x != null && x != DBNull.Value)
                return PolishSQLDate(x.ToString());
            //otherwise
            return new DateTime();
        }

        /// <summary>
        /// Treats the text as seconds counted from 2001-01-01 00:00 UTC and returns local time.
        /// Example: "86400" gives 2001-01-02 00:00 UTC, which is then shifted to the machine's
        /// zone; "abc" gives 2001-01-01 with Kind Unspecified.
        /// </summary>
        internal static DateTime PolishSQLDate(string thisStr)
        {
            if (thisStr == null)
                return new DateTime(2001, 1, 1, 0, 0, 0);
            if (ReferenceEquals(thisStr, DBNull.Value))
                return new DateTime(2001, 1, 1, 0, 0, 0);
            try
            {
                var ReferenceDate = new DateTime(2001, 1, 1, 0, 0, 0);
                ReferenceDate = ReferenceDate.AddSeconds(Convert.ToDouble(thisStr));
                // AddSeconds leaves Kind Unspecified; marking it UTC is what makes ToLocalTime
                // apply the offset instead of treating the value as already local.
                ReferenceDate = System.DateTime.SpecifyKind(ReferenceDate, DateTimeKind.Utc);
                return ReferenceDate.ToLocalTime();
            }
            catch (Exception)
            {
                return new DateTime(2001, 1, 1, 0, 0, 0);
            }
        }

        internal static DateTime PolishSQLDateFrom1970(Object x)
        {
            if (x != null && x != DBNull.Value)
                return PolishSQLDateFrom1970(x.ToString());
            //otherwise
            return new DateTime();
        }

        /// <summary>
        /// Same conversion as PolishSQLDate(string), but measured in seconds from 1970-01-01 UTC:
        /// "0" is 1970-01-01 00:00 UTC shown in local time, and unparsable text returns that same
        /// 1970 date unconverted.
        /// </summary>
        internal static DateTime PolishSQLDateFrom1970(string thisStr)
        {                             
            if (thisStr == null) 
                return new DateTime(1970, 1, 1, 0, 0, 0);
            if (ReferenceEquals(thisStr, DBNull.Value))
                return new DateTime(1970, 1, 1, 0, 0, 0);
            try
            {
                var ReferenceDate = new DateTime(1970, 1, 1, 0, 0, 0);
                ReferenceDate = ReferenceDate.AddSeconds(Convert.ToDouble(thisStr));
                ReferenceDate = System.DateTime.SpecifyKind(ReferenceDate, DateTimeKind.Utc);
                return ReferenceDate.ToLocalTime();
            }
            catch (Exception)
            {
                return new DateTime(1970, 1, 1, 0, 0, 0);
            }
        }

        /// <summary>
        /// Only numbers that fit in a short and are above zero give true: 1 and 5 are true, 0 and
        /// -1 are false. Text such as "true", or 40000, makes Convert.ToInt16 throw and gives
        /// false.
        /// </summary>
        internal static bool PolishSQLBool(Object thisStr)
        {
            if (thisStr == null || thisStr == DBNull.Value) { return false; }
            if (ReferenceEquals(thisStr, DBNull.Value)) { return false; }
            try
            {
                return Convert.ToInt16(thisStr) > 0;
            }
            catch (Exception)
            {
                return false;
            }
        }

        internal static string ConvertSQLToString(object x)
        {
            if (x == null || x == DBNull.Value)
                return "";
            else
            {
                try
                {
                    string str = x.ToString();
                    return str;
                }
                catch (Exception)
                {
                    return "";
                }
            }
        }

        /// <summary>
        /// Scans a binary blob for the eight-byte marker spelled out below and decodes the single
        /// string stored after it. Only the first match is used, and the result is either null or
        /// an array with exactly one element.
        /// </summary>
        internal static string[] ConvertSQLDataNSArrayToStringArray(object x)
        {
            if (x == null || x == DBNull.Value)
                return null;
            //otherwise
            byte[] arr = PolishRawSQLByte(x);   //[{"NSString":"Bark"}]
            if (arr != null)
            {
                try
                {
                    byte[] search = new byte[8];
                    search[0] = 78; //NSS
                    search[1] = 83;
                    search[2] = 83;
                    search[3] = 116;//t
                    search[4] = 114;//r
                    search[5] = 105;//i
                    search[6] = 110;//n
                    search[7] = 103;//g
                    int pos = FindFirstIndex(arr, search);
                    if (pos >= 0)
                    {
                        // Skips the marker plus five more bytes to land on a one-byte length.
                        // Example: marker at index 10 gives pos 23; if arr[23] is 4, the string is
                        // read from bytes 24 to 27, so at most 255 characters can be read.
                        pos += (search.Length + 5);
                        int numArrBytes = arr[pos];
                        pos += 1;
                        char[] charArr = new char[numArrBytes];
                        int en = pos + numArrBytes;
                        int j = 0;
                        for (int i = pos; i < en; i++)
                        {
                            // Each byte becomes one char directly, so bytes map to code points 0
                            // to 255 and multi-byte encodings are not decoded. A length that runs
                            // past the end of the blob throws IndexOutOfRangeException, which the
                            // catch turns into null.
                            charArr[j] = (char)arr[i];
                            j += 1;
                        }
                        var cleanStr = new string(charArr);
                        return new string[] { cleanStr };
                    }
                    return null;
                }
                catch (Exception)
                {
                }
            }
            //else
            return null;
        }

        /// <summary>
        /// Plain byte-by-byte search that returns the start index of the first full match, or -1.
        /// </summary>
        internal static int FindFirstIndex(byte[] source, byte[] search)
        {
            for (int i = 0; i < source.Length - search.Length; ++i)
            {
                bool found = true;
                for (int j = 0, k = i; j < search.Length; ++j, ++k)
                {
                    if (source[k] != search[j])
                    {
                        found = false;
                        break;
                    }
                }
                if (found) return i;
            }
            return -1;
        }

        /// <summary>
        /// A column name absent from the row makes the indexer throw, which is caught, so both a
        /// missing column and a DBNull value give null.
        /// </summary>
        internal static object TrySQLToTarget(string colName, SQLiteDataReader SQLreader)
        {
            try
            {
                dynamic thisObj = SQLreader[colName];
                if (thisObj != null)
                {
                    if (!ReferenceEquals(thisObj, DBNull.Value))
                    {
                        return thisObj;
                    }
                }
            }
            catch (Exception)
            {
            }
            return null;
        }


        //SQLite

        internal static SQLiteDataReader LoadSQLiteReader(string filePath, string tableName, ref SQLiteConnection sqlConnect)
        {
            if (filePath == null) { throw new Exception("SQL file path can't be null."); }
            if (tableName == null) { throw new Exception("SQL table name can't be null."); }
            sqlConnect = new SQLiteConnection();
            SQLiteCommand sqlCommand = null;
            sqlConnect.ConnectionString = "Data Source=" + filePath + ";";
            sqlConnect.Open();
            sqlCommand = sqlConnect.CreateCommand();
            // tableName is spliced into the SQL text as-is, so it must already be a valid table
            // identifier. The returned reader stays tied to sqlConnect, which the caller receives
            // through the ref parameter and must close after reading.
            sqlCommand.CommandText = "SELECT * FROM " + tableName;
            SQLiteDataReader sqlReader = sqlCommand.ExecuteReader();
            sqlCommand.Dispose();
            return sqlReader;
        }

        internal static Boolean SQLDatabaseContainsTable(string databasePath, string tableName)
        {
            SQLiteConnection sqlConnection = new SQLiteConnection();
            SQLiteCommand sqlCommand = null;
            sqlConnection.ConnectionString = "Data Source=" + databasePath + ";";
            sqlConnection.Open();
            sqlCommand = sqlConnection.CreateCommand();
            // sqlite_master lists every schema object; the type filter and the bound @tableName
            // parameter count only a table with exactly that name.
            sqlCommand.CommandText = "SELECT COUNT(name) FROM sqlite_master WHERE type='table' AND name=@tableName";
            sqlCommand.Parameters.AddWithValue("@tableName", tableName);
            try
            {
                dynamic val = sqlCommand.ExecuteScalar();
                SQLDisposeClose(sqlConnection, sqlCommand);
                // ExecuteScalar hands back COUNT as an integer, and the dynamic comparison turns
                // it into a bool; the connection is closed before returning.
                return (val > 0);
            }
            catch (SQLiteException e)
            {
                System.Console.WriteLine("SQLiteError: " + e.ToString());
                return false;
            }
        }

        internal static int SQLConnectRowCountExecute(string libraryPath, string tableName)
        {
            SQLiteConnection sqlConnect = new SQLiteConnection();
            SQLiteCommand sqlCommand = null;
            sqlConnect.ConnectionString = "Data Source=" + libraryPath + ";";
            sqlConnect.Open();
            sqlCommand = sqlConnect.CreateCommand();
            sqlCommand.CommandText = "SELECT COUNT(*) FROM " + tableName;
            try
            {
                SQLiteDataReader sqlReader = sqlCommand.ExecuteReader();
                sqlReader.Read();
                // COUNT(*) always returns one row, so the single Read() is enough to reach the
                // value in column 0. A SQLiteException, such as an unknown table, gives -1
                // instead.
                var rowCount = int.Parse(sqlReader[0].ToString());
                sqlReader.Close();
                return rowCount;
            }
            catch (SQLiteException e)
            {
                System.Console.WriteLine("SQLiteError: " + e.ToString());
                return -1;
            }
        }

        /// <summary>
        /// Both ref parameters are replaced with the new connection and command, so after the rows
        /// have been read the caller can pass them straight to SQLDisposeClose. The method returns
        /// null when the query raises a SQLiteException.
        /// </summary>
        internal static SQLiteDataReader SQLConnectCommandExecute(string libraryPath, string tableName, ref SQLiteConnection SQLconnect, ref SQLiteCommand SQLcommand)
        {
            SQLconnect = new SQLiteConnection();
            SQLcommand = null;
            SQLconnect.ConnectionString = "Data Source=" + libraryPath + ";";
            SQLconnect.Open();
            SQLcommand = SQLconnect.CreateCommand();
            SQLcommand.CommandText = "SELECT * FROM " + tableName;
            try
            {
                SQLiteDataReader SQLreader = SQLcommand.ExecuteReader();
                return SQLreader;
            }
            catch (SQLiteException e)
            {
                System.Console.WriteLine("SQLiteError: " + e.ToString());
                return null;
            }
        }

        /// <summary>
        /// The connection is closed only inside the command check, so a null command leaves the
        /// connection open.
        /// </summary>
        internal static void SQLDisposeClose(SQLiteConnection SQLconnect, SQLiteCommand SQLcommand)
        {
            //only call in post
            if (SQLcommand != null)
            {
                SQLcommand.Dispose();
                SQLconnect.Close();
            }
        }

        /// <summary>
        /// Reads the reader to its end and maps each row's key column to its text column. Rows with
        /// empty or null text, or a DBNull key, are skipped, and a later row with the same key
        /// overwrites the earlier one. The key has to be convertible to long at run time for the
        /// dynamic indexer to succeed.
        /// </summary>
        internal static void GetValidTextualField(ref Dictionary<long, String> dict, string key, string val, SQLiteDataReader SQLreader)
        {
            while (SQLreader.Read())
            {
                dynamic thisId = SQLreader[key];
                string thisStr = ConvertSQLToString(SQLreader[val]);
                if (!string.IsNullOrEmpty(thisStr))
                {
                    if (!ReferenceEquals(thisId, DBNull.Value))
                    {
                        dict[thisId] = thisStr;
                    }
                }
            }
        }

        /// <summary>
        /// Finds the first position in dict.key that equals key and returns the entry of dict.Items
        /// at that same position as text. The two arrays are matched by index, and an absent key
        /// returns "".
        /// </summary>
        internal static string ValueForKeyInDict(string key, dict dict)
        {
            int thisKeyIndex = -1;
            for (var i = 0; i <= dict.key.Length - 1; i++)
            {
                if (key == dict.key[i])
                {
                    thisKeyIndex = i;
                    break;
                }
            }
            if (thisKeyIndex >= 0)
            {
                return dict.Items[thisKeyIndex].ToString();
            }
            return "";
        }

        /// <summary>
        /// Returns null for a missing key, while a key that is present gives its value's
        /// ToString().
        /// </summary>
        internal static string SafelyGetValueFromDictionaryKeyAsString(string key, Dictionary<string, object> dictObj)
        {
            if (dictObj.ContainsKey(key))
            {
                return dictObj[key].ToString();
            }
            return null;
        }

        internal static object SafelyGetValueFromDictionaryKey(string key, Dictionary<string, object> dictObj)
        {
            if (dictObj.ContainsKey(key))
            {
                var val = dictObj[key];
                return val;
            }
            return null;
        }

        /// <summary>
        /// Compares column names case-sensitively and returns the first matching ordinal, or -1 if
        /// no column matches.
        /// </summary>
        internal static int colIndexForName(string colName, ref SQLiteDataReader sqlReader){
            for (int i = 0; i <= sqlReader.FieldCount - 1; i++)
            {
                string thisName = sqlReader.GetName(i);
                if (thisName == colName) { 
                    return i;
                }
            }
            return -1;
        }


    }
}
