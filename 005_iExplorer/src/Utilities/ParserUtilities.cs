/*
 * Helpers that turn raw values read from SQLite columns into typed .NET values, plus helpers that
 * open SQLite connections and readers. The Polish and Convert methods take one column value as an
 * object and map null or DBNull to a default that differs by method (0, false, "", or null), and
 * most of them also catch conversion errors and return that default. The connection helpers build
 * a "Data Source=path;" string and open a connection. They then either read a scalar and close the
 * connection, or return an open reader and pass the connection back through ref parameters for the
 * caller to close, for example with SQLDisposeClose.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.Linq;
using System.Text;


namespace iExplorer.Utilities
{
    public class ParserUtilities
    {

        /// <summary>
        /// Parses the value's text as a whole number first; if that fails, it parses only the text
        /// before the first '-', so "42-7" gives 42. Text without a '-' makes Remove(-1) throw, and
        /// the catch returns val, which the failed TryParse has left at 0.
        /// </summary>
        public static Int64 PolishRawSQLLong(Object x)
        {

            if (x == null || x == DBNull.Value)
            {
                return 0;
            }

            Int64 val = 0;

            try
            {
                if (Int64.TryParse(x.ToString(), out val))
                {
                    return val;
                }
                // devices that are PREMIUM have a PGUID in the source ID key
                // like so: 23095946255598574324-163978
                string textVal = x.ToString();

                if (Int64.TryParse(textVal.Remove(textVal.IndexOf("-")), out val))
                {
                    return val;
                }

            } catch(Exception ex)
            {
                return val;
            }

            return 0;

        }

        public static object PolishRawSQLObj(Object x)
        {

            // A missing value comes back as a boxed int 0, not null, so callers that cast the
            // result must expect an int in that case.
            if (x == null || x == DBNull.Value)
            {
                return 0;
            }

            return x;
        }

        public static UInt32 PolishRawSQLUInt(Object x)
        {

            if (x == null || x == DBNull.Value)
            {
                return 0;
            }

            UInt32 val = 0;

            try
            {
                // Values outside the UInt32 range, such as -1, make Convert throw
                // OverflowException, and the method then returns 0.
                val = Convert.ToUInt32(x);
            }
            catch (Exception ex) {  }

            return val;
        }

        /// <summary>
        /// Unlike PolishRawSQLInt, this returns null for both a missing value and a failed
        /// conversion, so callers can tell them apart from a stored 0.
        /// </summary>
        public static int? PolishRawSQLIntOrNull(Object x)
        {
            if (x == null || x == DBNull.Value)
            {
                return null;
            }

            try
            {
                return Convert.ToInt32(x);
            }
            catch
            {
                return null;
            }
        }

        public static int PolishRawSQLInt(Object x)
        {

            if (x == null || x == DBNull.Value)
            {
                return 0;
            }

            int val = 0;

            try
            {
                val = Convert.ToInt32(x);
            }
            catch (Exception ex) { }

            return val;
        }

   

        public static byte[] PolishRawSQLByte(Object x)
        {
            if (x == null || x == DBNull.Value)
            {
                return null;
            }

            try
            {
                // Only an actual byte[] passes this cast; a string or number column throws
                // InvalidCastException, and the catch turns that into null.
                return (byte[])x;
            }
            catch (Exception ex)
            {
                return null;
            }
        }

        public static Double PolishRawSQLDouble(Object x)
        {

            if (x == null || x == DBNull.Value)
            {
                return 0;
            }

            Double val = 0;


            try
            {
                // A failed conversion, such as non-numeric text, leaves val at 0, so a bad value
                // cannot be told apart from a stored 0.0.
                val = Convert.ToDouble(x);
            }
            catch (Exception ex) { }
            


            return val;
        }


        public static DateTime PolishSQLDate(Double value)
        {
            try
            {
                // stored as  seconds from Jan 1, 2001
                DateTime pDate = new DateTime(2001, 1, 1, 0, 0, 0);
                // The seconds are added to the base moment, marked as UTC, and then moved to local
                // time; for example, 86400 gives the base plus one day, shown in the local zone.
                pDate = pDate.AddSeconds(value);

                pDate = DateTime.SpecifyKind(pDate, DateTimeKind.Utc);

                return pDate.ToLocalTime();
            }
            catch (Exception ex)
            {
                // The fallback skips the UTC-to-local step, so its Kind is Unspecified, unlike the
                // normal result.
                return new DateTime(2001, 1, 1, 0, 0, 0);
            }
        }

        /// <summary>
        /// A column's value (seconds since 2001); a missing value takes the fallback.
        /// </summary>
        public static DateTime PolishSQLDate(Object value) => PolishSQLDate(value == null || value is DBNull ? double.NaN : Convert.ToDouble(value));

        /// <summary>
        /// A column's value (seconds since 1970); a missing value takes the fallback.
        /// </summary>
        public static DateTime PolishSQLDateFrom1970(Object value) => PolishSQLDateFrom1970(value == null || value is DBNull ? double.NaN : Convert.ToDouble(value));

        /// <summary>
        /// Follows the same steps as PolishSQLDate(Double), using the 1970 base instead of the 2001
        /// one; the fallback here also keeps an Unspecified Kind.
        /// </summary>
        public static DateTime PolishSQLDateFrom1970(Double value)
        {
            try
            {
                // stored as  seconds from Jan 1, 1970
                DateTime pDate = new DateTime(1970, 1, 1, 0, 0, 0);
                pDate = pDate.AddSeconds(value);

                pDate = DateTime.SpecifyKind(pDate, DateTimeKind.Utc);

                return pDate.ToLocalTime();
            }
            catch (Exception ex)
            {
                return new DateTime(1970, 1, 1, 0, 0, 0);
            }
        }

        public static bool PolishSQLBool(Object thisStr)
        {
            if (thisStr == null || thisStr == DBNull.Value)
            {
                return false;
            }

            if (thisStr == DBNull.Value)
            {
                return false;
            }

            try
            {
                // Only values that convert to a positive Int16 count as true. "0", negative
                // numbers, text such as "true" (FormatException), and values above Int16's range
                // such as 40000 (OverflowException) all give false.
                if (Convert.ToInt16(thisStr) > 0)
                {
                    return true;
                }

            }
            catch (Exception ex)
            {
            }

            return false;
        }

        public static string ConvertSQLToString(Object x)
        {

            if (x == null || x == DBNull.Value)
            {
                return "";
            }
            try
            {
                // Any non-null value is returned through its own ToString, so numbers come back in
                // the current culture's format.
                return x.ToString();
            }
            catch (Exception ex)
            {
                return "";
            }

        }

        public static string ConvertSQLBytesToString(Object x)
        {

            if (x == null || x == DBNull.Value)
            {
                return "";
            }
            try
            {
                // The value must be a byte[] and is decoded as UTF-8; any other type fails the
                // cast and yields "".
                return Encoding.UTF8.GetString((byte[])x);
            }
            catch
            {
                return "";
            }

        }


        /// <summary>
        /// Returns at most one string, taken from the first match of the marker bytes. The result
        /// is null when the value is missing, is not a byte[], has no marker, or ends before the
        /// declared length.
        /// </summary>
        public static string[] ConvertSQLDataNSArrayToStringArray(Object x)
        {

            if (x == null || x == DBNull.Value)
            {
                return null;
            }
            byte[] theBytes = PolishRawSQLByte(x);
            if (theBytes != null)
            {

                try
                {
                    // find first index of NSString
                    // there is 13 bytes for the string that marks NSString
                    // next the NSString contains hex value for the array length
                    byte[] NSStringKey = new byte[] { 78, 83, 83, 116, 114, 105, 110, 103 };

                    // Searches for the marker byte sequence above; -1 means it was not found and
                    // the method returns null.
                    int index = FindFirstIndex(theBytes, NSStringKey);

                    if (index >= 0)
                    {

                        // The position moves 13 bytes past the start of the match. If the marker
                        // starts at 10, the length byte is read from 23 and the text starts at 24.
                        index = index + 13;
                        
                        // The length is a single byte, so at most 255 characters are read.
                        int arrayCountInt = theBytes[index];
                        // skip past the count value, getting us to the first byte of data
                        index++;
                        
                        char[] charArray = new char[arrayCountInt];
                        int indexMax = index + arrayCountInt;
                        int charInd = 0;

                        for (; index < indexMax; index++)
                        {
                            // Each byte is widened straight to a char, with no UTF-8 decoding, so
                            // multi-byte characters come out as separate characters. A length that
                            // runs past the array throws IndexOutOfRangeException, which the catch
                            // turns into null.
                            charArray[charInd] = (char)theBytes[index];
                            charInd++;
                        }

                        string myString = new string(charArray);

                        string[] stringArray = new string[]{ myString };
                        return stringArray;
                    }


                    return null;
                }
                catch (Exception ex)
                {
                    return null;
                }


            }
            else
            {
                return null;
            }



        }

        /// <summary>
        /// A plain byte-by-byte search that returns the first start index where all bytes of search
        /// match. If search is longer than source the loop never runs and the result is -1; an
        /// empty search matches at 0.
        /// </summary>
        public static int FindFirstIndex(byte[] source, byte[] search)
        {
            for (int i = 0; i <= source.Length - search.Length; i++)
            {
                int count = 0;
                int p = i;

                // if we found first byte of array
                while (count < search.Length) // walk the array to the end
                {
                    if (source[p] != search[count])
                    {
                        // part not found - need to break out, we can't be inside array
                        break;
                    }

                    count++;
                    p++;
                }
                if (count == search.Length)
                {
                    return i;
                }
            }
            return -1;
        }

        public static Object TrySQLToTarget(string colName, SQLiteDataReader SQLreader)
        {

            try
            {
                // The column lookup can throw, for example for a name the reader does not have;
                // the catch maps that to null, the same result as a DBNull value.
                var sqlData = SQLreader[colName];

                // data exists
                if (sqlData != null)
                {
                    if (sqlData != System.DBNull.Value)
                    {
                        return sqlData;
                    }
                }
            }
            catch (Exception ex)
            {
            }

            return null;
        }

        /// <summary>
        /// The caller receives the open connection through the ref parameter and must close it when
        /// done with the reader. tableName is placed into the SELECT text as written, so it has to
        /// be a valid table identifier.
        /// </summary>
        public static SQLiteDataReader LoadSQLiteReader(string filePath, string tableName, ref SQLiteConnection sqlConnect)
        {

            if (filePath == null)
            {
                throw new Exception("SQL file path can't be null.");
            }
            if (tableName == null)
            {
                throw new Exception("SQL table name can't be null.");
            }

            // Open the sql database
            sqlConnect = new SQLiteConnection();
            sqlConnect.ConnectionString = "Data Source=" + filePath + ";";
            sqlConnect.Open();

            // command to query the sql database
            SQLiteCommand sqlCommand = sqlConnect.CreateCommand();
            sqlCommand.CommandText = "SELECT * FROM " + tableName;

            SQLiteDataReader reader = sqlCommand.ExecuteReader();
            sqlCommand.Dispose();

            return reader;
        }

        public static bool SQLDatabaseContainsTable(string databasePath, string tableName)
        {
            var sqlConnect = new SQLiteConnection();
            SQLiteCommand sqlCommand = null;
            sqlConnect.ConnectionString = "Data Source=" + databasePath + ";";
            sqlConnect.Open();
            sqlCommand = sqlConnect.CreateCommand();
            // The table name is bound as a parameter here, and a null name becomes "", which
            // matches no table and gives false.
            sqlCommand.CommandText = "SELECT COUNT(name) FROM sqlite_master WHERE type='table' AND name=@tableName";
            sqlCommand.Parameters.AddWithValue("@tableName", tableName ?? "");

            try
            {
                dynamic obj = sqlCommand.ExecuteScalar();

                SQLDisposeClose(sqlConnect, sqlCommand);

                // ExecuteScalar returns COUNT as a boxed Int64; the dynamic comparison unboxes it
                // at run time.
                if (obj > 0)
                {
                    return true;
                } else
                {
                    return false;
                }

            }
            catch (SQLiteException e)
            {
                Console.WriteLine("SQLiteError: " + e.ToString());
                return false 
;
            }
        }

        public static Int64 SQLConnectRowCountExecute(string libraryPath, string tableName)
        {
            var sqlConnect = new SQLiteConnection();
            SQLiteCommand sqlCommand = null;
            sqlConnect.ConnectionString = "Data Source=" + libraryPath + ";";
            // Opening happens before the try, so a failure to open propagates to the caller
            // instead of returning -1.
            sqlConnect.Open();
            sqlCommand = sqlConnect.CreateCommand();
            sqlCommand.CommandText = "SELECT COUNT(*) FROM " + tableName;

            try
            {
                return (Int64)sqlCommand.ExecuteScalar();
            }
            catch (SQLiteException e)
            {
                Console.WriteLine("SQLiteError: " + e.ToString());
                return -1;
            }
            finally
            {
                // Runs on both the success and the error path, so the connection is closed before
                // the count or -1 reaches the caller.
                SQLDisposeClose(sqlConnect, sqlCommand);
            }
        }


        /// <summary>
        /// Both the connection and the command are passed back by ref, so the caller can call
        /// SQLDisposeClose once it has finished with the reader. A null return means the query
        /// failed, but the opened connection is still in SQLconnect.
        /// </summary>
        public static SQLiteDataReader SQLConnectCommandExecute(
            string libraryPath, string tableName, ref SQLiteConnection SQLconnect, ref SQLiteCommand SQLcommand)
        { 
            SQLconnect = new SQLiteConnection();
            SQLcommand = null;
            SQLconnect.ConnectionString = "Data Source=" + libraryPath + ";";
            SQLconnect.Open();
            SQLcommand = SQLconnect.CreateCommand();
            SQLcommand.CommandText = "SELECT * FROM " + tableName;

            try
            {
                // returns a reader
                return SQLcommand.ExecuteReader();
            }
            catch (SQLiteException e)
            {
                Console.WriteLine("SQLiteError: " + e.ToString());
                return null;
            }


        }

        public static void SQLDisposeClose(SQLiteConnection SQLconnect, SQLiteCommand SQLcommand)
        {
            if (SQLcommand != null)
            {
                SQLcommand.Dispose();
                // The connection is closed only when a command was passed in; with a null command,
                // neither is touched.
                SQLconnect.Close();
            }
        }


        /// <summary>
        /// Reads the reader to its end, so it cannot be reused afterwards. Rows with empty text or
        /// a DBNull key are skipped, and a repeated key overwrites the earlier value: rows (5,"a")
        /// and (5,"b") leave dict[5] as "b". Because keyVal is dynamic, the key's runtime type is
        /// bound to the Int64 indexer when the assignment runs.
        /// </summary>
        public static void GetValidTextualField(ref Dictionary<Int64, string> dict, string key, string val, SQLiteDataReader SQLreader)
        {
            while (SQLreader.Read())
            {
                dynamic keyVal = SQLreader[key];
                var textVal = ConvertSQLToString(SQLreader[val]);

                if (!string.IsNullOrEmpty(textVal))
                {
                    if (!Object.ReferenceEquals(keyVal, DBNull.Value))
                        dict[keyVal] = textVal;
                }
            }
        }

        public static string ValueForKeyInDict(string key, dict dict)
        {
            // returns the value of an Item at a given linked key
            var index = -1;
            // Scans dict.key for the first case-sensitive match and returns the entry of Items at
            // the same index as text, or "" if the key is absent.
            for (int i = 0; i <= dict.key.Length - 1; i++)
            {
                if (key == dict.key[i])
                {
                    index = i;
                    break;
                }
            }
            if (index >= 0)
                return dict.Items[index].ToString();
            else
                return "";
        }

        public static string SafelyGetValueFromDictionaryKeyAsString(string key, Dictionary<string, object> dictObj)
        {
            if (dictObj.ContainsKey(key))
            {
                // A missing key gives null, but a key that is present with a null value throws on
                // ToString.
                return dictObj[key].ToString();
            } else
            {
                return null;
            }
           
        }

        public static object SafelyGetValueFromDictionaryKey(string key, Dictionary<string, object> dictObj)
        {
            if (dictObj.ContainsKey(key))
            {
                return dictObj[key];
            }
            else
            {
                return null;
            }

        }

        public static int colIndexForName(string colName, ref SQLiteDataReader sqlReader)
        {
            // Column names are compared with ==, so the match is exact and case-sensitive; the
            // first matching column wins, and -1 means no column has that name.
            for (int i = 0; i <= sqlReader.FieldCount - 1; i++)
            {
                if (sqlReader.GetName(i) == colName)
                {
                    return i;
                }
            }

            return -1;
        }


        public static string SqliteConnectionString(string dbPath)
        {
            // Produces the same connection string format that the other connection helpers build
            // inline.
            return "Data Source=" + dbPath + ";";
        }
    }
}
