/*
 * Adapts an Action<T> and an optional Predicate<T> to WPF's ICommand, casting each object
 * parameter to T.
 */
using System;
using System.Windows.Input;
using EnsureThat;

namespace iExplorer.Lib
{
	public class RelayCommand<T> : ICommand
	{
		private Predicate<T> CanExecutePredicate { get; set; }

		private Action<T> ExecuteAction { get; set; }

		public RelayCommand(Action<T> execute) : this(execute, null) {}

		public RelayCommand(Action<T> execute, Predicate<T> canExecute)
		{
			EnsureArg.IsNotNull(execute);
			this.ExecuteAction = execute;
			this.CanExecutePredicate = canExecute;
		}

		/// <summary>
		/// With no predicate the command is always executable.
		/// </summary>
		public bool CanExecute(object parameter) => this.CanExecutePredicate?.Invoke((T) parameter) ?? true;

		public event EventHandler CanExecuteChanged
		{
			add
			{
				// Without a predicate CanExecute never changes, so no handlers are attached to
				// CommandManager.RequerySuggested. With one, WPF's requery events prompt
				// re-evaluation.
				if (this.CanExecutePredicate == null) return;
				CommandManager.RequerySuggested += value;
			}
			remove
			{
				if (this.CanExecutePredicate == null) return;
				CommandManager.RequerySuggested -= value;
			}
		}

		public void Execute(object parameter) => this.ExecuteAction((T) parameter);
	}
}
