/*
 * Holds one note's title, body and creation and modification dates; only the title and
 * modification date have read-only properties.
 */
using System;

namespace iExplorer.Database_Parsing.Backups.Notes
{
	class IENoteBackupItem
	{
		public string _title;
		public String Title { get { return _title; } }

		public String body;
		public DateTime dateModified;
		public DateTime DateModified  { get { return dateModified; } }

		public DateTime dateCreated;
	}
}
