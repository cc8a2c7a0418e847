/*
 * Holds one calendar's name, ID, color and display order together with the event items that belong
 * to it.
 */
using System;
using System.Collections.Generic;
using System.Drawing;

namespace iExplorer.Database_Parsing.Backups.Calendar
{
	// Contains a group of individual Calendar Event Items
	class IECalendarGroup
	{
		public String _name;
		public String _ID;
		public Color _color = Color.Gray;
		public int _displayOrder = -1;
		public bool _isAllGroup = false;

		public List<IECalendarEventItem> _children = new List<IECalendarEventItem>();
		public String CalGrpName
		{
			get
			{
				// One stored placeholder name is shown as readable text; all other names pass
				// through unchanged.
				if (_name == "DEFAULT_TASK_CALENDAR_NAME")
					return "Default Task Calendar Name";
				return _name;
			}
		}
	}
}
