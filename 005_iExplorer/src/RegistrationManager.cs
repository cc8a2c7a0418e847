/*
 * Keeps the app's registration state. It reads and writes a key under the current user's registry,
 * validates 25-character keys offline with a per-block check set by a salt array, and exposes
 * IsRegistered to bindings through SharedInstance. Creating that instance computes IsRegistered
 * from the stored key, then copies a key from the older value name when no current key is stored.
 * Saving a key normalizes it, writes it and recomputes IsRegistered from the registry, announcing
 * the dependent properties.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Text.RegularExpressions;
using Humanizer;
using iExplorer.Utilities;
using Microsoft.Win32;

namespace iExplorer {
	public class RegistrationManager : INotifyPropertyChanged {

		/// <summary>
		/// Offsets used by isValidRegSegment. The current salt is the default, and in this code the
		/// version-3 salt serves only to recognize older keys.
		/// </summary>
		public static readonly int[] SALT_FOR_IEXLPORER_4 = new int[] { 1, 2, 3 };
		public static readonly int[] SALT_FOR_IEXLPORER_3 = new int[] { 4, 5, 6 };

		const string RegKeyRegistryNameIE3 = "regCode";
		const string RegKeyRegistryName = "regCodeIE4";
        const string REGISTRY_PATH = @"HKEY_CURRENT_USER\Software\Selmelin\iExplorer\";

		public static string ReadRegistryRegKey() => ReadRegistryValue(RegKeyRegistryName);
		
		#region Public View Model Instance

		public static RegistrationManager SharedInstance { get; } = new RegistrationManager();

		/// <summary>
		/// Field initializers run before the constructor body, so this reflects the registry before
		/// CopyIE3RegistationKeyIfNeeded runs; a successful copy then updates it through
		/// _SetRegistryRegKey.
		/// </summary>
		bool isRegistered = RegistrationKeyIsValid();
		public bool IsRegistered {
			get {
				return isRegistered;
			}
			set {
				if (this.isRegistered != value) {
					this.isRegistered = value;

					this.OnPropertyChanged("IsNotRegistered");
					this.OnPropertyChanged("AppIsRegistered");
					this.OnPropertyChanged("AppIsNotRegistered");
					this.OnPropertyChanged("DebugMenuRegisterItemText");
					this.OnPropertyChanged("PrettyRegKeyString");
					this.OnPropertyChanged("IsRegistered");

				}
			}
		}

		public bool IsNotRegistered => !IsRegistered;
		
		public static bool AppIsNotRegistered => !AppIsRegistered;

		// The older windows ask for the same state under these names (IERegistrationManager).
		public enum IERegistrationStatus { IsNotRegistered, IsRegistered }
		public static IERegistrationStatus RegistrationStatus => AppIsRegistered ? IERegistrationStatus.IsRegistered : IERegistrationStatus.IsNotRegistered;
		public static bool AppIsRegistered => SharedInstance.IsRegistered;

		public string DebugMenuRegisterItemText => "INSTANT " + (IsRegistered ? "UN" : "") + "REGISTER";

		#endregion Public View Model Instance
		
		#region Public Properties

		public string PrettyRegKeyString {
            get {
				// Returns null when unregistered even if a value is stored; otherwise the stored
				// lowercase key is shown in dashed uppercase groups with i kept lowercase.
				if (IsRegistered == false) { return null; }

				var regKey = ReadRegistryRegKey();
				if (regKey == null) { return null; }

				return regKey.
					ToUpper().
					RemoveNonAlphaNumericChars().
					Chunk(5).
					Join("-").
					Replace("I", "i");
			}
		}
		
		#endregion Public Properties

		public RegistrationManager() {
			CopyIE3RegistationKeyIfNeeded();
		}
		
		#region Copy IE3 to IE4
		void CopyIE3RegistationKeyIfNeeded()
		{
			// Skipped after an earlier successful copy or when a current key is already stored.
			if (Properties.Settings.Default.DidCopyKeyFromIE3
				|| !string.IsNullOrEmpty(ReadRegistryRegKey())) return;

			var ie3Key = ReadRegistryValue(RegKeyRegistryNameIE3);
			if (string.IsNullOrEmpty(ie3Key)) return;

			// The old value is checked with the current salt, so only keys that are also valid now
			// are copied. The flag is saved only after a copy, so a key that failed is checked
			// again on the next start.
			if (!RegistrationKeyIsValid(ie3Key)) return;

			_SetRegistryRegKey(ie3Key);

			Properties.Settings.Default.DidCopyKeyFromIE3 = true;
			Properties.Settings.Default.Save();
		}

		#endregion Copy IE3 to IE4

		#region Public Class Methods

		public static bool RegistrationKeyIsValid(string rawCode = null)
		{
			// A null argument means the stored key is checked; empty input is invalid.
			rawCode = rawCode ?? ReadRegistryRegKey();
			if (string.IsNullOrEmpty(rawCode)) return false;

			return CheckRegKeyOf25Chars(RegKeyDataStringWithRawString(rawCode));
		}

		public static void SetRegistryRegKey(string registrationKey)
		{
			SharedInstance?._SetRegistryRegKey(registrationKey);
		}

		public void _SetRegistryRegKey(string registrationKey)
		{
			// Stored in normalized form: lowercase letters and digits only, dashes removed.
			registrationKey = RegKeyDataStringWithRawString(registrationKey);

			Registry.SetValue(REGISTRY_PATH, RegKeyRegistryName, registrationKey);

			// Recomputed from the value just written, not from the argument, so IsRegistered
			// matches what the registry holds.
			IsRegistered = RegistrationKeyIsValid();
		}
		#endregion Public Class Methods

		#region Registry and File I/O Reading / Writing

		static string ReadRegistryValue(string registryName)
		{
            string regValue = null;

            try {
				// A missing key or value gives null; a non-string value makes the cast throw,
				// which is logged and also gives null.
				regValue = (string)Registry.GetValue(REGISTRY_PATH, registryName, null);
            }
            catch (Exception ex) { Console.WriteLine("Error Reading Registry: " + ex.ToString()); }

			return regValue;
		}
		#endregion Registry and File I/O Reading / Writing
		
		#region Registration Key Methods 

		static string RegKeyDataStringWithRawString(string raw = "")
		{
			// For example "ABCDE-fghij" becomes "abcdefghij".
			return Regex.Replace(
				raw.ToLower(),
				"[^0-9a-z]",
				"");
		}

		public static bool CheckRegKeyOf25Chars(string regKey, int[] salt = null)
		{
			regKey = RegKeyDataStringWithRawString(regKey);
			// Length is counted after normalization, so dashes and case do not matter. Each of the
			// five blocks must pass, with its characters first mapped to numbers by
			// regLettersToNums.
			return regKey?.Length == 25 && regKey.Chunk(5).All(
				chunk => isValidRegSegment(chunk.Select(c => regLettersToNums(c)).ToArray(), salt ?? SALT_FOR_IEXLPORER_4));
		}

		static int convertTo1thru34Value(int val)
		{
			// Wraps any integer into 1..34: 36 becomes 2, 0 becomes 34 and 34 stays.
			while (val > 34) { val -= 34; }
			while (val < 1) { val += 34; }

			return val;
		}

		static bool isValidRegSegment(int[] segment, int[] codes)
		{
			// Positions 0 and 2 are free. Position 1 is derived from position 0 and the first
			// offset, and positions 3 and 4 from position 2 and the second and third offsets, each
			// wrapped into 1..34.
			return convertTo1thru34Value(segment[0] + codes[0]) == segment[1]
				&& convertTo1thru34Value(segment[2] + codes[1]) == segment[3]
				&& convertTo1thru34Value(segment[2] + codes[2]) == segment[4];
		}

		static int regLettersToNums(char c)
		{
			switch (c.ToString().ToLower()) {
				case "a": return 10;
				case "b": return 11;
				case "c": return 12;
				case "d": return 13;
				case "e": return 14;
				case "f": return 15;
				case "g": return 16;
				case "h": return 17;
				case "i": return 18;
				case "j": return 19;
				case "k": return 20;
				case "l": return 21;
				case "m": return 22;
				case "n": return 23;
				case "p": return 24;
				case "q": return 25;
				case "r": return 26;
				case "s": return 27;
				case "t": return 28;
				case "u": return 29;
				case "v": return 30;
				case "w": return 31;
				case "x": return 32;
				case "y": return 33;
				case "z": return 34;

				// Digits map to 0 through 9, while the letters above map to 10 and up.
				default: return c - '0';
			}
		}
		#endregion Registration Key Methods 
		
		#region Extension methods

		public static bool AssertRegistrationRequired(bool countdown = false, string featureName = null)
		{
			// Returns true when the caller should stop because registration is missing. The dialog
			// is only queued on a dispatcher, so this returns before it appears.
			if (AppIsRegistered) { return false; }

			IERegisterWindowDialog.Show(countdown, featureName);
			return true;
		}

		#endregion Extension methods
		
        #region INotifyPropertyChanged Members

        [field:NonSerialized]
        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        ///WPF triggers
        /// </summary>
        public virtual void OnPropertyChanged(string propertyName) {
            if (PropertyChanged != null) {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }

        }
        #endregion
    }
}
