/*
 * Normalizes, formats and compares phone-number strings, and builds quoted CSV lines from column
 * values. removeSpecialCharsFromPhoneNumber is the shared normalizer. formatPhoneNumber formats
 * its output by length. phoneNumbersAreSame compares normalized strings when the strict comparison
 * is skipped or finds no match; that comparison runs only when both inputs pass isPhoneNumber.
 */
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.Windows;
using System.Windows.Controls;
using System.Linq;
using System.Text.RegularExpressions;
using System.Text;

namespace iExplorer.Utilities
{
    internal partial class IEBackupUtilities
    {
        public const string DEFAULT_CONTACT_NAME   = "[Unknown Contact]";
        public const string DEFAULT_SMS_MESSAGE_TEXT = "[Message Not Available]";

        /// <summary>
        /// Strips the listed separators, then drops leading '0', '1' or 'p' characters until
        /// another character leads. "+1 (555) 123-4567" becomes "5551234567", and null yields an
        /// empty string.
        /// </summary>
        public static string removeSpecialCharsFromPhoneNumber(string phoneNumber)
        {
            if (phoneNumber == null)
                return "";

            string[] specialChars = {"(", ")", "{", "}", " ", "-", "*", "+", "=", "&", "#", "$", ":", "'" };
            for (int i = 0; i < specialChars.Length; i++)
            {
                phoneNumber = phoneNumber.Replace(specialChars[i], "");
            }

            string specialFirstChars = "01p";
            while (phoneNumber.Length > 0 && specialFirstChars.Contains(phoneNumber[0]))
            {
                phoneNumber = phoneNumber.Remove(0, 1);
            }

            return phoneNumber;
        }

        /// <summary>
        /// formatPhoneNumber
        /// Params: Unformatted phone number in the format of: ###### ###### or ### ### #### 
        ///         First is for strictly ten digit numeric values. Second is 11 digit numeric values starting with + or 00
        /// Purpose: Takes the above string and applies a phone number format to it. 
        /// Returns: a string in the standard US phone number format ### ### ####.
        /// </summary>
        /// <param name="unformatedPhoneNum"></param>
        public static string formatPhoneNumber(string unformatedPhoneNum)
        {
            if (unformatedPhoneNum == null)
                return null;

            if (ReferenceEquals(unformatedPhoneNum, DBNull.Value))
                return null;

            if (unformatedPhoneNum.Contains("@"))
                return unformatedPhoneNum;

            string workingPhoneNum = removeSpecialCharsFromPhoneNumber(unformatedPhoneNum);
            // Fewer than seven characters after stripping are returned without separators.
            if (workingPhoneNum.Length < 7)
            {
                return workingPhoneNum;
            }

            // A dash goes before the last four characters, and the branches below test the length
            // including this dash. "5551234567" becomes "555123-4567", length 11.
            if (workingPhoneNum.Length >= 7)
                workingPhoneNum = workingPhoneNum.Insert(workingPhoneNum.Length - 4, "-");

            // Eleven characters means ten stripped digits, so "555123-4567" becomes "(555)
            // 123-4567".
            if (workingPhoneNum.Length == 11)
            {
                workingPhoneNum = workingPhoneNum.Insert(workingPhoneNum.Length - 8, ") ");
                workingPhoneNum = workingPhoneNum.Insert(0, "(");
                return workingPhoneNum;
            }

            if (workingPhoneNum.Length == 12 & workingPhoneNum.Substring(0, 1) == "1")
            {
                workingPhoneNum = workingPhoneNum.Insert(workingPhoneNum.Length - 8, ") ");
                workingPhoneNum = workingPhoneNum.Insert(1, " (");

                return workingPhoneNum;
            }

            // Remaining results longer than eight get a second dash eight places from the end, so
            // "23456789" becomes "2345-6789" and then "2-345-6789". Seven digits, such as
            // "555-1234", fall through unchanged.
            if (workingPhoneNum.Length > 8)
            {
                workingPhoneNum = workingPhoneNum.Insert(workingPhoneNum.Length - 8, "-");
                return workingPhoneNum;
            }

            return workingPhoneNum;
        }

        /// <summary>
        /// SanitaryCSVLine:
        /// Takes in a list of strings and returns a comma-delimited, slash-escaped string. 
        ///     e.g. Goldie,Hawn,308 555 1234, Number is private" becomes
        ///          "Goldie","Hawn","308 555 1234"," Number is private\""
        /// This allows us to sanitize data before writing database information to a .csv file. 
        /// </summary>
        /// <param name="columns"></param>
        public static string SanitaryCSVLine(IEnumerable<string> columns)
        {
            // Each column becomes a quoted field with inner quotes backslash-escaped, and a null
            // column becomes "".
            StringBuilder csvLine = new StringBuilder();

            foreach (string col in columns)
            {
                csvLine.Append("\"");
                if (col != null)
                {
                    csvLine.Append(col.Replace("\"", "\\\""));
                }
                csvLine.Append("\",");
            }
            
            // Drops the comma after the last field; with no columns the result is an empty string.
            if (csvLine.Length > 0)
            {
                csvLine.Remove(csvLine.Length - 1, 1);
            }

            return csvLine.ToString();
        }

        public static bool phoneNumbersAreSame(string num1, string num2)
        {
            if (num1 == null || num2 == null)
                return num1 == num2;

            if (num1.Length == 0 && num2.Length == 0)
                return true;

            if (num1.Length == 0 || num2.Length == 0)
                return false;
            
            bool same = false;
            
            // Both strings must be all digits once whitespace, punctuation and symbols are
            // dropped.
            if (isPhoneNumber(num1) && isPhoneNumber(num2))
            {
                same = PhoneNumberUtilities.compareStrictly(num1, num2);
            }

            // The fallback makes "+1 (555) 123-4567" and "555-123-4567" match, since both
            // normalize to "5551234567".
            if (!same)
            {
                same = removeSpecialCharsFromPhoneNumber(num1) == removeSpecialCharsFromPhoneNumber(num2);
            }

            return same;
        }

        private static bool isPhoneNumber(string phoneNum)
        {
            if (phoneNum == null)
                return false;

            // Removes whitespace and Unicode punctuation or symbols, so "(555) 123-4567" passes
            // while any letter, such as 'p', fails.
            phoneNum = Regex.Replace(phoneNum, @"[\s\p{P}\p{S}]", "");

            if (phoneNum.Length == 0)
                return false;

            foreach (char c in phoneNum)
            {
                if(!char.IsDigit(c))
                    return false;
            }
            return true;
        }

    }
}
