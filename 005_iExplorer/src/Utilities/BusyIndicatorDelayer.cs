using System;
using System.Windows;
using System.Windows.Threading;

namespace iExplorer
{
	/// <summary>
	/// Shows a busy indicator only when the work it stands for lasts longer than a short delay, so
	/// quick loads do not flash it. Hiding before the delay cancels the showing.
	/// </summary>
	public class BusyIndicatorDelayer
	{
		public delegate void RunBeforeDelegate();

		public static readonly TimeSpan Delay = TimeSpan.FromMilliseconds(400);

		readonly UIElement _indicator;
		readonly DispatcherTimer _timer;
		RunBeforeDelegate _runBefore;

		public BusyIndicatorDelayer(UIElement indicator)
		{
			_indicator = indicator;
			_timer = new DispatcherTimer(DispatcherPriority.Normal, indicator.Dispatcher) { Interval = Delay };
			_timer.Tick += (s, e) =>
			{
				_timer.Stop();
				_runBefore?.Invoke();
				_indicator.Visibility = Visibility.Visible;
			};
		}

		/// <summary>
		/// After the delay: runs runBefore (e.g. clears the old preview), then shows the indicator.
		/// </summary>
		public void ShowBusyIndicatorAfterDelay(RunBeforeDelegate runBefore = null)
		{
			_runBefore = runBefore;
			_timer.Stop();
			_timer.Start();
		}

		public void HideBusyIndicator()
		{
			_timer.Stop();
			_indicator.Visibility = Visibility.Collapsed;
		}
	}
}
