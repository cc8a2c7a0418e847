/*
 * An exception that signals a feature needs registration, with an option to ask the catcher to
 * show a registration countdown.
 */
using System;

namespace iExplorer
{
	public class RegistrationRequiredException : Exception
	{
		public bool ShowRegistrationCountDown { get; set; }

		public RegistrationRequiredException() : base() { }
		public RegistrationRequiredException(string message) : base(message) { }
		public RegistrationRequiredException(string message, Exception inner) : base(message, inner) { }

		/// <summary>
		/// The countdown flag can only be set here; the other constructors leave it false.
		/// </summary>
		public RegistrationRequiredException(string message, bool countDown) : base(message)
		{
			ShowRegistrationCountDown = countDown;
		}
	}
}
