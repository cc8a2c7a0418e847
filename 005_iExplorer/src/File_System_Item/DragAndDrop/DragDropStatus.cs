/*
 * Holds the observable progress state of drag-and-drop transfers for binding, as one shared
 * instance whose setters raise PropertyChanged only when a value actually changes. A static
 * CanceledEventHandler, raised through OnCanceled, lets any sender broadcast a cancel request
 * without a reference to the instance. ShowTotalProgressBar is computed, so the IsActive and
 * HasTotalProgress setters raise a change for it as well as for themselves.
 */
using System;
using System.ComponentModel;

namespace iExplorer.File_System_Item.DragAndDrop
{
	public class DragDropStatus : INotifyPropertyChanged
	{
		public static DragDropStatus SharedInstance { get; } = new DragDropStatus();

		public static void OnCanceled(object sender, EventArgs e)
		{
			// The null-conditional call works on this local copy, so a handler removed between the
			// check and the call cannot cause a null invocation.
			var more = DragDropStatus.CanceledEventHandler;
			more?.Invoke(sender, e);
		}

		public static event EventHandler CanceledEventHandler;

		private bool _isActive;
		public bool IsActive
		{
			get => this._isActive;
			set
			{
				if (this._isActive == value) return;
				this._isActive = value;
				// Raised alongside its own change because ShowTotalProgressBar depends on this
				// value. Without it, a bound total bar would not appear or hide when activity
				// starts or stops.
				this.OnPropertyChanged("ShowTotalProgressBar");
				this.OnPropertyChanged(nameof(IsActive));
			}
		}

		private string _message;
		public string Message
		{
			get => this._message;
			set
			{
				// Ordinal comparison, so only exact text changes notify. Null to null counts as
				// equal.
				if (string.Equals(this._message, value, StringComparison.Ordinal)) return;
				this._message = value;
				this.OnPropertyChanged(nameof(Message));
			}
		}

		private bool _currentItemProgressIsVisible;
		public bool CurrentItemProgressIsVisible
		{
			get => this._currentItemProgressIsVisible;
			set
			{
				if (this._currentItemProgressIsVisible == value) return;
				this._currentItemProgressIsVisible = value;
				this.OnPropertyChanged(nameof(CurrentItemProgressIsVisible));
			}
		}

		private double _currentItemProgress;
		public double CurrentItemProgress
		{
			get => this._currentItemProgress;
			set
			{
				if (this._currentItemProgress == value) return;
				this._currentItemProgress = value;
				this.OnPropertyChanged(nameof(CurrentItemProgress));
			}
		}

		private double _totalProgress;
		public double TotalProgress
		{
			get => this._totalProgress;
			set
			{
				if (this._totalProgress == value) return;
				this._totalProgress = value;
				this.OnPropertyChanged(nameof(TotalProgress));
			}
		}

		private double _maxTotalProgress;
		public double MaxTotalProgress
		{
			get => this._maxTotalProgress;
			set
			{
				if (this._maxTotalProgress == value) return;
				this._maxTotalProgress = value;
				this.OnPropertyChanged(nameof(MaxTotalProgress));
			}
		}

		/// <summary>
		/// Starts true, so progress is treated as finite until a caller sets it false.
		/// </summary>
		private bool _hasFiniteProgress = true;
		public bool HasFiniteProgress
		{
			get => this._hasFiniteProgress;
			set
			{
				if (this._hasFiniteProgress == value) return;
				this._hasFiniteProgress = value;
				this.OnPropertyChanged(nameof(HasFiniteProgress));
			}
		}

		private bool _hasTotalProgress;
		public bool HasTotalProgress
		{
			get => this._hasTotalProgress;
			set
			{
				if (this._hasTotalProgress == value) return;
				this._hasTotalProgress = value;
				this.OnPropertyChanged("ShowTotalProgressBar");
				this.OnPropertyChanged(nameof(HasTotalProgress));
			}
		}

		public bool ShowTotalProgressBar => this.HasTotalProgress && this.IsActive;

		public event PropertyChangedEventHandler PropertyChanged;

		public virtual void OnPropertyChanged(string propertyName)
		{
			this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
		}
	}
}
