/*
 * Plain data classes for a parsed vCard: phone, email, URL, postal address and label holders, plus
 * the VCard record that owns collections of the first four. Most string setters on Address and
 * VCard trim trailing '\n' and '\r' characters, so values taken from line-based text are stored
 * without line endings. Because TrimEnd is called on the incoming value, those setters need a
 * non-null string. PhoneNumber, EmailAddress, URL and Label store exactly what they are given.
 */
namespace Pelridex.VCard
{
	using System;
	using System.Collections.ObjectModel;

	#region Types

	class PhoneNumber
	{
		private string number;
		private HomeWorkTypes homeWorkTypes;
		private bool pref;
		private PhoneTypes phoneTypes;

		public string Number
		{
			get { return number; }
			set { number = value; }
		}

		public HomeWorkTypes HomeWorkTypes
		{
			get { return homeWorkTypes; }
			set { homeWorkTypes = value; }
		}

		public bool Pref
		{
			get { return pref; }
			set { pref = value; }
		}

		public PhoneTypes PhoneTypes
		{
			get { return phoneTypes; }
			set { phoneTypes = value; }
		}

		public PhoneNumber()
		{
		}
	}

	class EmailAddress
	{
		private string address;
		private bool pref;

		public string Address
		{
			get { return address; }
			set { address = value; }
		}

		public bool Pref
		{
			get { return pref; }
			set { pref = value; }
		}

		public EmailAddress()
		{
		}
	}

	class URL
	{
		private string address;
		private HomeWorkTypes homeWorkTypes;

		public string Address
		{
			get { return address; }
			set { address = value; }
		}

		public HomeWorkTypes HomeWorkTypes
		{
			get { return homeWorkTypes; }
			set { homeWorkTypes = value; }
		}

		public URL()
		{
		}
	}

	class Address
	{
		private string po;
		private string ext;
		private string street;
		private string locality;
		private string region;
		private string postcode;
		private string country;
		private HomeWorkTypes homeWorkType;
		/// <summary>
		/// TrimEnd removes only trailing breaks: "12 Main St\r\n" is stored as "12 Main St", while
		/// breaks inside the text stay.
		/// </summary>
		private readonly char[] lineBreak ={'\n', '\r'};

		public string POBox
		{
			get { return this.po; }
			set { this.po = value.TrimEnd(lineBreak); }
		}
		public string Ext
		{
			get { return this.ext; }
			set { this.ext = value.TrimEnd(lineBreak); }
		}
		public string Street
		{
			get { return this.street; }
			set { this.street = value.TrimEnd(lineBreak); }
		}
		public string Locality
		{
			get { return this.locality; }
			set { this.locality = value.TrimEnd(lineBreak); }
		}
		public string Region
		{
			get { return this.region; }
			set { this.region = value.TrimEnd(lineBreak); }
		}
		public string Postcode
		{
			get { return this.postcode; }
			set { this.postcode = value.TrimEnd(lineBreak); }
		}
		public string Country
		{
			get { return this.country; }
			set { this.country = value.TrimEnd(lineBreak); }
		}
		public HomeWorkTypes HomeWorkType
		{
			get { return this.homeWorkType; }
			set { this.homeWorkType = value; }
		}

	}

	class Label
	{

		private string address;
		private LabelTypes labelType;

		public string Address
		{
			get { return address; }
			set { address = value; }
		}

		public LabelTypes LabelType
		{
			get { return labelType; }
			set { labelType = value; }
		}
	}

	#endregion

	class VCard
	{
		readonly char[] lineBreak ={'\n' , '\r'};

		#region String fields

		private string formattedName;
		private string surname;
		private string givenName;
		private string middleName;
		private string prefix;
		private string suffix;
		private string title;
		private DateTime bday;
		/// <summary>
		/// MinValue stands for "no revision"; bday is left at default(DateTime), which is the same
		/// value.
		/// </summary>
		private DateTime rev = DateTime.MinValue;
		private string org;
		private string department;
		private string note;
		private string role;

		#endregion

		#region Collections

		/// <summary>
		/// Created at construction so callers can add items right away. The setters replace the
		/// whole collection, including with null.
		/// </summary>
		Collection<Address> addresses = new Collection<Address>();
		Collection<PhoneNumber> phones = new Collection<PhoneNumber>();
		Collection<EmailAddress> emails = new Collection<EmailAddress>();
		Collection<URL> urls = new Collection<URL>();

		#endregion

		#region Properties
		/// <summary>
		/// Trims trailing line breaks like the other text setters; Birthday and Rev are DateTime
		/// values and are stored as given.
		/// </summary>
		public string FormattedName
		{
			get { return this.formattedName; }
			set { this.formattedName = value.TrimEnd(lineBreak); }
		}

		public string Surname
		{
			get { return this.surname; }
			set { this.surname = value.TrimEnd(lineBreak); }
		}
		public string GivenName
		{
			get { return this.givenName; }
			set { this.givenName = value.TrimEnd(lineBreak); }
		}
		public string MiddleName
		{
			get { return this.middleName; }
			set { this.middleName = value.TrimEnd(lineBreak); }
		}
		public string Prefix
		{
			get { return this.prefix; }
			set { this.prefix = value.TrimEnd(lineBreak); }
		}
		public string Suffix
		{
			get { return this.suffix; }
			set { this.suffix = value.TrimEnd(lineBreak); }
		}
		public string Title
		{
			get { return this.title; }
			set { this.title = value.TrimEnd(lineBreak); }
		}
		public DateTime Birthday
		{
			get { return this.bday; }
			set { this.bday = value; }
		}
		public DateTime Rev
		{
			get { return this.rev; }
			set { this.rev = value; }
		}
		public string Org
		{
			get { return this.org; }
			set { this.org = value.TrimEnd(lineBreak); }
		}
		public string Department
		{
			get { return this.department; }
			set { this.department = value.TrimEnd(lineBreak); }
		}
		public string Note
		{
			get { return this.note; }
			set { this.note = value.TrimEnd(lineBreak); }
		}
		public string Role
		{
			get { return this.role; }
			set { this.role = value.TrimEnd(lineBreak); }
		}

		public Collection<Address> Addresses
		{
			get { return addresses; }
			set { addresses = value; }
		}

		public Collection<PhoneNumber> Phones
		{
			get { return phones; }
			set { phones = value; }
		}

		public Collection<EmailAddress> Emails
		{
			get { return emails; }
			set { emails = value; }
		}

		public Collection<URL> URLs
		{
			get { return urls; }
			set { urls = value; }
		}
		#endregion
	}
}
