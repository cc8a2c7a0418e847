namespace Selmelin
{
    //======================================================================================
    // MPPhoneNumber
    // PLEASE NOTE THIS IS NOT COMPLETED YET - IT'S AN EXPERIMENT IN UNIVERSAL PHONE FORMATTING.
    // ALSO NOTE THAT THE INCOMPLETENESS WILL NOT AFFECT BUILD OR OTHER FUNCTIONALITY!
    internal class MPPhoneNumber
    {
        // The numbers... We initially format based on the _rawSource number, this is considered
        // THE source
        string _rawSource = null;

        // The country code, if there is one attached
        string _nationNumber = null;

        // The main number
        string _mainNumberRaw = null;

        // The full number, including the nation number
        string _fullNumberRaw = null;

        // Formatted numbers
        string _mainNumberFormatted = null;
        /// <summary>
        /// Every derived field starts null and FormatNumbers resets them all to null, so after
        /// construction or a RawNumber change they all read null.
        /// </summary>
        string _fullNumberFormatted = null;

        //==================================================================================
        // Construction
        //-------------
        public MPPhoneNumber() { }
        public MPPhoneNumber(string sourceStr)
        {
            // The raw string is kept exactly as given, null included; every other field comes from
            // FormatNumbers.
            _rawSource = sourceStr;
            FormatNumbers();
        }

        //----------------------------------------------------------------------------------
        // Properties
        // Purpose: for outsiders to make their own phone numbers.
        public string RawNumber
        {
            get { return _rawSource; }
            // Each assignment clears all derived numbers, so they never reflect an earlier source.
            set { _rawSource = value; FormatNumbers(); }
        }

        //==================================================================================
        // Returns the formatted full number, or an empty string if there is none.
        public override string ToString()
        {
            // Callers get "" rather than null when no full number has been formatted.
            return (this._fullNumberFormatted == null) ? "" : this._fullNumberFormatted;
        }

        //==================================================================================
        // Properties
        // Purpose: for outsiders to make queries about the eventual format / allow them to act accordingly
        public string MainNumber
        {
            get { return _mainNumberFormatted; }
        }
        public string FullNumber
        {
            get { return _fullNumberFormatted; }
        }

        // The unformatted full number
        public string SimplifiedNumber { get { return this._fullNumberRaw; } }

        public bool IsCountryUS()
        {
            // Exact string match, so a nation number such as "+1" or "01" does not count as US.
            return (_nationNumber == "1");
        }

        //==================================================================================
        // Formats or reformats numbers based on the source
        private void FormatNumbers()
        {
            // Reallocate for a fresh start
            _nationNumber = null;
            _mainNumberRaw = null;
            _fullNumberRaw = null;
            _mainNumberFormatted = null;
            _fullNumberFormatted = null;
        }

        private static string FormatMainByCountry(string countryNumber, string mainRawNumber)
        {
            // Always returns null for any input.
            return null;
        }
    }
}
