namespace iExplorer.Utilities
{
    internal partial class IEBackupUtilities
    {
        /// <summary>
        /// One CSV row of the given values, quoted and escaped as SanitaryCSVLine does.
        /// </summary>
        public static string JoinValuesAsCSVRow(params string[] values) => SanitaryCSVLine(values);
    }

    /// <summary>
    /// Phone number comparisons that understand numbering plans (libphonenumber).
    /// </summary>
    internal static class PhoneNumberUtilities
    {
        /// <summary>
        /// True when both strings are the same number exactly (country code, national number and
        /// extension), e.g. "+1 650-253-0000" and "+16502530000"; numbers that can't be parsed
        /// never match.
        /// </summary>
        public static bool compareStrictly(string number1, string number2)
            => PhoneNumbers.PhoneNumberUtil.GetInstance().IsNumberMatch(number1, number2) == PhoneNumbers.PhoneNumberUtil.MatchType.EXACT_MATCH;
    }
}
