/*
 * Attribute that carries a single settable integer Duration for caching.
 */
using System;

namespace iExplorer.Lib
{
	public class CacheAttribute : Attribute
	{
		public int Duration { get; set; }
	}
}
