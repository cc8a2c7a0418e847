/*
 * Wraps a Coder to read an NSRange from keyed values. Populate must set the coder before
 * RangeValue is read.
 */
using System;

namespace iExplorer.Lib
{
	internal class NSValue : ICoding
    {
		private Coder BaseCoder { get; set; }

		public NSRange RangeValue
		{
			get
			{
				if (!this.BaseCoder.HasKey("NS.special"))
					throw new Exception("Not a valid NSRange object.");
				// Any NS.special value other than 4 is rejected with the same exception as a
				// missing key.
				if (this.BaseCoder.DecodeInt("NS.special") != 4)
					throw new Exception("Not a valid NSRange object.");
				return new NSRange()
				{
					Location = this.BaseCoder.DecodeIntFromID("NS.rangeval.location"),
					Length = this.BaseCoder.DecodeIntFromID("NS.rangeval.length")
				};
			}
		}

		public void Populate(Coder coder) => this.BaseCoder = coder;
	}
}
