/*
 * Declares the hooks that an observer of an ObservableCommand implements, each receiving the
 * command and its parameter.
 */
using System.Runtime.CompilerServices;
using System.Windows;
using static IssuesProvider.IrsClient;
using IrsException = IssuesProvider.IrsException;
using LogSeverity = IssuesProvider.LogSeverity;

namespace IssuesPresentation.Utils
{
	public interface ICommandObserver
	{
		/// <summary>
		/// The result is nullable, so null is a third possible answer besides true and false.
		/// </summary>
		bool? CanExecute(ObservableCommand command, object parameter);
		bool InitialiseParameter(ObservableCommand command, object parameter);
		bool WillStart(ObservableCommand command, object parameter);
		void Ended(ObservableCommand command, object parameter);
	}
}
