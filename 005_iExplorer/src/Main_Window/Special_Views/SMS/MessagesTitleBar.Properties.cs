/*
 * CLR accessors over the title bar's and the date picker's dependency properties. Each getter
 * casts GetValue to the property's type, so an unset nullable reads as null. Each setter goes
 * through SetValue, so WPF bindings see the change.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using iExplorer.Database_Parsing.Backups.SMS;

namespace iExplorer.Main_Window.Special_Views.SMS
{
	// The CLR accessors of the title bar's dependency properties.
	public partial class MessagesTitleBar
	{
		public DateTime? OldestMessageDay
		{
			get => (DateTime?)GetValue(OldestMessageDayProperty);
			set => SetValue(OldestMessageDayProperty, value);
		}

		public DateTime? NewestMessageDay
		{
			get => (DateTime?)GetValue(NewestMessageDayProperty);
			set => SetValue(NewestMessageDayProperty, value);
		}

		public IESMSControl ParentControl
		{
			get => (IESMSControl)GetValue(ParentControlProperty);
			set => SetValue(ParentControlProperty, value);
		}

		/// <summary>
		/// IESMSControl sets this on each selection change of its messages list, already sorted
		/// into conversation order.
		/// </summary>
		public List<MessagePart> SelectedMessageParts
		{
			get => (List<MessagePart>)GetValue(SelectedMessagePartsProperty);
			set => SetValue(SelectedMessagePartsProperty, value);
		}

		public Chat SelectedChat
		{
			get => (Chat)GetValue(SelectedChatProperty);
			set => SetValue(SelectedChatProperty, value);
		}

		public DateTime? FilterDateStart
		{
			get => (DateTime?)GetValue(FilterDateStartProperty);
			set => SetValue(FilterDateStartProperty, value);
		}

		public DateTime? FilterDateEnd
		{
			get => (DateTime?)GetValue(FilterDateEndProperty);
			set => SetValue(FilterDateEndProperty, value);
		}
	}

	public partial class MessagesDatePicker
	{
		public string ButtonText
		{
			get => (string)GetValue(ButtonTextProperty);
			set => SetValue(ButtonTextProperty, value);
		}

		/// <summary>
		/// Nullable, so the button's state can also be left unset as null.
		/// </summary>
		public bool? ButtonEnabled
		{
			get => (bool?)GetValue(ButtonEnabledProperty);
			set => SetValue(ButtonEnabledProperty, value);
		}
	}
}
