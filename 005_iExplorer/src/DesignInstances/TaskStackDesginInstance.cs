/*
 * Design-time busy-task model with a message, a progress bar flag, and settable progress values
 * from which it derives a completion fraction. Changing either progress value raises a notice for
 * PercentComplete as well as for itself.
 */
using System.ComponentModel;

namespace iExplorer.DesignInstances
{
	// for demo purposes only
	public class TaskStackDesginInstance : INotifyPropertyChanged
	{
		public bool IsBusy => true;

		public string BusyMessage => "Example busy message here";

		public bool ShowsProgressBar => true;
		/// <summary>
		/// Returns this instance, so bindings to the active task find the progress properties here.
		/// </summary>
		public object ActiveProgressBarTask => this;

		bool _hasFiniteProgress = true;
		public bool HasFiniteProgress
		{
			get
			{
				return _hasFiniteProgress;
			}
			set
			{
				if (_hasFiniteProgress == value)
					return;
				_hasFiniteProgress = value;
				this.OnPropertyChanged("HasFiniteProgress");
			}
		}

		double _progressMax = 100.0;
		public double ProgressMax
		{
			get
			{
				return _progressMax;
			}
			set
			{
				if (_progressMax == value)
					return;
				_progressMax = value;
				// PercentComplete depends on both ProgressMax and ProgressValue, so either setter
				// must announce it.
				this.OnPropertyChanged("PercentComplete");
				this.OnPropertyChanged("ProgressMax");
			}
		}

		double _progressValue = 30.0;
		public double ProgressValue
		{
			get
			{
				return _progressValue;
			}
			set
			{
				if (_progressValue == value)
					return;
				_progressValue = value;
				this.OnPropertyChanged("PercentComplete");
				this.OnPropertyChanged("ProgressValue");
			}
		}

		/// <summary>
		/// A fraction, not a percentage: 30 / 100 gives 0.3. A ProgressMax of 0 gives infinity or
		/// NaN, because double division does not throw.
		/// </summary>
		public double? PercentComplete => ProgressValue / ProgressMax;

		public static TaskStackDesginInstance SharedInstance
		{
			get;
		} = new TaskStackDesginInstance();

		public event PropertyChangedEventHandler PropertyChanged;
		public virtual void OnPropertyChanged(string propertyName)
		{
			PropertyChangedEventHandler handler = this.PropertyChanged;
			if (handler != null)
				handler(this, new PropertyChangedEventArgs(propertyName));
		}
	}
}
